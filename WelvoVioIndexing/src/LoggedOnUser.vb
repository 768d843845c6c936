' Gets at the Windows user who is logged on interactively, using Terminal Services P/Invoke
' declarations and access tokens. UserName builds a WindowsIdentity from the token that GetToken
' returns and gives back its account name. RunAs and RunAsAsync run a delegate while impersonating
' a given token, or under the process's own identity when the token is Nothing. Shared fields hold
' a token, a session id and a last-check time, next to a lock object and a 30-second recheck
' interval. NoLoggedOnUserException is an IOException whose message says indexing waits until a
' user logs on.
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Derives from IOException, so any Catch for IOException also catches it.
''' </summary>
Public Class NoLoggedOnUserException
    Inherits System.IO.IOException

    Public Sub New()
        MyBase.New("Kein Windows-Benutzer angemeldet - wird indexiert, sobald ein Benutzer angemeldet ist")
    End Sub
End Class

Partial Public NotInheritable Class LoggedOnUser

    ''' <summary>
    ''' The private constructor blocks instances; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Terminal Services API"

    <DllImport("kernel32.dll")>
    Private Shared Function WTSGetActiveConsoleSessionId() As UInteger
    End Function

    ''' <summary>
    ''' SetLastError lets a failure be read through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Shared Function WTSQueryUserToken(sessionId As UInteger, ByRef phToken As IntPtr) As Boolean
    End Function

    <DllImport("wtsapi32.dll", SetLastError:=True)>
    Private Shared Function WTSEnumerateSessions(hServer As IntPtr, reserved As Integer, version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Frees the buffer allocated by WTSEnumerateSessions.
    ''' </summary>
    <DllImport("wtsapi32.dll")>
    Private Shared Sub WTSFreeMemory(pMemory As IntPtr)
    End Sub

    ''' <summary>
    ''' Sequential layout mirrors the native struct, so entries of the enumerated array map field by
    ''' field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure WTS_SESSION_INFO
        Public SessionId As Integer
        Public pWinStationName As IntPtr
        Public State As Integer
    End Structure

    ''' <summary>
    ''' Matches the native WTSActive connect state, meaning a user is actively connected.
    ''' </summary>
    Private Const WTSActive As Integer = 0
    ''' <summary>
    ''' WTSGetActiveConsoleSessionId returns 0xFFFFFFFF when no session is attached to the console.
    ''' </summary>
    Private Const NoSession As UInteger = UInteger.MaxValue

#End Region

    Public Shared Function UserName() As String
        Dim token = GetToken()

        If token Is Nothing Then
            Return Nothing
        End If

        ' Any failure while building the identity yields Nothing rather than an exception.
        Try
            Using identity As WindowsIdentity = New WindowsIdentity(token.DangerousGetHandle)
                Return identity.Name
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared _token As SafeAccessTokenHandle
    Private Shared ReadOnly Gate As New Object
    Private Shared _sessionId As Integer = -1
    Private Shared _checkedUtc As DateTime = DateTime.MinValue
    Private Shared ReadOnly RecheckInterval As TimeSpan = TimeSpan.FromSeconds(30)


    Public Shared Function RunAs(Of T)(token As SafeAccessTokenHandle, f As Func(Of T)) As T
        If token Is Nothing Then
            Return f()
        Else
            ' Impersonation lasts only while f runs.
            Return WindowsIdentity.RunImpersonated(token, f)
        End If
    End Function

    Public Shared Function RunAsAsync(Of T)(token As SafeAccessTokenHandle, f As Func(Of Task(Of T))) As Task(Of T)
        If token Is Nothing Then
            ' With Nothing, the task from f is returned unchanged.
            Return f()
        Else
            Return WindowsIdentity.RunImpersonatedAsync(token, f)
        End If
    End Function

End Class
