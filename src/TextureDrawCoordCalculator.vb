''' <summary>
''' Takes care of calculating the positions of map textures to draw them on screen
''' </summary>
''' <remarks></remarks>
Public Class TextureDrawCoordCalculator

    ''' <summary>
    ''' Edge length in pixels of each square tile, used for both x and y.
    ''' </summary>
    Property TextureSize As Integer
    Property NumTileCols As Integer
    Property NumTileRows As Integer


    ''' <summary>
    ''' Total # of tiles
    ''' </summary>
    Public ReadOnly Property NumTilesTotal As Integer
        Get
            Return NumTileCols * NumTileRows
        End Get
    End Property

    Sub New(textureSize As Integer, numTileCols As Integer, numTileRows As Integer)
        MyClass.TextureSize = textureSize
        Me.NumTileCols = numTileCols
        Me.NumTileRows = numTileRows
    End Sub

    ''' <summary>
    ''' Return a texture index given map col/row
    ''' </summary>
    ''' <param name="col"></param>
    ''' <param name="row"></param>
    ''' <returns></returns>
    Function GetTextureIndex(col As Integer, row As Integer) As Integer
        ' Row-major index. Example: with NumTileCols = 4, col 1 and row 2 give 1 + 2 * 4 = 9. A
        ' col at or past NumTileCols runs into the next row.
        Return (col + row * NumTileCols)
    End Function


    ''' <summary>
    ''' Given a range of tiles, find out the x and y for drawing 
    ''' </summary>
    ''' <param name="lefthook"></param>
    ''' <param name="tophook"></param>
    ''' <param name="screenWidth"></param>
    ''' <param name="screenHeight"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateTexturePositions_New(lefthook As Integer, tophook As Integer, screenWidth As Integer, screenHeight As Integer) As List(Of TextureDrawInfo)

        ' Every tile is placed at its full-size map position (col * TextureSize, row *
        ' TextureSize) with its whole texture as source. The list runs column by column, so tile
        ' indices are not in ascending order.
        Dim result As New List(Of TextureDrawInfo)

        'for every col and row in the hook, find the indi tile info

        For col = 0 To NumTileCols - 1
            For row = 0 To NumTileRows - 1
                Dim tinfo As New TextureDrawInfo
                tinfo.TileIndex = GetTextureIndex(col, row)
                tinfo.OutCoords = New Point(TextureSize * col, TextureSize * row)
                tinfo.SourceStartCoords = New Point(0, 0)
                ' Source end coordinates are inclusive, hence TextureSize - 1.
                tinfo.SourceEndCoords = New Point(TextureSize - 1, TextureSize - 1)

                result.Add(tinfo)
            Next
        Next

        Return result

    End Function


    ''' <summary>
    ''' Given a range of tiles, find out the x and y for drawing 
    ''' </summary>
    ''' <param name="lefthook"></param>
    ''' <param name="tophook"></param>
    ''' <param name="screenWidth"></param>
    ''' <param name="screenHeight"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateTexturePositions(lefthook As Integer, tophook As Integer, screenWidth As Integer, screenHeight As Integer) As List(Of TextureDrawInfo)

        ' Walks the screen row by row, starting from map pixel (lefthook, tophook), and clips each
        ' tile's source area to what is visible.
        Dim x, y As Integer  'x,y position on texture
        Dim _x, _y As Integer 'x,y position on screen

        x = lefthook
        y = tophook

        _x = 0
        _y = 0

        'draw entire screen
        Dim result As New List(Of TextureDrawInfo)
        Dim tinfo As TextureDrawInfo

        'Here we calculate the indexes of the textures required to draw the map, and the coords
        'in the texture from which to draw the visible portion of the associated map tile.

        'While the current called-for row is not off-bottom..
        While (_y < screenHeight)

            'if present col (x) is in current row(y)
            Dim current_row_possibly As Integer = y \ TextureSize

            'Map y of the top of this tile row
            Dim tileRowY As Integer = (current_row_possibly * TextureSize)

            Dim current_col_possibly As Integer

            'last block analyzed is the last one to have any extent in _X, use for setting _Y
            'onto which to draw the next texture.

            'Analyzes blocks across screen
            While (_x < screenWidth)

                Dim sinfo As New TextureDrawInfo

                'Determine what col we should display here, and record block offsets from screen and map.
                current_col_possibly = x \ TextureSize

                ' A tile outside the grid is skipped, but map and screen x still advance by a full
                ' tile, so that area is left blank. A row past the bottom skips every column of
                ' that row.
                If (current_col_possibly >= NumTileCols) OrElse (current_row_possibly >= NumTileRows) Then
                    x += TextureSize
                    _x += TextureSize
                    Continue While
                End If

                Dim tileColX As Integer = current_col_possibly * TextureSize

                'set texture index if we're within the bounds of the grid
                Dim tidx As Integer = GetTextureIndex(current_col_possibly, current_row_possibly)

                'If called-for texture doesn't exist..
                If tidx > NumTilesTotal Then Exit While

                sinfo.TileIndex = tidx
                sinfo.OutCoords = New Point(_x, _y)

                'Set the offsets we're using..
                sinfo.SourceStartCoords = New Point(Math.Max(0, lefthook - tileColX), Math.Max(0, tophook - tileRowY))
                ' The end is clipped to the tile edge or to the screen space left, whichever comes
                ' first.
                sinfo.SourceEndCoords = New Point(
                                        Math.Min(TextureSize - 1, sinfo.SourceStartCoords.X + (screenWidth - sinfo.OutCoords.X)),
                                        Math.Min(TextureSize - 1, sinfo.SourceStartCoords.Y + (screenHeight - sinfo.OutCoords.Y)))

                ' Example: start 44 and end 255 move the screen x on by 211.
                Dim rowWidth As Integer = (sinfo.SourceEndCoords.X - sinfo.SourceStartCoords.X)

                x += TextureSize
                _x += rowWidth

                tinfo = sinfo
                result.Add(sinfo)

            End While

            'Switch to new texture row
            Dim rowHeight As Integer
            ' Row height comes from the last tile added in this row. Example: tophook 300 gives
            ' 255 - 44 = 211. A source end Y of 0 falls back to a whole tile.
            If tinfo.SourceEndCoords.Y > 0 Then
                rowHeight = tinfo.SourceEndCoords.Y - tinfo.SourceStartCoords.Y
            Else
                rowHeight = TextureSize
            End If

            ' Map y moves by a whole tile. Only y \ TextureSize is used, so the offset inside the
            ' tile carries over harmlessly.
            x = lefthook
            y += TextureSize
            _x = 0
            _y += rowHeight

        End While

        Return result

    End Function

End Class
