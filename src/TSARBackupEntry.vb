''' <summary>
''' Used to make backups of a train that are saved on the exit of a simulation.
''' These backups store the same info as that in a 'favorite' train, along with the TSAR route of the train.
''' These work just like 'favorites', except that they are used to keep track of trains that end up as
''' unplayer trains when a simulation ends.
''' </summary>
Public Class TSARBackupEntry
    Public Property Name As String
    Public Property DescriptionAndBlockData As String
    Public Property TSARRoute As TSARRoute
    Public Property TSARAssignmentDateString As String
    Public Property TSARAssigner As String
    Public Property Creator As String

    Public ReadOnly Property id As Integer

    Public Sub New(trn As Train)
        Me.Name = trn.Name
        Me.DescriptionAndBlockData = trn.CreateTrainDescLine(trn.BlockDataString, trn.Description)

        Me.TSARRoute = trn.TSARRoute
        Me.TSARAssignmentDateString = trn.TSARAssignmentDateString
        Me.TSARAssigner = trn.TSARAssigner

        Me.Creator = trn.Creator

        ' Each entry takes the next value of a shared counter that starts at 0 in every run, so
        ' ids are unique only within one process and are not kept across sessions.
        Me._id = nextUniqueID
        nextUniqueID += 1
    End Sub

    ''' <summary>
    ''' The route is assigned by reference, so the backup and the train share one TSARRoute
    ''' instance.
    ''' </summary>
    Public Sub ApplyToTrain(trn As Train)
        trn.Name = Me.Name
        trn.ParseDescriptionAndBlockData(Me.DescriptionAndBlockData)
        trn.TSARRoute = Me.TSARRoute
        trn.TSARAssignmentDateString = Me.TSARAssignmentDateString
        trn.TSARAssigner = Me.TSARAssigner

        trn.Creator = Me.Creator
    End Sub

    ''' <summary>
    ''' Creator and id are not compared. The route check uses TSARRoute's = operator, which compares
    ''' route IDs only and yields False whenever either side is Nothing.
    ''' </summary>
    Public Function IsSameTrainAs(other As TSARBackupEntry) As Boolean
        If other Is Nothing Then Return False
        Return (Me.Name = other.Name) AndAlso
                (Me.DescriptionAndBlockData = other.DescriptionAndBlockData) AndAlso
                (Me.TSARRoute = other.TSARRoute) AndAlso
                (Me.TSARAssignmentDateString = other.TSARAssignmentDateString) AndAlso
                (Me.TSARAssigner = other.TSARAssigner)
    End Function

    Private Shared nextUniqueID As Integer = 0
End Class
