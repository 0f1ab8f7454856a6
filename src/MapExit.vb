''' <summary>
''' Describes one exit of a map. ExitLabel is simply the exit number as text.
''' </summary>
Public Class MapExit   'Do not modify this class definition. It is transferred from SelsaNix to FYMTrain. The 2 must be identical.
    Public ReadOnly Property ExitNumber As Integer
    Public ReadOnly Property TrackSectionID As Integer
    Public ReadOnly Property MapID As MapID  'This will be set to a MIM ID for internally connected exits
    Public ReadOnly Property XOut As Integer
    Public ReadOnly Property YOut As Integer
    Public ReadOnly Property ExitLabel As String

    Public Sub New(ByVal exitNumber As Integer, ByVal trackSectionID As Integer, ByVal mapID As MapID, ByVal xOut As Integer, ByVal yOut As Integer)
        _ExitNumber = exitNumber
        _TrackSectionID = trackSectionID
        _MapID = mapID
        _XOut = xOut
        _YOut = yOut
        _ExitLabel = CStr(exitNumber)
    End Sub

    ''' <summary>
    ''' Only MapID changes here. The track section, the coordinates and the label stay the same.
    ''' </summary>
    Public Sub AssignExitToMIM(ByVal mimYardID As MapID)
        _MapID = mimYardID
    End Sub

End Class
