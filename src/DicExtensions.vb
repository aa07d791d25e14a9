''' <summary>
''' Reverse lookup helper for dictionaries keyed by string.
''' </summary>
Module DicExtensions
    'Use this to avoid error when using "item with key xxx is already in dictionary"
    Friend Function DicContainsValue(Dic As Dictionary(Of String, Object), Obj As Object) As KeyValuePair(Of String, Boolean)
        ' Linear scan; the first key whose value matches wins.
        For Each key In Dic.Keys
            If Dic(key) Is Obj Then Return New KeyValuePair(Of String, Boolean)(key, True)
        Next

        ' No match gives a Nothing key with False.
        Return New KeyValuePair(Of String, Boolean)(Nothing, False)
    End Function
End Module
