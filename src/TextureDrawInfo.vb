''' <summary>
''' Describes drawing one tile: its index, the source corners and the output position.
''' </summary>
Public Structure TextureDrawInfo
    Public TileIndex As Integer
    Public SourceStartCoords As Point
    Public SourceEndCoords As Point
    Public OutCoords As Point
End Structure
