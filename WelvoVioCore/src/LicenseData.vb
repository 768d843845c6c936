Imports WelvoVio.Licensing

''' <summary>Wie die Lizenz auf der Platte steht (license.json).</summary>
Public Class LicenseData
    ''' <summary>Die unterschriebenen Bausteine der Lizenz.</summary>
    Public Property File As New LicenseFile

    ''' <summary>Lizenz-ID, geschuetzt abgelegt.</summary>
    Public Property IdProtected As String

    ''' <summary>Zeitpunkt, zu dem der Datenschutzhinweis angenommen wurde (Unix-Sekunden). Leer, solange er nicht angenommen ist.</summary>
    Public Property PrivacyAt As Long?

End Class
