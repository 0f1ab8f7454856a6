' Reads track sections from YRD file lines. IsYrdFileEncrypted decides from the version line
' whether the file is encrypted. LoadTrack skips to the [Lines] section and builds a TrackSection,
' keyed by its id, from each non-blank line, then checks that every connection points at a loaded
' section. For encrypted files a per-line counter yields the append value handed to each
' TrackSection, so lines must arrive in file order.
Imports ElroBex.TrackSection

Public Module LoadTrackData

    Const LINES_MARKER As String = "[Lines]"
    Const SEQUENCE_LIMIT As Integer = 64
    Private ReadOnly intsequence As Integer() = New Integer() {1, 62, 167, 183, 309, 515, 824, 839, 1063}
    Public Function IsYrdFileEncrypted(versionLine As String) As Boolean
        'Returns true if YRD file is encrypted, false otherwise

        Dim FormatVer As Single = CDbl(versionLine.Remove(0, 16))
        If FormatVer >= 2.2 And FormatVer < 4 Then
            Return True
        End If

        Return False

    End Function
    Public Function LoadTrack(yrdFileLines As Queue(Of String), isFileEncrypted As Boolean) As Dictionary(Of Integer, TrackSection)
        Dim output As New Dictionary(Of Integer, TrackSection)
        Dim control As Integer = 0
        Dim sequence As Integer = 0
        Dim append As Integer = 0
        Dim trigger As Integer = 0

        'Parse YRD file
        'Skip lines until [Lines] marker is found
        Do Until yrdFileLines.Peek = LINES_MARKER
            yrdFileLines.Dequeue()
        Loop
        yrdFileLines.Dequeue() 'Skip the marker itself

        'Parse the rest of the file
        Dim trackSection As TrackSection
        For Each line As String In yrdFileLines
            If isFileEncrypted Then
                control += 1
                If control >= SEQUENCE_LIMIT Then
                    sequence += 1
                    If sequence = intsequence(trigger) Then
                        append = intsequence(trigger)
                        trigger += 1
                        If trigger > 8 Then
                            trigger = 0
                            sequence = 0
                        End If
                    End If
                End If
            End If

            If String.IsNullOrWhiteSpace(line) Then Continue For

            trackSection = New TrackSection(line, isFileEncrypted, append)
            ' A repeated id replaces the earlier section.
            output(trackSection.id) = trackSection
        Next

        ' Runs only after every line is read, since a section may connect to one defined later.
        ValidateTrackConnections(output)
        Return output
    End Function
    Private Sub ValidateTrackConnections(trackSections As Dictionary(Of Integer, TrackSection))
        Dim a, b, c, d As TrackSection
        For Each ts In trackSections.Values
            Try
                ' Each of the four connection ids must be a key; the lookup's exception is
                ' replaced by one naming the section and end.
                a = trackSections(ts.ConnA)
            Catch ex As KeyNotFoundException
                Throw New KeyNotFoundException($"Track section {ts.id} is connected to nonexistent track section {ts.ConnA} at A end")
            End Try
            Try
                b = trackSections(ts.ConnB)
            Catch ex As KeyNotFoundException
                Throw New KeyNotFoundException($"Track section {ts.id} is connected to nonexistent track section {ts.ConnB} at B end")
            End Try
            Try
                c = trackSections(ts.ConnC)
            Catch ex As KeyNotFoundException
                Throw New KeyNotFoundException($"Track section {ts.id} is connected to nonexistent track section {ts.ConnC} at C end")
            End Try
            Try
                d = trackSections(ts.ConnD)
            Catch ex As KeyNotFoundException
                Throw New KeyNotFoundException($"Track section {ts.id} is connected to nonexistent track section {ts.ConnD} at D end")
            End Try
        Next
    End Sub
End Module
