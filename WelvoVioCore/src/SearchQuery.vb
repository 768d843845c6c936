''' <summary>Search input from the client.</summary>
Public Class SearchQuery
    Public Property Text As String = ""
    ''' <summary>
    ''' Caps results at 500 rows unless the client sets another limit.
    ''' </summary>
    Public Property Limit As Integer = 500
    ''' <summary>Photo-location filter center (nothing = no location filter).</summary>
    Public Property Center As GeoPlace
    ''' <summary>Radius in kilometres (default 10).</summary>
    Public Property RadiusKm As Double = 10
    ''' <summary>Photo date range filter (nullable).</summary>
    Public Property DateFrom As DateTime?
    Public Property DateTo As DateTime?

    ''' <summary>
    ''' Text and Limit do not count, so a text-only query reports no filter. A Center with the
    ''' default radius still counts.
    ''' </summary>
    Public ReadOnly Property HasFilter As Boolean
        Get
            Return Center IsNot Nothing OrElse DateFrom.HasValue OrElse DateTo.HasValue
        End Get
    End Property
End Class
