''' <summary>
''' The process-wide random number source.
''' </summary>
Public Module RNG

    Private ReadOnly _random As New Random()

    ''' <summary>A number in [0, 1).</summary>
    Public Function RandomProbability() As Double
        Return _random.NextDouble()
    End Function

    ''' <summary>True with probability p.</summary>
    Public Function RandomTrueFalse(ByVal p As Double) As Boolean
        Return RandomProbability() < p
    End Function

    ''' <summary>A whole number from min to max, both included.</summary>
    Public Function RandomInt(ByVal min As Integer, ByVal max As Integer) As Integer
        Return _random.Next(min, max + 1)
    End Function

End Module
