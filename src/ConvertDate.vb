Public Module ConvertDate
    Public Function ConvertDateToInteger(ByVal strdate As String) As Integer

        ' Without "/" or "-", all three parts are 0, which gives 20000000.
        strdate = strdate.Replace("-", "/")

        Dim strbits As String()
        Dim loc As Integer = strdate.IndexOf("/")
        If loc = -1 Then
            strbits = New String(2) {}
            strbits(0) = "0"
            strbits(1) = "0"
            strbits(2) = "0"
        Else
            strbits = strdate.Split("/"c)
        End If

        Dim iday, imonth, iyear As Integer

        'we read mon/day/year
        iday = CInt(strbits(1))
        imonth = CInt(strbits(0))
        iyear = CInt(strbits(2))

        'let's make it 4 digits
        If iyear < 2000 Then iyear += 2000

        'let's make it only 1 number
        Return iday + ((imonth * 100) + (iyear * 10000))

    End Function

    Public Function ConvertIntegerToDate(ByVal dateInteger As Integer) As String
        ' determine which parts of the numer are days, months and years
        Dim day As Integer = dateInteger Mod 100
        Dim month As Integer = ((dateInteger - day) Mod 10000) \ 100
        Dim year As Integer = (dateInteger - day - (month * 100)) \ 10000

        Return String.Format("{0}/{1}/{2}", month, day, year)
    End Function

    ' differentiate from integer function due to different argument
    ' not to do with overloading variable type

    Public Sub ConvertDateToInteger(ByVal iday As Integer, ByVal imth As Integer,
                                    ByVal iyear As Integer, ByRef i As Integer)

        'let's make it 4 digits
        If iyear < 2000 Then iyear += 2000

        'let's make it only 1 number
        i = iday + ((imth * 100) + (iyear * 10000))
    End Sub

End Module
