Imports System.IO
Imports System.IO.Compression
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports S = DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Die HTML-Vorschau der App (PreviewHtml, OpenDocumentHtml) auf hier geschriebenen Dateien. Die
''' beiden Quelldateien der App sind in dieses Projekt eingebunden, weil die WPF-App selbst unter
''' Linux nicht geladen werden kann.
''' </summary>
Public Class PreviewTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new class instance for each test case, so every test gets its own empty temp
    ''' directory and the tests cannot see each other's files.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("welvovio-preview-").FullName

    ''' <summary>
    ''' xUnit calls this after each test; the recursive delete removes the directory together with
    ''' every document the test wrote into it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    <Fact>
    Public Sub PreviewHtml_WordAndExcel_ShowTextAndEncodedCells()
        Dim docx = Path.Combine(_dir, "bericht.docx")
        ' The Using block disposes the package, which writes it to disk before FromDocx opens the
        ' same path.
        Using doc = WordprocessingDocument.Create(docx, WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(
                New W.Paragraph(New W.Run(New W.Text("Quartalsbericht"))),
                New W.Table(New W.TableRow(New W.TableCell(New W.Paragraph(New W.Run(New W.Text("Kosten & Nutzen"))))))))
        End Using
        ' Contains passes only if the exact run of tags appears: the ampersand in the cell is
        ' escaped as &amp;, and the paragraph inside the cell ends with a br.
        Assert.Contains("<p>Quartalsbericht</p><table><tr><td>Kosten &amp; Nutzen<br></td></tr></table>", PreviewHtml.FromDocx(docx))

        Dim xlsx = Path.Combine(_dir, "tabelle.xlsx")
        Using doc = SpreadsheetDocument.Create(xlsx, SpreadsheetDocumentType.Workbook)
            Dim wb = doc.AddWorkbookPart()
            wb.Workbook = New S.Workbook()
            Dim ws = wb.AddNewPart(Of WorksheetPart)()
            ' The row holds only A1 and C1; B1 is absent. A1 is an inline string, and C1 is a
            ' plain cell value with no DataType.
            ws.Worksheet = New S.Worksheet(New S.SheetData(New S.Row(
                New S.Cell With {.CellReference = "A1", .DataType = S.CellValues.InlineString, .InlineString = New S.InlineString(New S.Text("Umsatz"))},
                New S.Cell With {.CellReference = "C1", .CellValue = New S.CellValue("4711")})))
            ' The Sheet entry links the workbook to the worksheet part through its relationship
            ' id, and its Name is the text expected inside the h2.
            wb.Workbook.AppendChild(New S.Sheets(New S.Sheet With {.Id = wb.GetIdOfPart(ws), .SheetId = 1UI, .Name = "Tabelle1"}))
        End Using
        ' Die leere Spalte B wird aufgefüllt, damit 4711 unter C steht.
        Assert.Contains("<h2>Tabelle1</h2><table><tr><th>1</th><td>Umsatz</td><td></td><td>4711</td></tr></table>", PreviewHtml.FromXlsx(xlsx))
    End Sub

    ''' <summary>
    ''' Each row gives a file name, the content of office:body and an HTML fragment that must
    ''' appear. In the ods row, number-columns-repeated 2 becomes two empty td, while the trailing
    ''' 1000 repeated empty cells add no td after 4711.
    ''' </summary>
    <Theory>
    <InlineData("brief.odt",
                "<office:text><text:h text:outline-level=""1"">Bericht</text:h><text:p>Hallo Welt</text:p>" &
                "<table:table><table:table-row><table:table-cell><text:p>Zelle</text:p></table:table-cell></table:table-row></table:table></office:text>",
                "<h1>Bericht</h1><p>Hallo Welt</p><table><tr><td><div>Zelle</div></td></tr></table>")>
    <InlineData("tabelle.ods",
                "<office:spreadsheet><table:table table:name=""Umsatz""><table:table-row>" &
                "<table:table-cell><text:p>Q1</text:p></table:table-cell><table:table-cell table:number-columns-repeated=""2""/>" &
                "<table:table-cell><text:p>4711</text:p></table:table-cell><table:table-cell table:number-columns-repeated=""1000""/>" &
                "</table:table-row></table:table></office:spreadsheet>",
                "<h2>Umsatz</h2><table><tr><th>1</th><td><div>Q1</div></td><td></td><td></td><td><div>4711</div></td></tr></table>")>
    Public Sub OpenDocumentHtml_ShowsTextAndTableCells(name As String, body As String, expected As String)
        Dim file = Path.Combine(_dir, name)
        ' The archive holds only content.xml, and that alone is enough for FromFile to produce the
        ' expected fragment.
        Using zip = ZipFile.Open(file, ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("content.xml").Open())
                ' The office, text and table prefixes used in body resolve only because the root
                ' element declares their OpenDocument namespaces.
                w.Write("<office:document-content xmlns:office=""urn:oasis:names:tc:opendocument:xmlns:office:1.0"" " &
                        "xmlns:text=""urn:oasis:names:tc:opendocument:xmlns:text:1.0"" xmlns:table=""urn:oasis:names:tc:opendocument:xmlns:table:1.0"">" &
                        "<office:body>" & body & "</office:body></office:document-content>")
            End Using
        End Using
        ' Contains checks only the fragment, so whatever FromFile writes around it does not affect
        ' the test.
        Assert.Contains(expected, OpenDocumentHtml.FromFile(file))
    End Sub

End Class
