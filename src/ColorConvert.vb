Public Module ColorConvert

    ''' <summary>
    ''' Returns the base-16 representation of the given integer value.
    ''' </summary>
    ''' <param name="input">The value to be converted.</param>
    ''' <returns>The base 16 representation of the given integer value.</returns>
    Public Function Hex(ByVal input As Integer) As String
        Dim Digits As String() = New String(15) {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}

        Hex = Nothing

        ' Digits are prepended, least significant first. For 300 the steps give "C", then "2C",
        ' then "12C". An input of 0 gives "0". The input must be non-negative, since a negative
        ' remainder would index outside Digits.
        Do
            Dim D As Integer = input Mod 16

            Hex = Digits(D) & Hex

            If input < 16 Then Exit Do
            input \= 16
        Loop
    End Function

End Module
