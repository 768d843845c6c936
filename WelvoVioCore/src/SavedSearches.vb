Imports System.Text.Json

Public Module SavedSearches
    Private ReadOnly OptionsIndented As New JsonSerializerOptions With {.WriteIndented = True}

    ''' <summary>
    ''' A missing file gives a new empty list. Any failure reading or parsing it gives one too,
    ''' unless throwOnError is set: Save and Delete then keep the other entries instead of
    ''' overwriting them.
    ''' </summary>
    Function Load(Optional throwOnError As Boolean = False) As List(Of SavedSearch)
        Try
            If Not IO.File.Exists(Paths.SavedSearches) Then Return New List(Of SavedSearch)
            Return JsonSerializer.Deserialize(Of List(Of SavedSearch))(
                IO.File.ReadAllText(Paths.SavedSearches))
        Catch ex As Exception
            Dim missing = TryCast(ex, IO.FileNotFoundException)
            If missing?.FileName <> Paths.SavedSearches AndAlso Not Ignore(ex) Then ErrorLog.Error(ex)
            If throwOnError Then Throw

            Return New List(Of SavedSearch)
        End Try
    End Function

    Private Sub Save(list As List(Of SavedSearch))
        If list Is Nothing Then Exit Sub
        IO.Directory.CreateDirectory(Paths.Settings)
        IO.File.WriteAllText(Paths.SavedSearches, JsonSerializer.Serialize(list, OptionsIndented))
    End Sub

    ''' <summary>
    ''' Reloads the file first so other entries survive, then replaces the entry with the same Key
    ''' or appends the item when no entry matches.
    ''' </summary>
    Sub Save(item As SavedSearch)
        Dim list = Load(True)
        Dim index = SavedSearchList.KeyIndex(list, item.Key)
        If index >= 0 Then list(index) = item Else list.Add(item)
        Save(list)
    End Sub

    ''' <summary>
    ''' An unknown key writes nothing, so the file stays untouched.
    ''' </summary>
    Sub Delete(key As Integer)
        Dim list = Load(True)
        Dim index = SavedSearchList.KeyIndex(list, key)
        If index >= 0 Then
            list.RemoveAt(index)
            Save(list)
        End If
    End Sub
End Module
