' Encrypts and decrypts setting values with the Windows Data Protection API in crypt32.dll.
' Protect turns the text into UTF-8 bytes, encrypts them and stores the result as Base64 behind
' the dpapi: marker; Unprotect checks the marker, then decodes and decrypts. Both go through
' Transform. Transform copies the data and the fixed entropy into unmanaged DATA_BLOBs, calls the
' API in machine scope with prompts forbidden, copies the result back and frees every buffer.
' Because the key belongs to the machine, another account on the same computer can read a
' protected value, but a different computer cannot.
Imports System.Runtime.InteropServices

''' <summary>
''' Verschlüsselt geheime Einstellungswerte (Passwörter für verbundene
''' Laufwerke) über die Windows-Datenschutz-API (DPAPI), damit sie nicht
''' im Klartext in der Einstellungsdatei liegen.
''' </summary>
Partial Public NotInheritable Class SecretProtector

    ''' <summary>Kennzeichnung verschlüsselter Einstellungswerte.</summary>
    Public Const Prefix As String = "dpapi:"

    ''' <summary>
    ''' Makes the call fail instead of showing a prompt.
    ''' </summary>
    Private Const CRYPTPROTECT_UI_FORBIDDEN As Integer = &H1
    ''' <summary>
    ''' Uses the machine key instead of the calling user's key.
    ''' </summary>
    Private Const CRYPTPROTECT_LOCAL_MACHINE As Integer = &H4

    <StructLayout(LayoutKind.Sequential)>
    Private Structure DATA_BLOB
        Public cbData As Integer
        Public pbData As IntPtr
    End Structure

    ''' <summary>
    ''' SetLastError lets Transform read the failure code through Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("crypt32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CryptProtectData(ByRef pDataIn As DATA_BLOB,
            szDataDescr As String, ByRef pOptionalEntropy As DATA_BLOB,
            pvReserved As IntPtr, pPromptStruct As IntPtr,
            dwFlags As Integer, ByRef pDataOut As DATA_BLOB) As Boolean
    End Function

    <DllImport("crypt32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function CryptUnprotectData(ByRef pDataIn As DATA_BLOB,
            ppszDataDescr As IntPtr, ByRef pOptionalEntropy As DATA_BLOB,
            pvReserved As IntPtr, pPromptStruct As IntPtr,
            dwFlags As Integer, ByRef pDataOut As DATA_BLOB) As Boolean
    End Function

    ''' <summary>
    ''' The output buffer is allocated by the API and has to be released with LocalFree.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Private Shared Function LocalFree(hMem As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Protect and Unprotect must use exactly these bytes. If they change, stored values can no
    ''' longer be decrypted and Unprotect returns Nothing for them.
    ''' </summary>
    Private Shared ReadOnly Entropy As Byte() = Text.Encoding.UTF8.GetBytes("WelvoVio.NetworkCredential.v1")

    Private Sub New()
    End Sub

    ''' <summary>Klartext verschlüsseln -> Text für die Einstellungsdatei.</summary>
    Public Shared Function Protect(plainText As String) As String
        ' An empty input stays empty without the marker, and Unprotect maps empty back to empty.
        If String.IsNullOrEmpty(plainText) Then Return ""
        Dim cipher = Transform(Text.Encoding.UTF8.GetBytes(plainText), True)
        Return Prefix & Convert.ToBase64String(cipher)
    End Function

    ''' <summary>Text aus der Einstellungsdatei entschlüsseln -> Klartext.
    ''' Leer ergibt leer; ohne Kennzeichnung oder nicht entschlüsselbar
    ''' (anderer Nutzer, beschädigter Wert): Nothing.</summary>
    Public Shared Function Unprotect(protectedText As String) As String
        If String.IsNullOrEmpty(protectedText) Then Return ""
        ' A value without the marker, such as plain text, is refused instead of being returned as
        ' it is.
        If Not protectedText.StartsWith(Prefix, StringComparison.Ordinal) Then Return Nothing
        Try
            Dim cipher = Convert.FromBase64String(protectedText.Substring(Prefix.Length))
            Return Text.Encoding.UTF8.GetString(Transform(cipher, False))
        Catch ex As FormatException
            Return Nothing
        Catch ex As ComponentModel.Win32Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function ToBlob(data() As Byte) As DATA_BLOB
        Dim blob As New DATA_BLOB()
        blob.cbData = data.Length
        ' At least one byte is allocated so that an empty array still gets a valid pointer, while
        ' cbData stays 0.
        blob.pbData = Marshal.AllocHGlobal(Math.Max(1, data.Length))
        Marshal.Copy(data, 0, blob.pbData, data.Length)
        Return blob
    End Function

    ''' <summary>Ver- (<paramref name="protect"/>) oder entschlüsseln im Maschinenkontext: die App verschlüsselt, der Dienst (LocalSystem) entschlüsselt.</summary>
    Private Shared Function Transform(data() As Byte, protect As Boolean) As Byte()
        Dim input = ToBlob(data)
        Dim entropyBlob = ToBlob(Entropy)
        Dim output As New DATA_BLOB()
        Try
            Dim flags = CRYPTPROTECT_UI_FORBIDDEN Or CRYPTPROTECT_LOCAL_MACHINE
            Dim ok = If(protect,
                CryptProtectData(input, Nothing, entropyBlob, IntPtr.Zero, IntPtr.Zero, flags, output),
                CryptUnprotectData(input, IntPtr.Zero, entropyBlob, IntPtr.Zero, IntPtr.Zero, flags, output))
            ' Protect lets this exception reach its caller, while Unprotect turns it into Nothing.
            If Not ok Then Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
            ' The array is sized from cbData, so a cbData of 0 gives an empty array.
            Dim result(output.cbData - 1) As Byte
            Marshal.Copy(output.pbData, result, 0, output.cbData)
            Return result
        Finally
            ' pbData is set only when the call succeeded, so this check avoids freeing a null
            ' pointer.
            If output.pbData <> IntPtr.Zero Then LocalFree(output.pbData)
            Marshal.FreeHGlobal(input.pbData)
            Marshal.FreeHGlobal(entropyBlob.pbData)
        End Try
    End Function

End Class
