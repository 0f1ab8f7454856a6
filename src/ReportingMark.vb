Imports Newtonsoft.Json

<JsonObject(MemberSerialization.OptIn)>
Public Class ReportingMark

    ''' <summary>
    ''' Keyed by the text's hash, so lookups for the same mark text share one instance.
    ''' </summary>
    Private Shared KnownMarks As New Dictionary(Of Integer, ReportingMark)

    ''' <summary>
    ''' Opt-in serialization writes only Mark; HashedMark is set in the constructor.
    ''' </summary>
    <JsonProperty>
    Public ReadOnly Property Mark As String
    Public ReadOnly Property HashedMark As Integer

    Public Overrides Function GetHashCode() As Integer
        Return HashedMark
    End Function

    Public Overrides Function ToString() As String
        Return "Reporting Mark '" & Mark & "'"
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' could be another reporting mark class
        If TypeOf obj Is ReportingMark Then Return (Me = CType(obj, ReportingMark))
        ' or a string reporting mark
        If TypeOf obj Is String Then
            ' A plain string matches when it equals the mark text.
            Return (Me.Mark = obj)
        End If
        Return False
    End Function

    Public Shared Operator =(a As ReportingMark, b As ReportingMark)
        ' Reporting Marks are equals if their hashes match (dirty little secret is they SHOULD be interned, and do match here, so this is fine)
        Return (a.HashedMark = b.HashedMark)
    End Operator

    Public Shared Operator <>(a As ReportingMark, b As ReportingMark)
        Return (a.HashedMark <> b.HashedMark)
    End Operator

    Public Sub New(mark As String)
        ' Marks longer than 4 characters are rejected.
        If mark.Length > 4 Then
            Throw New ArgumentException(String.Format("Reporting mark cannot exceed 4 characters: '{0}'", mark))
        End If
        Me.Mark = mark
        Me.HashedMark = mark.GetHashCode
    End Sub

    Public Shared Function GetReportingMark(markText As String) As ReportingMark
        Dim hash As Integer = markText.GetHashCode
        ' An existing instance with the same hash is returned instead of a new one.
        If ReportingMark.KnownMarks.ContainsKey(hash) Then Return ReportingMark.KnownMarks(hash)
        Dim newReportingMark As New ReportingMark(markText)
        ReportingMark.KnownMarks(newReportingMark.HashedMark) = newReportingMark
        Return newReportingMark
    End Function

    Public Shared Function ExtractReportingMark(fullReportingMark As String) As ReportingMark
        ' Return empty Reporting Mark if Reporting Mark is not in form '#### #####' -- if Reporting Marks in the future can exceed 4 characters, this should fail gracefully and be changed.
        Dim indexOf1stSpace As Integer = fullReportingMark.IndexOf(" ")
        ' The first space must sit at index 0 to 4; "ABCD 1234" yields "ABCD", while "ABCDE 12" or
        ' text without a space yields the mark for "".
        If Not (indexOf1stSpace <> -1 AndAlso indexOf1stSpace < 5) Then Return ReportingMark.GetReportingMark("")
        Dim markText As String = fullReportingMark.Substring(0, indexOf1stSpace)
        Return ReportingMark.GetReportingMark(markText)
    End Function

    Public Function ToJSON() As String
        Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects}
        Return JsonConvert.SerializeObject(Me, Formatting.Indented)
    End Function

    Public Shared Function FromJSON(json As String) As ReportingMark
        Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Objects}
        Dim parsedMark As ReportingMark = JsonConvert.DeserializeObject(json, GetType(ReportingMark))
        ' Returns the cached instance when one with this hash exists; otherwise the parsed mark is
        ' cached.
        If ReportingMark.KnownMarks.ContainsKey(parsedMark.HashedMark) Then
            Return ReportingMark.KnownMarks(parsedMark.HashedMark)
        End If
        ReportingMark.KnownMarks(parsedMark.HashedMark) = parsedMark
        Return parsedMark
    End Function

End Class
