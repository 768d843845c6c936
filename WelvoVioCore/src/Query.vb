Imports System.Text.RegularExpressions

''' <summary>
''' Eine einzelne Such-/Filterangabe.
''' </summary>
Public Class SearchTerm

    Public Property Text As String = ""            ' Begriff wie eingegeben (ohne Anführungszeichen)
    Public Property Tokens As New List(Of String)  ' Wörter in Kleinbuchstaben
    Public Property IsPhrase As Boolean            ' in Anführungszeichen

    ''' <summary>
    ''' tsquery-Text für den Begriff:
    ''' "projekt richtlijn" -> 'projekt' &lt;-&gt; 'richtlijn':*
    ''' Die Wörter als Folge; das letzte Wort als Präfix, außer bei Phrasen.
    ''' Die Tokens bestehen nur aus Buchstaben und Ziffern (TokenRegex).
    ''' </summary>
    Public Function ToTsQueryText() As String
        Dim stuecke As New List(Of String)
        For i = 0 To Tokens.Count - 1
            ' No escaping is needed because tokens contain only letters and digits.
            Dim s = "'" & Tokens(i) & "'"
            ' An unquoted foo-bar gives 'foo' <-> 'bar':*. A phrase gets no prefix marker.
            If i = Tokens.Count - 1 AndAlso Not IsPhrase Then s &= ":*"
            stuecke.Add(s)
        Next
        Return String.Join(" <-> ", stuecke)
    End Function

    ''' <summary>
    ''' tsquery-Text als Wortfolge ohne Präfix auf dem letzten Wort.
    ''' </summary>
    Public Function ToGeoTsQueryText() As String
        Return String.Join(" <-> ", Tokens.Select(Function(t) "'" & t & "'"))
    End Function

End Class

Public NotInheritable Class QueryParser

    ''' <summary>
    ''' An unmatched quote falls to group 2, so "abc keeps the quote in Text and yields the
    ''' token abc.
    ''' </summary>
    Private Shared ReadOnly TermRegex As New Regex("""([^""]+)""|(\S+)", RegexOptions.Compiled)
    Private Shared ReadOnly TokenRegex As New Regex("[\p{L}\p{N}]+", RegexOptions.Compiled)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Zerlegt die Eingabe in Suchbegriffe: Text in Anführungszeichen ist eine
    ''' Phrase, sonst trennt Leerraum. Begriffe ohne Buchstaben oder Ziffern und
    ''' Doppelte (ohne Groß-/Kleinschreibung) entfallen.
    ''' </summary>
    Public Shared Function Parse(input As String) As List(Of SearchTerm)
        Dim l As New List(Of SearchTerm)
        If String.IsNullOrWhiteSpace(input) Then Return l
        For Each m As Match In TermRegex.Matches(input)
            Dim isPhrase = m.Groups(1).Success
            ' Trim turns " abc " inside quotes into abc. Empty quotes do not match group 1;
            ' they match group 2 and then yield no tokens.
            Dim text = (If(isPhrase, m.Groups(1).Value, m.Groups(2).Value)).Trim()
            If text.Length = 0 Then Continue For
            Dim toks = TokenRegex.Matches(text).
                Select(Function(t) t.Value.ToLowerInvariant()).
                ToList()
            If toks.Count = 0 Then Continue For
            ' Duplicates are compared by Text, not by tokens, so "Foo" and "foo!" are both
            ' kept.
            If l.Any(Function(x) String.Equals(x.Text, text, StringComparison.OrdinalIgnoreCase)) Then Continue For
            l.Add(New SearchTerm With {.Text = text, .Tokens = toks, .IsPhrase = isPhrase})
        Next
        Return l
    End Function

    ''' <summary>Wort als tsquery-Lexem in Anführungszeichen setzen.</summary>
    Public Shared Function QuoteLexeme(word As String) As String
        ' Backslashes are doubled before quotes, so the added quote escapes are not changed
        ' afterwards.
        Return "'" & word.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    Public Shared Function EscapeLike(s As String) As String
        ' "\" must be replaced first, or the escapes added for % and _ would be doubled. This
        ' assumes backslash is the LIKE escape character.
        Return s.Replace("\", "\\").Replace("%", "\%").Replace("_", "\_")
    End Function

End Class
