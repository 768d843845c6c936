''' <summary>
'''   Base64URL (RFC 4648 §5) for keys and tokens: URL- and clipboard-safe, no padding,
'''   alphabet "A-Z a-z 0-9 - _".
''' </summary>
Public NotInheritable Class B64
    Private Sub New()
    End Sub

    Public Shared Function Enc(data As Byte()) As String
        Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    Public Shared Function Dec(text As String) As Byte()
        Dim s = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' Restores the stripped padding to a multiple of four: length 6 gets (4 - 2) Mod 4 = 2
        ' "=", length 8 gets none.
        s = s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c)
        Return Convert.FromBase64String(s)
    End Function
End Class
