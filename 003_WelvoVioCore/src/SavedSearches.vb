Imports System.Text.Json

Public Module SavedSearches
    Private ReadOnly OptionsIndented As New JsonSerializerOptions With {.WriteIndented = True}

    ''' <summary>
    ''' A missing file, or any failure reading or parsing it, gives a new empty list instead of an
    ''' exception.
    ''' </summary>
    Function Load() As List(Of SavedSearch)
        Try
            If Not IO.File.Exists(Paths.SavedSearches) Then Return New List(Of SavedSearch)
            Return JsonSerializer.Deserialize(Of List(Of SavedSearch))(
                IO.File.ReadAllText(Paths.SavedSearches))
        Catch ex As Exception
            Dim missing = TryCast(ex, IO.FileNotFoundException)
            If missing?.FileName <> Paths.SavedSearches AndAlso Not Ignore(ex) Then Theo.Error(ex)

            Return New List(Of SavedSearch)
        End Try
    End Function

    Private Sub Save(list As List(Of SavedSearch))
        Try
            If list Is Nothing Then Exit Sub
            IO.Directory.CreateDirectory(Paths.Settings)
            IO.File.WriteAllText(Paths.SavedSearches, JsonSerializer.Serialize(list, OptionsIndented))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reloads the file first so other entries survive, then replaces the entry with the same Key
    ''' or appends the item when no entry matches.
    ''' </summary>
    Sub Save(item As SavedSearch)
        Dim list = Load()
        Dim index = SearchScopes.KeyIndex(list, item.Key)
        If index >= 0 Then list(index) = item Else list.Add(item)
        Save(list)
    End Sub

    ''' <summary>
    ''' An unknown key writes nothing, so the file stays untouched.
    ''' </summary>
    Sub Delete(key As Integer)
        Dim list = Load()
        Dim index = SearchScopes.KeyIndex(list, key)
        If index >= 0 Then
            list.RemoveAt(index)
            Save(list)
        End If
    End Sub
End Module
