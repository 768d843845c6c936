Imports System.IO
Imports System.IO.Compression
Imports System.Xml

''' <summary>
''' Liest den Inhalt (content.xml) einer OpenDocument-Datei ohne Windows-Filter: aus dem
''' ZIP-Paket oder, bei den flachen Formaten (.fodt, .fods, .fodp, .fodg), aus der XML-Datei
''' selbst. Eine Datei, die nur die Endung traegt und kein Paket ist, hat keinen Inhalt.
''' </summary>
Public Class OpenDocumentPackage
    Implements IDisposable

    Private Shared ReadOnly TextExts As New HashSet(Of String)({".odt", ".ott", ".odm", ".sxw", ".stw", ".fodt"}, StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly SheetExts As New HashSet(Of String)({".ods", ".ots", ".sxc", ".stc", ".fods"}, StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly SlideExts As New HashSet(Of String)({".odp", ".otp", ".sxi", ".sti", ".fodp"}, StringComparer.OrdinalIgnoreCase)
    Public Shared ReadOnly DrawExts As New HashSet(Of String)({".odg", ".otg", ".sxd", ".std", ".fodg"}, StringComparer.OrdinalIgnoreCase)

    ''' <summary>Elemente ohne lesbaren Dokumenttext (Deklarationen, Formulare, Aenderungsverfolgung, Bilddaten).</summary>
    Private Shared ReadOnly Skipped As New HashSet(Of String)(StringComparer.Ordinal) From {
        "tracked-changes", "sequence-decls", "variable-decls", "user-field-decls", "dde-connection-decls",
        "forms", "scripts", "font-face-decls", "automatic-styles", "named-expressions", "database-ranges",
        "content-validations", "calculation-settings", "label-ranges", "binary-data"}

    Private ReadOnly _path As String
    Private ReadOnly _flat As Boolean
    Private ReadOnly _zip As ZipArchive

    Public Sub New(path As String)
        _path = path
        _flat = System.IO.Path.GetExtension(path).StartsWith(".fod", StringComparison.OrdinalIgnoreCase)
        If _flat Then Return
        Try
            _zip = ZipFile.OpenRead(path)
        Catch ex As InvalidDataException
            ' Kein ZIP-Paket: die Datei traegt nur die Endung (ERR-0036)
            _zip = Nothing
        End Try
    End Sub

    Public Shared Function AllExtensions() As String()
        Return TextExts.Concat(SheetExts).Concat(SlideExts).Concat(DrawExts).ToArray()
    End Function

    ''' <summary>XmlReader ueber content.xml; Nothing, wenn die Datei keinen Inhalt hat.</summary>
    Public Function OpenContent() As XmlReader
        ' Whitespace is kept: a blank between two spans is text.
        Dim settings As New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Ignore, .XmlResolver = Nothing, .CloseInput = True}
        If _flat Then Return XmlReader.Create(File.OpenRead(_path), settings)
        If _zip Is Nothing Then Return Nothing
        Dim entry = _zip.GetEntry("content.xml")
        If entry Is Nothing Then Return Nothing
        Return XmlReader.Create(entry.Open(), settings)
    End Function

    Public Shared Function IsSkipped(localName As String) As Boolean
        Return Skipped.Contains(localName)
    End Function

    ''' <summary>Ganzzahliges Attribut (nach lokalem Namen), begrenzt auf 1 bis max; 1, wenn es fehlt.</summary>
    Public Shared Function Number(reader As XmlReader, attrName As String, max As Integer) As Integer
        Dim n As Integer
        If Not Integer.TryParse(Attribute(reader, attrName), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then Return 1
        Return Math.Max(1, Math.Min(n, max))
    End Function

    ''' <summary>Wert des Attributs mit diesem lokalen Namen, gleich in welchem Namensraum; Nothing, wenn es fehlt.</summary>
    Public Shared Function Attribute(reader As XmlReader, name As String) As String
        If reader.MoveToFirstAttribute() Then
            Do
                If reader.LocalName = name Then
                    Dim value = reader.Value
                    reader.MoveToElement()
                    Return value
                End If
            Loop While reader.MoveToNextAttribute()
            reader.MoveToElement()
        End If
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _zip?.Dispose()
    End Sub

End Class
