' Talks to a licensing portal over HTTP and turns every reply into either a parsed object or a
' PortalException carrying a short code. The base class checks the portal address and owns one
' HttpClient with redirects disabled and a response size cap. The derived client builds the trial,
' activation and update-lookup requests on that shared send path, posting JSON bodies serialized
' with their runtime type. Update downloads use a separate long-timeout client and stream into a
' caller-supplied stream, counting bytes against the manifest. Disposing the client releases the
' shared HttpClient.
Option Strict On : Option Explicit On

Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Text.Json

''' <summary>Gemeinsame Basis fuer alle Portal-Clients: URL-Validierung, HTTP-Client, sicheres Senden.</summary>
Public MustInherit Class PortalClientBase : Implements IDisposable

    ''' <summary>
    ''' 16 * 1024 * 1024 = 16,777,216 bytes, applied as the buffer limit for responses the shared
    ''' client reads fully into memory.
    ''' </summary>
    Private Const MaxResponse As Integer = 16 * 1024 * 1024

    Protected ReadOnly Http As HttpClient
    Protected ReadOnly BaseUri As Uri

    Protected Sub New(baseUrl As String, timeout As TimeSpan)
        If Not IsAllowedUrl(baseUrl) Then Throw New ArgumentException("Die Portal-Adresse muss mit https:// beginnen.")
        ' Trimming and then appending exactly one slash makes relative paths extend the base path
        ' instead of replacing its last segment: a base path ending in "api" becomes "api/", so
        ' "v1/trial" resolves to "api/v1/trial".
        BaseUri = New Uri(baseUrl.Trim.TrimEnd("/"c) & "/")
        ' With redirects off, a 3xx reply is returned as is, so SendAsync sees a non-200 status
        ' and reports an error instead of following it.
        Http = New HttpClient(New SocketsHttpHandler() With {.AllowAutoRedirect = False}) With {
            .Timeout = timeout, .MaxResponseContentBufferSize = MaxResponse}
        Http.DefaultRequestHeaders.UserAgent.ParseAdd("WelvoVio")
    End Sub

    ''' <summary>Erlaubt https und Loopback-http, keine Zugangsdaten/keine Query/kein Fragment in der URL.</summary>
    Public Shared Function IsAllowedUrl(url As String) As Boolean
        Dim u As Uri = Nothing
        ' Nothing is treated as an empty string, which is not an absolute URI, so the result is
        ' False.
        If Not Uri.TryCreate((If(url, "")).Trim, UriKind.Absolute, u) Then Return False
        If u.UserInfo.Length > 0 OrElse u.Query.Length > 0 OrElse u.Fragment.Length > 0 Then Return False
        ' Plain http is accepted only when the host is loopback; every other scheme is rejected.
        Return u.Scheme = Uri.UriSchemeHttps OrElse (u.Scheme = Uri.UriSchemeHttp AndAlso u.IsLoopback)
    End Function

    ''' <summary>JSON-Body; explizit mit dem Laufzeittyp serialisiert (kein polymorphes Weglassen von Feldern).</summary>
    Protected Shared Function JsonBody(data As Object) As String
        ' Using data.GetType writes the properties of the actual object even when it is passed as
        ' Object; data must not be Nothing, or GetType throws.
        Return JsonSerializer.Serialize(data, data.GetType, LicJson.Options)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Http.Dispose()
    End Sub

    ''' <summary>
    ''' Expected shape of error replies; only the Error text is read.
    ''' </summary>
    Private Class ErrorBody : Public Property [Error] As String : End Class

    Protected Async Function SendAsync(Of T As Class)(req As HttpRequestMessage, ct As Threading.CancellationToken) As Task(Of T)
        Dim statusCode As Integer
        Dim json As String
        Try
            Using resp = Await Http.SendAsync(req, ct).ConfigureAwait(False)
                statusCode = CInt(resp.StatusCode)
                ' The whole body is read into a string before the response is disposed, so parsing
                ' below runs after the response is released.
                json = Await resp.Content.ReadAsStringAsync(ct).ConfigureAwait(False)
            End Using
        Catch ex As HttpRequestException
            Throw New PortalException("network", ex)
        Catch ex As TaskCanceledException When Not ct.IsCancellationRequested
            Throw New PortalException("network", ex)
        End Try
        ' A JSON parse failure, a 200 body that parses to Nothing, or an error reply without error
        ' text all fall through to the generic "response" exception.
        Try
            If statusCode = 200 Then
                Dim ok = JsonSerializer.Deserialize(Of T)(json, LicJson.Options)
                If ok IsNot Nothing Then Return ok
            Else
                Dim eb = JsonSerializer.Deserialize(Of ErrorBody)(json, LicJson.Options)
                If Not String.IsNullOrEmpty(eb?.Error) Then Throw New PortalException(eb.Error, Nothing)
            End If
        Catch ex As JsonException
        End Try
        Throw New PortalException("response", Nothing)
    End Function

End Class

