Public Module SavedSearchList
    ''' <summary>Index des Eintrags mit diesem Key, -1 wenn keiner passt.</summary>
    Function KeyIndex(list As List(Of SavedSearch), key As Integer) As Integer
        Return list.FindIndex(Function(s) s.Key = key)
    End Function
End Module
