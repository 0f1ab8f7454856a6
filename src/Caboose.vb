''' <summary>
''' A caboose (equipment).
''' </summary>
Public NotInheritable Class Caboose
    Inherits Vehicle

#Region "Constructor method"

    Public Sub New()
        ' Every caboose takes entry 3 of GameData.CarTypes.
        Me.CarType = GameData.CarTypes(VehicleUtilities.CAR_TYPE_ID_CABOOSE)
        ' These colors are only defaults; ParseTypeIDLine or CopyPropertiesTo replaces all three.
        Me.BaseColor = Color.Fuchsia
        Me.SecondColor = Color.White
        Me.UnusedColor = Color.Black
    End Sub

#End Region

#Region "Other Instance Methods"

    Public Overrides Sub CopyPropertiesTo(ByVal vehCopy As Vehicle, Optional copyPositionData As Boolean = True)
        ' The base class copies the shared vehicle data first, including position data only when
        ' copyPositionData is True, and then the three caboose colors are copied on top.
        MyBase.CopyPropertiesTo(vehCopy, copyPositionData)
        ' DirectCast throws InvalidCastException unless vehCopy is a Caboose.
        With DirectCast(vehCopy, Caboose)
            .BaseColor = Me.BaseColor
            .SecondColor = Me.SecondColor
            .UnusedColor = Me.UnusedColor
        End With
    End Sub

#End Region

#Region "Instance Properties"

    Public Overrides ReadOnly Property TypeGroup As String = "C"

    Public Overrides Property CarType As CarType

    Public Property BaseColor As Color

    Public Property SecondColor As Color

    Public Property UnusedColor As Color

    ''' <summary>
    ''' Length and weight are fixed and do not depend on load state.
    ''' </summary>
    Public Overrides ReadOnly Property Length As Integer
        Get
            Return 50
        End Get
    End Property

    Public Overrides ReadOnly Property Weight As Integer
        Get
            Return 60000
        End Get
    End Property
#End Region

#Region "Reading And Writing Text Data Files"

    Public Overrides Sub ParseTypeIDLine(ByVal line As String)
        ' The base parser sees the full line first. This method then drops the first seven
        ' characters before splitting, and it ignores token 0.
        MyBase.ParseTypeIDLine(line)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Line Syntax:  "TypeID:BaseColor:SecondColor:UnusedColor"
        '                    0        1           2           3    
        Dim tokens() As String = SplitString.SplitColon(line.Remove(0, 7))
        ' Each color token goes through CInt and then ColorTranslator.FromOle, so a non-numeric
        ' token throws InvalidCastException. A line with fewer than four tokens throws
        ' IndexOutOfRangeException.
        Me.BaseColor = ColorTranslator.FromOle(CInt(tokens(1)))
        Me.SecondColor = ColorTranslator.FromOle(CInt(tokens(2)))
        Me.UnusedColor = ColorTranslator.FromOle(CInt(tokens(3)))
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Sub

    ''' <summary>
    ''' The base line and the text from FormatColorString are joined with one colon, in BaseColor,
    ''' SecondColor, UnusedColor order, the same order ParseTypeIDLine reads tokens 1 to 3.
    ''' </summary>
    Public Overrides Function GetTypeIDLine() As String
        'Line Syntax:  "TypeID:BaseColor:SecondColor:UnusedColor"
        '                    0        1           2           3    
        Return String.Format("{0}:{1}", MyBase.GetTypeIDLine, _
                             VehicleUtilities.FormatColorString(Me.BaseColor, Me.SecondColor, Me.UnusedColor))
    End Function

#End Region

End Class