''' <summary>Portal-Client: Aktivierung, Test-Start, Update-Pruefung und -Download.</summary>
Public Class PortalClient : Inherits PortalClientBase

    Public Sub New(baseUrl As String)
        MyBase.New(baseUrl, TimeSpan.FromSeconds(30))
    End Sub

    Private Class ActivateRequest
        Public Property Auth As String
        Public Property Device As DeviceHashes
        Public Property Nonce As String
    End Class

    ''' <summary>Startet einen Testzeitraum fuer das Geraet.</summary>
    Public Function StartTrialAsync(device As DeviceHashes,
                                    Optional nonce As String = Nothing,
                                    Optional ct As Threading.CancellationToken = Nothing) As Task(Of LicenseFile)
        ' Trial requests leave Auth unset; only the device and the optional nonce are sent.
        Return PostAsync("v1/trial", New ActivateRequest() With {
                .Device = device, .Nonce = nonce}, ct)
    End Function

    Public Function ActivateAsync(licenseIdNormalized As String,
                                  device As DeviceHashes,
                                  Optional nonce As String = Nothing,
                                  Optional ct As Threading.CancellationToken = Nothing) As Task(Of LicenseFile)
        Return PostAsync("v1/activate", New ActivateRequest() With {
                .Auth = LicenseId.AuthSecret(licenseIdNormalized),
                .Device = device, .Nonce = nonce}, ct)
    End Function

    Public Class UpdateInfo
        Public Property Update As String
        Public Property Address As String
    End Class

    Public Async Function GetUpdateAsync(Optional ct As Threading.CancellationToken = Nothing) As Task(Of UpdateInfo)
        Using req = New HttpRequestMessage(HttpMethod.Get, New Uri(BaseUri, "v1/update"))
            Return Await SendAsync(Of UpdateInfo)(req, ct).ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>Laedt die Update-Datei in einen Stream; zaehlt die Bytes gegen die Manifest-Groesse mit.</summary>
    Public Async Function DownloadAsync(manifest As UpdateManifest, target As IO.Stream,
                                        progress As IProgress(Of Double), ct As Threading.CancellationToken) As Task
        ' The file name is checked before it is appended to the "updates/" path.
        If Not UpdateManifest.IsValidFile(manifest.File) Then Throw New ArgumentException("Ungueltiger Dateiname")
        ' A separate client is needed because the shared one has a 30-second timeout and a buffer
        ' cap; here the body is streamed with a two-hour limit.
        Using dl = New HttpClient(New SocketsHttpHandler() With {.AllowAutoRedirect = False,
                           .ConnectTimeout = TimeSpan.FromSeconds(30)}) With {.Timeout = TimeSpan.FromHours(2)}
            dl.DefaultRequestHeaders.UserAgent.ParseAdd("WelvoVio")
            Try
                Using resp = Await dl.GetAsync(New Uri(BaseUri, "updates/" & manifest.File),
                                               HttpCompletionOption.ResponseHeadersRead, ct).ConfigureAwait(False)
                    If resp.StatusCode <> HttpStatusCode.OK Then Throw New PortalException("update_missing", Nothing)
                    Using src = Await resp.Content.ReadAsStreamAsync(ct).ConfigureAwait(False)
                        ' 81920-byte read buffer.
                        Dim buf = New Byte(81919) {}, total As Long = 0, n As Integer
                        Do
                            n = Await src.ReadAsync(buf, 0, buf.Length, ct).ConfigureAwait(False)
                            If n = 0 Then Exit Do
                            total += n
                            ' The check comes before the write, so the target never receives more
                            ' than manifest.Size bytes: with Size 100000, reads of 81920 and 20000
                            ' give 101920 and throw before the second chunk is written.
                            If total > manifest.Size Then Throw New PortalException("update_damaged", Nothing)
                            Await target.WriteAsync(buf, 0, n, ct).ConfigureAwait(False)
                            ' Reports the fraction done, e.g. 81920 of 163840 bytes gives 0.5.
                            If progress IsNot Nothing Then progress.Report(total / manifest.Size)
                        Loop
                        ' A stream that ends early is reported as damaged just like one that runs
                        ' long.
                        If total <> manifest.Size Then Throw New PortalException("update_damaged", Nothing)
                    End Using
                End Using
            Catch ex As HttpRequestException
                Throw New PortalException("network", ex)
            Catch ex As HttpIOException
                ' HttpIOException covers a connection that breaks while the body is being read.
                Throw New PortalException("network", ex)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Shared by trial start and activation; both return a LicenseFile parsed by SendAsync.
    ''' </summary>
    Private Async Function PostAsync(path As String, body As Object, ct As Threading.CancellationToken) As Task(Of LicenseFile)
        Using req = New HttpRequestMessage(HttpMethod.Post, New Uri(BaseUri, path))
            req.Content = New StringContent(JsonBody(body), Encoding.UTF8, "application/json")
            Return Await SendAsync(Of LicenseFile)(req, ct).ConfigureAwait(False)
        End Using
    End Function
End Class
