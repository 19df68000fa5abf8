''' <summary>
''' A Dictionary whose indexer returns Nothing, the default of TValue, for a missing key instead of
''' throwing; the setter adds or replaces an entry.
''' </summary>
Public Class clsMacroDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)

    Default Public Overloads Property Item(key As TKey) As TValue
        Get
            Dim requestedValue As TValue
            If Not TryGetValue(key, requestedValue) Then Return Nothing
            Return requestedValue
        End Get
        Set(value As TValue)
            MyBase.Item(key) = value
        End Set
    End Property

End Class
