' Orders search hits for display by a chosen field. Sort copies the input, picks a primary key and
' comparer per field, and hands them to OrderFirst to get ascending or descending order. It then
' breaks ties by name, using the shlwapi logical comparer, and after that by path, ignoring case.
' Relevance is the one field that skips keying entirely. DefaultDescending gives the starting
' direction a caller can pass into Sort.
Imports System.Runtime.InteropServices

Public NotInheritable Class ResultSorter
    <DllImport("shlwapi.dll", EntryPoint:="StrCmpLogicalW", CharSet:=CharSet.Unicode)>
    Private Shared Function StrCmpLogicalW(psz1 As String, psz2 As String) As Integer
    End Function

    Private Sub New()
    End Sub

    Public Shared Function DefaultDescending(field As ResultSortField) As Boolean
        ' Date and Size start descending, so later dates and larger sizes come first; every other
        ' field starts ascending.
        Return field = ResultSortField.Date OrElse field = ResultSortField.Size
    End Function

    Public Shared Function TypeKey(hit As SearchHit) As String
        ' A null extension becomes empty, and all leading dots are stripped, so ".JPG" and "jpg"
        ' both give "jpg".
        Return If(hit.Extension, "").TrimStart("."c).ToLowerInvariant()
    End Function

    ' Sorts a snapshot of the current results. The sort field is always the primary key;
    ' name and full path act as the natural tie-breakers.
    Public Shared Function Sort(hits As IEnumerable(Of SearchHit), field As ResultSortField, descending As Boolean) As List(Of SearchHit)
        ' A null input yields an empty result. ToList makes a copy, so reversing or ordering never
        ' touches the caller's collection.
        Dim list = If(hits, Enumerable.Empty(Of SearchHit)()).ToList()
        Dim primary As IOrderedEnumerable(Of SearchHit)
        Select Case field
            ' Relevance keeps the incoming order as given, or reversed for ascending, with no
            ' tie-breakers applied.
            Case ResultSortField.Relevance
                If Not descending Then list.Reverse()
                Return list
            Case ResultSortField.Type
                primary = OrderFirst(list, Function(h)
                                               Return TypeKey(h)
                                           End Function, StringComparer.OrdinalIgnoreCase, descending)
            Case ResultSortField.Folder
                primary = OrderFirst(list, Function(h)
                                               Return h.Folder
                                           End Function, NaturalComparer, descending)
            Case ResultSortField.Date
                ' A photo's primary date is its taken date; other files use their modified date.
                primary = OrderFirst(list, Function(h)
                                               Return If(h.TakenAt, h.Modified)
                                           End Function, Comparer(Of Date).Default, descending)
            Case ResultSortField.Size
                primary = OrderFirst(list, Function(h)
                                               Return h.Size
                                           End Function, Comparer(Of Long).Default, descending)
            ' Name, and any field not matched above, sorts by name.
            Case Else
                primary = OrderFirst(list, Function(h)
                                               Return h.Name
                                           End Function, NaturalComparer, descending)
        End Select
        ' OrderBy is stable, and the tie-breakers always run ascending whatever the direction of
        ' the primary key.
        Return primary.ThenBy(Function(h)
                                  Return h.Name
                              End Function, NaturalComparer).ThenBy(Function(h)
                                                                        Return h.Path
                                                                    End Function, StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    Private Shared Function OrderFirst(Of TKey)(list As List(Of SearchHit), key As Func(Of SearchHit, TKey), cmp As IComparer(Of TKey), descending As Boolean) As IOrderedEnumerable(Of SearchHit)
        If descending Then Return Enumerable.OrderByDescending(Of SearchHit, TKey)(list, key, cmp)
        Return Enumerable.OrderBy(Of SearchHit, TKey)(list, key, cmp)
    End Function

    ''' <summary>
    ''' Runs of digits compare numerically, so "img2" sorts before "img10". Null strings are passed
    ''' as empty strings.
    ''' </summary>
    Public Shared ReadOnly NaturalComparer As IComparer(Of String) = Comparer(Of String).Create(
        Function(a, b) StrCmpLogicalW(If(a, ""), If(b, "")))
End Class
