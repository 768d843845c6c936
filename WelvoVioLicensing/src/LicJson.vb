Imports System.Text.Json

''' <summary>
'''   Shared JSON conventions: camelCase properties, no <c>null</c> fields.
''' </summary>
Public NotInheritable Class LicJson
    ''' <summary>
    ''' One shared instance; the options become read-only after first serializer use.
    ''' </summary>
    Public Shared ReadOnly Options As New JsonSerializerOptions With {
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .DefaultIgnoreCondition = Serialization.JsonIgnoreCondition.WhenWritingNull
    }

    Private Sub New()
    End Sub

    ''' <summary>
    '''   DateTime -&gt; Unix-Sekunden (UTC).
    ''' </summary>
    Public Shared Function ToUnix(t As DateTime) As Long
        ' A DateTime of unspecified kind is treated as local time here.
        Return New DateTimeOffset(t.ToUniversalTime()).ToUnixTimeSeconds()
    End Function

    Public Shared Function FromUnix(s As Long) As DateTime
        Return DateTimeOffset.FromUnixTimeSeconds(s).UtcDateTime
    End Function
End Class
