''' <summary>
''' Carries a license file's raw token strings; the verifier checks the entitlement, activation,
''' trial, certificate, revocation and time tokens.
''' </summary>
Public Class LicenseFile
    Public Property Entitlement As String
    Public Property Activation As String
    Public Property Trial As String
    Public Property IssuerCert As String
    Public Property PortalCert As String
    Public Property Revocations As String
    Public Property Address As String
    Public Property Time As String
End Class
