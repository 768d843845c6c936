Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.Json

''' <summary>
'''   License provider settings, read from the embedded resource provider.json: the master key
'''   (<see cref="MasterPub"/>), the portal (<see cref="PortalUrl"/>) and the company details that
'''   <see cref="PrivacyText"/> fills into the bundled privacy text.
''' </summary>
Public Class Provider
    ''' <summary>Provider master key (public part), Base64URL encoded. String.Empty = no key.</summary>
    Public Property MasterPub As String = ""
    ''' <summary>License portal address. String.Empty = none.</summary>
    Public Property PortalUrl As String = ""
    Public Property Company As String = ""
    Public Property Street As String = ""
    Public Property City As String = ""
    Public Property Email As String = ""

    ''' <summary>
    ''' Cached instance; stays Nothing until Current is first read.
    ''' </summary>
    Private Shared _current As Provider

    ''' <summary>Active provider settings (embedded provider.json of the assembly), loaded on first use.</summary>
    Public Shared ReadOnly Property Current As Provider
        Get
            If _current Is Nothing Then
                _current = Load()
            End If
            Return _current
        End Get
    End Property

    Private Shared Function Load() As Provider
        Return JsonSerializer.Deserialize(Of Provider)(ReadResource("provider.json"), LicJson.Options)
    End Function

    ''' <summary>Provider master key (public part) as raw bytes; <c>Nothing</c> = no key or unreadable.</summary>
    Public Function MasterKey() As Byte()
        ' Empty or whitespace-only means no key, the same result as an unreadable one.
        If String.IsNullOrWhiteSpace(MasterPub) Then Return Nothing
        Try
            ' Only malformed Base64 maps to Nothing; any other exception from decoding still
            ' propagates.
            Return B64.Dec(MasterPub.Trim())
        Catch ex As FormatException
            Return Nothing
        End Try
    End Function

    ''' <summary>The bundled privacy text with the company details filled in.</summary>
    Public Function PrivacyText() As String
        ' Replacements are literal and case-sensitive; placeholders missing from the text are
        ' skipped, and unknown ones remain as written.
        Return ReadResource("datenschutz.txt").Replace("{Firma}", Company).Replace("{Strasse}", Street) _
                                              .Replace("{Ort}", City).Replace("{EMail}", Email)
    End Function

    Private Shared Function ReadResource(name As String) As String
        ' The name must match the manifest resource name exactly; a missing resource yields
        ' Nothing and the StreamReader constructor then throws.
        Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream(name)
            Using reader As New StreamReader(s, Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
End Class
