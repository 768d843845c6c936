Imports WelvoVio.Licensing

''' <summary>Bestellmail mit Anschrift, Betreff und Text, ohne Anhang. Verschickt wird sie ueber das Mailprogramm des Nutzers.</summary>
Public Class OrderMail

    ''' <summary>Anschrift.</summary>
    Public Property Address As String

    ''' <summary>Betreff.</summary>
    Public Property Subject As String

    ''' <summary>Inhalt.</summary>
    Public Property Body As String

    ''' <summary>True, wenn eine vorhandene Lizenz verlaengert werden soll.</summary>
    Public Property IsRenewal As Boolean

    ''' <param name="licenseIdNormalized">Die Lizenz-ID; sie wird erneut normalisiert. Ohne gueltige ID entsteht eine Erstbestellung.</param>
    Public Shared Function Create(status As LicenseStatus, customerName As String, licenseIdNormalized As String, provider As Provider, version As Version) As OrderMail
        ' Normalized again, so any text or Nothing can be passed. Without a valid ID this becomes
        ' a first order.
        Dim id = LicenseId.Normalize(licenseIdNormalized)
        ' A renewal needs a valid ID and a paid licence state. Trial states lead to a first
        ' purchase.
        Dim renewal = id IsNot Nothing AndAlso (status.State = LicenseState.Valid OrElse status.State = LicenseState.ExpiringSoon OrElse
                status.State = LicenseState.Grace OrElse status.State = LicenseState.Expired) ' Trial/TrialExpired nicht verlängerbar, sondern Erstkauf.
        Dim b As New List(Of String) From {"Guten Tag,", ""}
        If renewal Then
            b.Add("wir möchten unsere WelvoVio-Lizenz um 365 Tage verlängern.")
            b.Add("")
            ' Only the last four characters are shown, e.g. "…-WXYZ".
            b.Add("Lizenz: …-" & id.Substring(id.Length - 4))
            If status.Until.HasValue Then b.Add($"Gültig bis: {status.Until.Value.ToLocalTime():dd.MM.yyyy}")
            b.Add("Firma/Name: " & customerName)
        Else
            b.Add("wir möchten WelvoVio bestellen (Laufzeit 365 Tage je PC).")
            b.Add("")
            b.Add("Anzahl der PCs: 1")
            b.Add("Firma/Name: ")
            b.Add("Ansprechpartner: ")
            b.Add("Rechnungsanschrift: ")
            b.Add("Telefon: ")
        End If
        b.Add("")
        ' ToString(3) needs a build number in version, otherwise it throws.
        b.Add("WelvoVio-Version: " & version.ToString(3))
        b.Add("")
        b.Add("Mit freundlichen Grüßen")
        Return New OrderMail With {.Address = provider.Email, .IsRenewal = renewal,
               .Body = String.Join(vbCrLf, b), .Subject = If(renewal, "WelvoVio: Verlängerung bestellen", "WelvoVio: Lizenz bestellen")}
    End Function

    ''' <summary>mailto-Link fuer das Mailprogramm.</summary>
    Public Function MailtoUri() As String
        ' "@" is restored after escaping so the address stays readable. Subject and body are fully
        ' escaped, with line breaks as %0D%0A.
        Return "mailto:" & Uri.EscapeDataString(Address).Replace("%40", "@") & "?subject=" & Uri.EscapeDataString(Subject) & "&body=" & Uri.EscapeDataString(Body)
    End Function

End Class
