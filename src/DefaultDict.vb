''' <summary>
''' A dictionary whose indexer returns DefaultValue for a missing key instead of throwing, and does
''' not add that key.
''' </summary>
Class DefaultDict(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)

    Public Property DefaultValue As TValue

    Default Public Shadows Property Item(key As TKey) As TValue
        Get
            ' Item is shadowed, not overridden, so reading through a Dictionary-typed reference
            ' still throws on a missing key.
            If MyBase.ContainsKey(key) Then
                Return MyBase.Item(key)
            Else
                Return Me.DefaultValue
            End If
        End Get
        Set(value As TValue)
            MyBase.Item(key) = value
        End Set
    End Property
End Class
