''' <summary>
''' Message carries the German text for the user; Code keeps the raw code so callers can branch on
''' it.
''' </summary>
Public Class PortalException
    Inherits Exception
    ''' <summary>
    ''' Holds the code exactly as passed, including unknown codes or Nothing, so callers can branch
    ''' on it rather than on the translated Message.
    ''' </summary>
    Public ReadOnly Property Code As String
    ''' <summary>
    ''' The user text is derived from the code alone, so two exceptions with the same code always
    ''' carry the same Message; inner, if given, becomes the InnerException.
    ''' </summary>
    Public Sub New(code As String, Optional inner As Exception = Nothing)
        ' TextFor is Shared because the base constructor call must come first, before any instance
        ' member could be used.
        MyBase.New(TextFor(code), inner)
        Me.Code = code
    End Sub

    ''' <summary>
    ''' Maps a portal error code to a German message; codes are matched exactly and
    ''' case-sensitively.
    ''' </summary>
    Public Shared Function TextFor(code As String) As String
        ' Each code has exactly one case, so adding a code means adding one case before Case Else;
        ' a code without a case still gets the generic message below.
        Select Case code
            Case "network"
                Return "Das Lizenzportal ist nicht erreichbar. Bitte die Internetverbindung prüfen."
            Case "unknown_license"
                Return "Diese Lizenz-ID ist nicht bekannt. Bitte die Eingabe prüfen."
            Case "other_device"
                Return "Diese Lizenz ist bereits fest an einen anderen PC gebunden."
            Case "blocked"
                Return "Diese Lizenz ist gesperrt."
            Case "redeem_expired"
                Return "Die Frist zum Einlösen dieser Lizenz ist abgelaufen."
            Case "device_unusable"
                Return "Dieser PC lässt sich nicht eindeutig erkennen. Bitte an den Anbieter wenden."
            Case "too_many_attempts"
                ' The fifteen minutes is fixed text and is not taken from anything the portal
                ' sends.
                Return "Zu viele Versuche. Bitte in 15 Minuten erneut versuchen."
            ' Both codes deliberately share one message.
            Case "maintenance", "not_configured"
                Return "Das Lizenzportal wird gerade gewartet. Bitte später erneut versuchen."
            Case "unauthorized"
                Return "Das Portal erkennt diesen Ausstellerschlüssel nicht an."
            Case "clock"
                Return "Die Uhrzeit dieses PCs weicht zu stark von der des Portals ab."
            Case "older"
                Return "Im Portal liegt bereits ein neuerer Stand."
            Case "update_missing"
                Return "Die Update-Datei ist derzeit nicht abrufbar. Bitte später erneut versuchen."
            Case "update_damaged"
                Return "Die Update-Datei ist beschädigt und wurde verworfen."
            Case "setup_config_missing"
                Return "Das Portal ist noch nicht eingerichtet. Bitte die Adresse im Browser öffnen."
            Case "server"
                Return "Das Portal hat ein Problem mit Datenbank oder Schreibrechten."
            Case "response"
                Return "Unter dieser Adresse antwortet kein Lizenzportal. Bitte die Adresse prüfen (mit oder ohne www)."
            Case "license_active"
                ' The text says the license is kept rather than deleted, so this code belongs to a
                ' refused delete request.
                Return "Die Lizenz wurde inzwischen eingelöst und ist nicht gesperrt. Sie wird nicht gelöscht."
            Case "not_found"
                Return "Das Portal kennt diese Funktion noch nicht. Bitte die Portal-Dateien aktualisieren (Einstellungen > Lizenzportal, Hilfe)."
            Case "not_empty"
                Return "Das Portal enthält bereits Lizenzen. Wiederherstellen ist nur in ein leeres Portal möglich."
            ' Unknown codes still produce a message that quotes the code; Nothing yields empty
            ' parentheses.
            Case Else
                Return "Das Lizenzportal meldet einen Fehler (" & code & ")."
        End Select
    End Function
End Class
