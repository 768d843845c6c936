''' <summary>
''' Gesammelte Geräte-Merkmale: SMBIOS-UUID, Hauptplatine, gehashtes TPM-Endorsement.
''' Jedes Feld ist einzeln optional — ein System, das ein Merkmal nicht bietet oder es
''' blockiert, ist trotzdem verwendbar; <see cref="DeviceHashes.Count"/> zählt, wie viele
''' gelesen werden konnten.
''' </summary>
Public Class DeviceInfo
    ''' <summary>
    ''' Hashes is never Nothing by default. An empty field means that feature could not be read.
    ''' </summary>
    Public Property Hashes As New DeviceHashes
    Public Property Manufacturer As String = ""
    Public Property Product As String = ""
    ''' <summary>Virtuelle Maschine erkannt (Hersteller/Produkt).</summary>
    Public Property IsVirtual As Boolean
    ''' <summary>
    ''' Read always fills these four texts. They are display information and never enter a hash.
    ''' </summary>
    Public Property TpmSource As String
    Public Property TpmVersion As String
    Public Property UuidNote As String
    Public Property BoardNote As String
End Class
