''' <summary>
''' Encapsulates logic for a Train Filename. Train filenames include important
''' PBEM metadata, as well as a checksum code
''' </summary>
Public Class TrainFilename
    ''' <summary>
    ''' Map along whose ExitsGoing this file has been saved
    ''' </summary>
    Public Property MapID As MapID
    ''' <summary>
    ''' Exit on the specified map which this train has been saved towards (or left from)
    ''' </summary>
    Public Property ExitNumber As Integer

    ''' <summary>
    ''' Number of Locomotives on the train at time of save
    ''' </summary>
    Public Property LocoCount As Integer
    ''' <summary>
    ''' Number of local wagons on the train at time of save (loaded by the PBEM model at the other end)
    ''' </summary>
    Public Property CarCount As Integer
    ''' <summary>
    ''' Number of cabooses on the train at time of save
    ''' </summary>
    Public Property CabooseCount As Integer

    ''' <summary>
    ''' Day number train file saved. Day counter keeps track of number of 'actual game' days elapsed in PBEM game.
    ''' Newer TR2 file formats allow trains to be save to distant players - but in a Copy marker, which has multiple files
    ''' If a FBs send a manifest to the players, they should set the same Day Number on all copies of the train file they
    ''' send, so that the Copy marker can be valid
    ''' </summary>
    Public Property DayNumber As Integer
    ''' <summary>
    ''' ID of this train file. Unique within the game's train run on a particular date.
    ''' If left as '[uid]' then the unique id is computed as f(Checksum) and is the last 3 digits of the computed checksum.
    ''' This can be overridden if user manually sets the ID.
    ''' </summary>
    Public Property UniqueID As String
    ''' <summary>
    ''' Player who has sent this train file. If blank, this file was saved to the player's own harddisk, not sent to another player at the other end of the line.
    ''' </summary>
    Public Property FromPlayer As String
    ''' <summary>
    ''' Player to whom this train has been sent. If blank, this file was saved to the player's own harddisk, not sent to another player at the other end of the line.
    ''' </summary>
    Public Property ToPlayer As String

    ''' <summary>
    ''' Stored without the leading dot. ToFilename adds the dot back.
    ''' </summary>
    Private _Extension As String

    ''' <summary>
    ''' File extension without the dot (e.g. "tr2"); a leading dot given to the setter is stripped
    ''' </summary>
    Public Property Extension As String
        Get
            Return _Extension
        End Get
        Set(value As String)
            ' Strip leading "." from ext
            If value.StartsWith(".") Then value = value.Substring(1)
            _Extension = value
        End Set
    End Property

    'Pattern for game start (automatically saved)
    Private Const LOCAL_FILENAME_PATTERN As String = "Y{0}-{1}E{2}F{3}C{4}-{5}-{6}.{7}"
    'Pattern for everything else
    Private Const REMOTE_FILENAME_PATTERN As String = "Y{0}-{1}E{2}F{3}C{4}-{5}{6}-{7}-{8}.{9}"

    ''' <summary>
    ''' A DayNumber of -1 means "not set". Local filenames never carry a day, so it stays -1 when
    ''' parsed from them.
    ''' </summary>
    Public Sub New()
        DayNumber = -1
        FromPlayer = Nothing
    End Sub

    Public Sub SetDayNumberIfNotSet(newDayNumber As Integer)
        ' Only the first value set sticks. Later calls leave an existing day unchanged.
        If DayNumber = -1 Then DayNumber = newDayNumber
    End Sub

    Public Function ToFilename() As String
        ' Local example: map 7, exit 3, 2 locos, 15 cars, 1 caboose, UID "042", from "p1" gives
        ' "Y7-03E02F015C1-042-p1.tr2". Remote with day 12 and to "p2" gives
        ' "Y7-03E02F015C1-012042-p2-p1.tr2"; note ToPlayer comes before FromPlayer.
        If String.IsNullOrEmpty(ToPlayer) Then
            'File has been saved from game start (or an existing game has been loaded). It has
            'never been saved as a 'Send' or 'SendAndSave'. In this case use the 'local' FN pattern
            Return String.Format(LOCAL_FILENAME_PATTERN, _
                                 CInt(Me.MapID).ToString(), ExitNumber.ToString("D2"), LocoCount.ToString("D2"), CarCount.ToString("D3"), CabooseCount.ToString("D1"), _
                                 UniqueID, _
                                 FromPlayer, Extension)
        Else
            'If a train filename has ever been used to save a train to another player, then use the extended,
            'pbem-style filename
            Return String.Format(REMOTE_FILENAME_PATTERN, _
                             CInt(Me.MapID), ExitNumber.ToString("D2"), LocoCount.ToString("D2"), CarCount.ToString("D3"), CabooseCount.ToString("D1"), _
                             DayNumber.ToString("D3"), UniqueID, ToPlayer, FromPlayer, _
                             Extension)
        End If
    End Function

    ''' <summary>
    ''' Parses the ToFilename patterns back. Parts are split on '-', so a '-' inside a UID or player
    ''' name changes the part count. GetExtension returns the dot, which the Extension setter
    ''' strips.
    ''' </summary>
    Public Shared Function FromFilepath(filepath As String) As TrainFilename
        Dim ext As String = System.IO.Path.GetExtension(filepath)
        Dim filepart As String = System.IO.Path.GetFileNameWithoutExtension(filepath)

        Dim filenameParts() As String = filepart.Split("-"c)

        Dim tf As New TrainFilename()
        tf.Extension = ext

        ' Pop off first 3 bits
        tf.MapID = ElroBex.MapID.FromInt(CInt(filenameParts(0).Substring(1)))
        ' Part 1 is like "03E02F015C1": exit, E, locos, F, cars, C, cabooses.
        tf.ExitNumber = CInt(filenameParts(1).Split("E"c)(0))
        tf.LocoCount = CInt(filenameParts(1).Split("E"c)(1).Split("F"c)(0))
        tf.CarCount = CInt(filenameParts(1).Split("F"c)(1).Split("C"c)(0))
        tf.CabooseCount = CInt(filenameParts(1).Split("C"c)(1))

        ' Exactly three characters means a UID alone. Otherwise the first three characters are the
        ' day number and the rest is the UID.
        If filenameParts(2).Count() = 3 Then
            'Third part is just the train UID
            tf.UniqueID = filenameParts(2)
        Else
            tf.DayNumber = CInt(filenameParts(2).Substring(0, 3))
            tf.UniqueID = filenameParts(2).Substring(3)
        End If

        ' More than four parts means the remote pattern (to, then from). Otherwise part 3 is the
        ' sender.
        If filenameParts.Count > 4 Then
            tf.ToPlayer = filenameParts(3)
            tf.FromPlayer = filenameParts(4)
        Else
            tf.ToPlayer = Nothing
            tf.FromPlayer = filenameParts(3)
        End If

        Return tf
    End Function
End Class
