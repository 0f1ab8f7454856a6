''' <summary>
''' Holds the name, size, weight and pulling figures of one locomotive type.
''' </summary>
Public Structure LocoType
    Public Name As String
    Public Length As Integer
    Public Weight As Integer
    Public HP As Integer
    Public TE As Integer
    Public TypeID As Integer
End Structure
