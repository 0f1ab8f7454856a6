''' <summary>
''' Groups a display name with three colors and a caboose flag.
''' </summary>
Public Structure LocoColorData
    Public Name As String
    Public Color1 As Drawing.Color
    Public Color2 As Drawing.Color
    Public Color3 As Drawing.Color
    Public IsCaboose As Boolean
End Structure
