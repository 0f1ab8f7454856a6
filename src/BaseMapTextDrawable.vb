' Holds a message with its font, colour, map position and pixel offset. Subclasses choose the
' placement in Draw, then call the protected DrawText helpers, which render Message with Font at
' the point they are given.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' Base class for drawing text
''' </summary>
''' <remarks></remarks>
Public MustInherit Class BaseMapTextDrawable

    Property Message As String
    Property Font As Microsoft.DirectX.Direct3D.Font
    Property Color As System.Drawing.Color
    Property X As Integer
    Property Y As Integer

    Property XOffset As Integer = 0
    Property YOffset As Integer = 0


    MustOverride Sub Draw(ByVal sprite As Sprite, ByVal transform As Matrix, ByVal width As Integer, ByVal height As Integer)


    ''' <summary>
    ''' Draw text
    ''' </summary>
    ''' <param name="sprite"></param>
    ''' <remarks></remarks>
    Protected Sub DrawText(ByVal sprite As Sprite, ByVal width As Integer, ByVal height As Integer, c As System.Drawing.Color, x As Integer, y As Integer)

        Font.DrawText(sprite, Message, x, y, c)

    End Sub

    Protected Sub DrawText(ByVal sprite As Sprite, ByVal width As Integer, ByVal height As Integer, c As System.Drawing.Color, x As Double, y As Double)
        ' Floors before converting, so 12.7 draws at 12 and -0.5 draws at -1, whereas CInt alone
        ' would round to the nearest even integer.
        DrawText(sprite, width, height, c, CInt(Math.Floor(x)), CInt(Math.Floor(y)))
    End Sub

End Class
