''' <summary>
''' Finds the first key whose value equals the given object, returning that key paired with True.
''' </summary>
Module DicExtensions
    Friend Function DicContainsValue(ByVal Dic As Dictionary(Of String, Object), ByVal Obj As Object) As KeyValuePair(Of String, Boolean)
        For Each Key As String In Dic.Keys
            If Object.Equals(Dic(Key), Obj) Then
                Return New KeyValuePair(Of String, Boolean)(Key, True)
            End If
        Next
        ' No match, or an empty dictionary, yields a default pair: Nothing key and False.
        Return New KeyValuePair(Of String, Boolean)
    End Function
End Module
