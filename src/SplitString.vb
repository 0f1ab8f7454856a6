''' <summary>
''' Field splitters for the data files. Empty fields are kept, so "a::b" gives three fields.
''' </summary>
Public Module SplitString

    Public Function SplitEquals(ByVal s As String, Optional ByVal count As Integer = Integer.MaxValue) As String()
        Return s.Split(New Char() {"="c}, count)
    End Function

    Public Function SplitComma(ByVal s As String) As String()
        Return s.Split(","c)
    End Function

    Public Function SplitColon(ByVal s As String) As String()
        Return s.Split(":"c)
    End Function

    Public Function SplitHash(ByVal s As String) As String()
        Return s.Split("#"c)
    End Function

    ''' <summary>
    ''' True for an empty or white-space line and for a comment line, one starting with ";" or "#".
    ''' </summary>
    Public Function isBlankOrCommentLine(ByVal s As String) As Boolean
        Dim t As String = s.Trim
        Return t.Length = 0 OrElse t.StartsWith(";") OrElse t.StartsWith("#")
    End Function

End Module
