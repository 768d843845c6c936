''' <summary>Gespeicherte Suche, über <see cref="Key"/> eindeutig.</summary>
Public Class SavedSearch
    Public Property Key As Integer
End Class
