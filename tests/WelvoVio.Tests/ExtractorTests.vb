Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Fonts.Standard14Fonts
Imports UglyToad.PdfPig.Writer
Imports WelvoVio.Indexing
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports P = DocumentFormat.OpenXml.Presentation
Imports D = DocumentFormat.OpenXml.Drawing

''' <summary>Jede Extraktor-Familie auf einer kleinen, hier geschriebenen Datei.</summary>
Public Class ExtractorTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance writes its sample files into its own temporary directory, which Dispose
    ''' removes.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("welvovio-extract-").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>
    ''' The 100000-character limit is far above any sample text here, and the token never cancels.
    ''' </summary>
    Private Shared Function Ctx() As ExtractionContext
        Return New ExtractionContext With {.MaxChars = 100000, .CancellationToken = CancellationToken.None}
    End Function

    ''' <summary>
    ''' Resolves the name inside the test directory and returns only the extracted text.
    ''' </summary>
    Private Async Function ExtractAsync(extractor As ITextExtractor, name As String) As Task(Of String)
        Return (Await extractor.ExtractAsync(Path.Combine(_dir, name), Ctx())).Text
    End Function

    ''' <summary>Bei 65529 Zeichen davor beginnt das "ü" im letzten Byte vor Byte 65532 und endet danach.</summary>
    <Theory>
    <InlineData(65001, 0)>
    <InlineData(1252, 0)>
    <InlineData(65001, 65529)>
    Public Async Function PlainText_DetectsEncoding(codePage As Integer, padding As Integer) As Task
        ' Code page 1252 is available only after registering this provider. UTF-8 works without
        ' it.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        ' The "a" characters are one byte in both encodings, so the padding moves the umlaut to a
        ' chosen byte offset without changing the rest of the text.
        Dim text = New String("a"c, padding) & "Grüße aus Köln"
        File.WriteAllBytes(Path.Combine(_dir, "notiz.txt"), Encoding.GetEncoding(codePage).GetBytes(text))
        ' The extractor is given no encoding, so it must detect UTF-8 or 1252 from the bytes
        ' alone.
        Assert.Equal(text, Await ExtractAsync(New PlainTextExtractor(), "notiz.txt"))
    End Function

    <Fact>
    Public Async Function Html_DropsScriptsAndKeepsText() As Task
        ' The script body must vanish, "&amp;" must be decoded, and the heading and paragraph
        ' become separate lines.
        File.WriteAllText(Path.Combine(_dir, "seite.html"), "<html><script>var geheim=1;</script><body><h1>Titel</h1><p>Absatz &amp; mehr</p></body></html>")
        Assert.Equal("Titel" & vbLf & "Absatz & mehr", Await ExtractAsync(New HtmlExtractor(), "seite.html"))
    End Function

    <Fact>
    Public Async Function Pdf_ReadsTextLayer() As Task
        Dim builder As New PdfDocumentBuilder()
        Dim page = builder.AddPage(PageSize.A4)
        ' A standard Helvetica font gives the page a real text layer, so extraction needs no OCR.
        page.AddText("Rechnung Nummer 4711 vom Januar", 12, New PdfPoint(50, 700), builder.AddStandard14Font(Standard14Font.Helvetica))
        File.WriteAllBytes(Path.Combine(_dir, "rechnung.pdf"), builder.Build())
        Dim result = Await New PdfExtractor().ExtractAsync(Path.Combine(_dir, "rechnung.pdf"), Ctx())
        Assert.Contains("Rechnung Nummer 4711 vom Januar", result.Text)
        Assert.False(result.OcrUsed)
    End Function

    <Theory>
    <InlineData("bericht.docx", "Quartalsbericht" & vbLf & "4711")>
    <InlineData("tabelle.xlsx", "Umsatz" & vbTab & "4711")>
    <InlineData("folien.pptx", "Quartalsbericht")>
    Public Async Function Office_ReadsWordExcelPowerPoint(name As String, expected As String) As Task
        Dim file = Path.Combine(_dir, name)
        ' Each branch writes the smallest package that OfficeExtractor can read.
        Select Case Path.GetExtension(name)
            Case ".docx"
                Using doc = WordprocessingDocument.Create(file, WordprocessingDocumentType.Document)
                    ' The Break between the two runs of text is expected to come out as a line
                    ' feed.
                    doc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text("Quartalsbericht"), New W.Break(), New W.Text("4711")))))
                End Using
            Case ".xlsx"
                Using doc = SpreadsheetDocument.Create(file, SpreadsheetDocumentType.Workbook)
                    Dim wb = doc.AddWorkbookPart()
                    wb.Workbook = New S.Workbook()
                    Dim ws = wb.AddNewPart(Of WorksheetPart)()
                    ' One row with an inline string cell and a numeric cell. The two cells are
                    ' expected to come out tab-separated.
                    ws.Worksheet = New S.Worksheet(New S.SheetData(New S.Row(
                        New S.Cell With {.DataType = S.CellValues.InlineString, .InlineString = New S.InlineString(New S.Text("Umsatz"))},
                        New S.Cell With {.CellValue = New S.CellValue("4711")})))
                    ' The sheet is registered with the relationship id of its worksheet part, so
                    ' the workbook can find the cell data.
                    wb.Workbook.AppendChild(New S.Sheets(New S.Sheet With {.Id = wb.GetIdOfPart(ws), .SheetId = 1UI, .Name = "Tabelle1"}))
                End Using
            Case ".pptx"
                Using doc = PresentationDocument.Create(file, PresentationDocumentType.Presentation)
                    Dim pp = doc.AddPresentationPart()
                    pp.Presentation = New P.Presentation()
                    Dim sp = pp.AddNewPart(Of SlidePart)()
                    sp.Slide = New P.Slide(New P.CommonSlideData(New P.ShapeTree(New P.Shape(
                        New P.TextBody(New D.BodyProperties(), New D.Paragraph(New D.Run(New D.Text("Quartalsbericht"))))))))
                    ' PresentationML slide ids start at 256. The relationship id links the id list
                    ' to the slide part.
                    pp.Presentation.SlideIdList = New P.SlideIdList(New P.SlideId With {.Id = 256UI, .RelationshipId = pp.GetIdOfPart(sp)})
                End Using
        End Select
        ' Contains is used instead of Equal because the extracted text may carry extra separators
        ' around the content.
        Assert.Contains(expected, Await ExtractAsync(New OfficeExtractor(), name))
    End Function

    ''' <summary>
    ''' Every case includes a paragraph in automatic-styles, which must not appear in the output.
    ''' Tracked changes ("Geloescht") are dropped. text:s with c="2" yields two spaces, and a
    ''' tab-stop yields a tab. A footnote keeps its citation "1" inline and adds its body as a
    ''' separate paragraph.
    ''' </summary>
    <Theory>
    <InlineData("brief.odt", "<office:text><text:tracked-changes><text:p>Geloescht</text:p></text:tracked-changes><text:p>Hallo<text:s text:c=""2""/>Welt</text:p></office:text>")>
    <InlineData("tabelle.ods", "<office:spreadsheet><table:table table:name=""T""><table:table-row><table:table-cell><text:p>Hallo  Welt</text:p></table:table-cell></table:table-row></table:table></office:spreadsheet>")>
    <InlineData("folien.odp", "<office:presentation><draw:page><draw:frame><draw:text-box><text:p>Hallo  Welt</text:p></draw:text-box></draw:frame></draw:page></office:presentation>")>
    <InlineData("brief.sxw", "<text:p>Hallo<text:tab-stop/>Welt</text:p>", "Hallo" & vbTab & "Welt" & vbLf)>
    <InlineData("fussnote.odt", "<office:text><text:p>Hallo<text:note><text:note-citation>1</text:note-citation><text:note-body><text:p>Welt</text:p></text:note-body></text:note></text:p></office:text>", "Hallo 1" & vbLf & "Welt" & vbLf & vbLf)>
    Public Async Function OpenDocument_ReadsBodyOnly(name As String, body As String, Optional expected As String = "Hallo  Welt" & vbLf) As Task
        ' Declares the four ODF namespaces that the bodies use, and places the style block before
        ' office:body.
        Dim xml = "<office:document-content xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" " &
                  "xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"" " &
                  "xmlns:draw=""urn:oasis:names:tc:opendocument:xmlns:drawing:1.0"">" &
                  "<office:automatic-styles><text:p>Stil</text:p></office:automatic-styles><office:body>" & body & "</office:body></office:document-content>"
        ' The archive holds only content.xml, so the extractor has nothing else to read the text
        ' from.
        Using zip = ZipFile.Open(Path.Combine(_dir, name), ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("content.xml").Open())
                w.Write(xml)
            End Using
        End Using
        Assert.Equal(expected, Await ExtractAsync(New OpenDocumentExtractor(), name))
    End Function

    <Fact>
    Public Sub TextChunker_SplitsOnWordBoundaries()
        ' Chunks break after a space, keeping that space: "aaa b" would exceed 5 characters. A
        ' word longer than the limit is cut hard at 4 characters. Input made only of whitespace
        ' gives no chunks.
        Assert.Equal({"aaa ", "bbb ", "ccc"}, TextChunker.Split("aaa bbb ccc", 5))
        Assert.Equal({"abcd", "efgh", "ij"}, TextChunker.Split("abcdefghij", 4))
        Assert.Empty(TextChunker.Split("  ", 4))
    End Sub

End Class
