' Turns plain text, Word, Excel and PowerPoint files into one HTML string each. Each From* entry
' point opens its file read-only, walks the content into a StringBuilder, and passes the finished
' body to Page, which adds the shared stylesheet and an optional banner. Size is capped per
' format: text by character count, Word by builder length checked between top-level blocks, and
' sheets by row and column limits. When a cap is hit, the page is shortened and carries a German
' note. Excel rows are streamed with OpenXmlReader rather than loaded as a whole sheet, and no
' state is kept between calls.
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Presentation
Imports DocumentFormat.OpenXml
Imports D = DocumentFormat.OpenXml.Drawing
Imports WelvoVio.Indexing

''' <summary> Builds self-contained HTML pages for the WebView-based rich preview
''' (text, Word, Excel, PowerPoint). Pure functions of the file - no WPF / no
''' WebView2 dependency - so it is also unit-testable. All dynamic content is
''' HTML-encoded. </summary>
Public NotInheritable Class PreviewHtml

    ''' <summary>
    ''' Serves as a character limit for text previews and as a StringBuilder length threshold for
    ''' Word previews, where the generated markup counts toward the limit as well.
    ''' </summary>
    Public Const MaxPreviewChars As Integer = 2_000_000
    ''' <summary>
    ''' Counted per sheet over every row element, including rows that produce no output.
    ''' </summary>
    Public Const MaxSheetRows As Integer = 2000
    ''' <summary>
    ''' Cells whose 0-based column index is 60 or higher, that is beyond column BH, are dropped.
    ''' </summary>
    Public Const MaxSheetCols As Integer = 60

    ''' <summary>
    ''' Inlined into every page so the HTML needs no external files; the slide, note and info
    ''' classes are used by the generators below.
    ''' </summary>
    Private Const Css As String =
        "body{font-family:'Segoe UI',sans-serif;font-size:14px;line-height:1.5;margin:16px 22px;" &
        "color:#1b1b1b;background:#fff}" &
        "pre{font-family:Consolas,monospace;font-size:13px;white-space:pre-wrap;word-wrap:break-word}" &
        "h1{font-size:22px}h2{font-size:18px;margin-top:22px;border-bottom:1px solid #ddd}h3{font-size:16px}" &
        "table{border-collapse:collapse;font-size:13px;margin:6px 0 18px}" &
        "td,th{border:1px solid #d0d0d0;padding:2px 6px;vertical-align:top}" &
        "th{background:#f0f3f8;font-weight:600;color:#555}" &
        ".slide{border:1px solid #ddd;border-radius:6px;padding:8px 14px;margin:0 0 14px}" &
        ".note{color:#777;font-style:italic}.info{color:#777;font-size:12px;border-bottom:1px solid #eee;" &
        "padding-bottom:6px;margin-bottom:10px}"

    ''' <summary>
    ''' Only shared members exist, so instances are blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The body is inserted verbatim, so callers must encode their own content; only info is
    ''' encoded here, and Nothing or an empty string produces no banner div.
    ''' </summary>
    Public Shared Function Page(body As String, Optional info As String = Nothing) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append("<!doctype html><html lang=""de""><head><meta charset=""utf-8""><style>")
        sb.Append(Css).Append("</style></head><body>")
        If Not String.IsNullOrEmpty(info) Then sb.Append("<div class=""info"">").Append(Enc(info)).Append("</div>")
        sb.Append(body).Append("</body></html>")
        Return sb.ToString()
    End Function

    Private Shared Function Enc(s As String) As String
        Return System.Net.WebUtility.HtmlEncode(s)
    End Function

    ''' <summary>
    ''' The text must not be Nothing, because Length is read directly. When the text is cut, the
    ''' suffix is appended to any existing info, so with no info the banner text starts with a
    ''' space.
    ''' </summary>
    Public Shared Function FromText(text As String, Optional info As String = Nothing) As String
        If text.Length > MaxPreviewChars Then
            text = text.Substring(0, MaxPreviewChars)
            info = If(info, "") & " (Vorschau gekürzt)"
        End If
        Return Page("<pre>" & Enc(text) & "</pre>", info)
    End Function

    Public Shared Function FromTextFile(path As String) As String
        ' The BOM flag lets a byte order mark in the file override the detected encoding.
        Dim fileEncoding As System.Text.Encoding = PlainTextExtractor.DetectEncoding(path)
        Using reader As New StreamReader(path, fileEncoding, True)
            ' The buffer is exactly MaxPreviewChars long, so ReadBlock never returns more than
            ' FromText allows and FromText will not cut the text a second time.
            Dim buffer(MaxPreviewChars - 1) As Char
            Dim count As Integer = reader.ReadBlock(buffer, 0, buffer.Length)
            ' Truncation is inferred from unread data left in the stream, so a file of exactly
            ' MaxPreviewChars characters is not flagged.
            Dim truncated As Boolean = Not reader.EndOfStream
            Return FromText(New String(buffer, 0, count), If(truncated, "Vorschau gekürzt", Nothing))
        End Using
    End Function

    Public Shared Function FromDocx(path As String) As String
        Dim sb As New System.Text.StringBuilder()
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(path, False)
            Dim docBody As DocumentFormat.OpenXml.Wordprocessing.Body = doc.MainDocumentPart?.Document?.Body
            ' A package without a main document or body yields an empty page instead of an error.
            If docBody Is Nothing Then Return Page("")
            ' Only top-level paragraphs and tables are rendered; any other child element is
            ' skipped.
            For Each child As OpenXmlElement In docBody.ChildElements
                ' The check runs before each block, so the output can exceed the limit by the size
                ' of one paragraph or table.
                If sb.Length > MaxPreviewChars Then
                    sb.Append("<p class=""note"">… Vorschau gekürzt</p>") : Exit For
                End If
                If TypeOf child Is DocumentFormat.OpenXml.Wordprocessing.Paragraph Then
                    AppendParagraph(sb, DirectCast(child, DocumentFormat.OpenXml.Wordprocessing.Paragraph))
                ElseIf TypeOf child Is DocumentFormat.OpenXml.Wordprocessing.Table Then
                    AppendTable(sb, DirectCast(child, DocumentFormat.OpenXml.Wordprocessing.Table))
                End If
            Next
        End Using
        Return Page(sb.ToString())
    End Function

    Private Shared Sub AppendParagraph(sb As System.Text.StringBuilder, p As DocumentFormat.OpenXml.Wordprocessing.Paragraph)
        Dim style As String = p.ParagraphProperties?.ParagraphStyleId?.Val?.Value
        Dim tag As String = "p"
        If style IsNot Nothing Then
            ' Matching is case-insensitive and order matters. "Heading1" and "Title" map to h1 and
            ' "Heading2" maps to h2, because those checks come first. "Heading3" or any other id
            ' starting with "heading" then falls through to h3.
            Dim s As String = style.ToLowerInvariant()
            If s.StartsWith("heading1") OrElse s.StartsWith("berschrift1") OrElse s = "title" OrElse s = "titel" Then
                tag = "h1"
            ElseIf s.StartsWith("heading2") OrElse s.StartsWith("berschrift2") Then
                tag = "h2"
            ElseIf s.StartsWith("heading") OrElse s.StartsWith("berschrift") Then
                tag = "h3"
            End If
        End If
        sb.Append("<").Append(tag).Append(">")
        ' Descendants also reaches runs nested inside hyperlinks and similar wrappers. Formatting
        ' tags are opened and closed around each run separately, so the tags always nest
        ' correctly.
        For Each textRun As DocumentFormat.OpenXml.Wordprocessing.Run In p.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Run)()
            Dim rp As DocumentFormat.OpenXml.Wordprocessing.RunProperties = textRun.RunProperties
            ' A Bold or Italic element without a Val means on, while an explicit false Val means
            ' off. Any Underline element turns on underlining regardless of its value.
            Dim bold As Boolean = rp?.Bold IsNot Nothing AndAlso
                                  (rp.Bold.Val Is Nothing OrElse rp.Bold.Val.Value)
            Dim italic As Boolean = rp?.Italic IsNot Nothing AndAlso
                                    (rp.Italic.Val Is Nothing OrElse rp.Italic.Val.Value)
            Dim under As Boolean = rp?.Underline IsNot Nothing
            If bold Then sb.Append("<b>")
            If italic Then sb.Append("<i>")
            If under Then sb.Append("<u>")
            ' Only text, tabs and breaks are rendered; other run children such as drawings produce
            ' nothing.
            For Each child As OpenXmlElement In textRun.ChildElements
                If TypeOf child Is DocumentFormat.OpenXml.Wordprocessing.Text Then
                    sb.Append(Enc(child.InnerText))
                ElseIf TypeOf child Is TabChar Then
                    sb.Append("&emsp;")
                ElseIf TypeOf child Is DocumentFormat.OpenXml.Wordprocessing.Break OrElse TypeOf child Is CarriageReturn Then
                    sb.Append("<br>")
                End If
            Next
            ' Tags close in reverse order of opening to keep the HTML well nested.
            If under Then sb.Append("</u>")
            If italic Then sb.Append("</i>")
            If bold Then sb.Append("</b>")
        Next
        sb.Append("</").Append(tag).Append(">")
    End Sub

    ''' <summary>
    ''' Cells are rendered as plain text with one line per direct paragraph, so run formatting and
    ''' nested tables inside cells are not shown.
    ''' </summary>
    Private Shared Sub AppendTable(sb As System.Text.StringBuilder, t As DocumentFormat.OpenXml.Wordprocessing.Table)
        sb.Append("<table>")
        For Each row As TableRow In t.Elements(Of TableRow)()
            sb.Append("<tr>")
            For Each cell As TableCell In row.Elements(Of TableCell)()
                sb.Append("<td>")
                For Each p As DocumentFormat.OpenXml.Wordprocessing.Paragraph In cell.Elements(Of DocumentFormat.OpenXml.Wordprocessing.Paragraph)()
                    sb.Append(Enc(p.InnerText)).Append("<br>")
                Next
                sb.Append("</td>")
            Next
            sb.Append("</tr>")
        Next
        sb.Append("</table>")
    End Sub

    Public Shared Function FromXlsx(path As String) As String
        Dim sb As New System.Text.StringBuilder()
        Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(path, False)
            Dim wbPart As WorkbookPart = doc.WorkbookPart
            If wbPart Is Nothing Then Return Page("")
            ' Shared strings are indexed by position, which is what SharedString cell values refer
            ' to; a workbook without that part gets an empty list.
            Dim sharedStrings As List(Of String) = If(wbPart.SharedStringTablePart?.SharedStringTable?.Elements(Of SharedStringItem)().Select(Function(i) i.InnerText).ToList(),
                New List(Of String)())
            For Each sheetEntry As Sheet In wbPart.Workbook.Sheets.Elements(Of Sheet)()
                ' The heading and the opening table tag are written even when the sheet part
                ' cannot be resolved, so such a sheet shows as an empty table.
                sb.Append("<h2>").Append(Enc(sheetEntry.Name?.Value)).Append("</h2><table>")
                ' Parts that are not worksheets, for example chart sheets, fail the cast and are
                ' skipped.
                Dim part = TryCast(wbPart.GetPartById(sheetEntry.Id.Value), WorksheetPart)
                Dim rowCount As Integer = 0
                If part IsNot Nothing Then
                    Using r = OpenXmlReader.Create(part)
                        ' Sorted by 0-based column so cells can be emitted left to right, whatever
                        ' order they appear in.
                        Dim cells As New SortedDictionary(Of Integer, String)()
                        ' Counts row elements as they occur rather than reading the row's own
                        ' number. In a sparse sheet with rows 1 and 5, the rows are therefore
                        ' labelled 1 and 2.
                        Dim rowIndex As Integer = 0
                        While r.Read()
                            If r.ElementType Is GetType(Row) AndAlso r.IsStartElement Then
                                cells.Clear() : rowIndex += 1
                            ElseIf r.ElementType Is GetType(Cell) AndAlso r.IsStartElement Then
                                Dim currentCell = DirectCast(r.LoadCurrentElement(), Cell)
                                Dim col As Integer = ColumnIndex(currentCell.CellReference?.Value)
                                ' A cell without a usable reference is placed after the cells
                                ' collected so far; for example, with two cells stored, it gets
                                ' column 2.
                                If col < 0 Then col = cells.Count
                                If col < MaxSheetCols Then cells(col) = CellText(currentCell, sharedStrings)
                            ElseIf r.ElementType Is GetType(Row) AndAlso r.IsEndElement Then
                                If cells.Count > 0 Then
                                    sb.Append("<tr><th>").Append(rowIndex).Append("</th>")
                                    ' Gaps are filled with empty cells up to the highest column.
                                    ' For example, cells in A and C give keys 0 and 2, producing
                                    ' three td elements with an empty middle one.
                                    For c As Integer = 0 To cells.Keys.Max()
                                        Dim v As String = Nothing
                                        cells.TryGetValue(c, v)
                                        sb.Append("<td>").Append(Enc(If(v, ""))).Append("</td>")
                                    Next
                                    sb.Append("</tr>")
                                End If
                                rowCount += 1
                                If rowCount >= MaxSheetRows Then
                                    ' The note always spans five columns, whatever the width of
                                    ' the sheet.
                                    sb.Append("<tr><td colspan=""5"" class=""note"">… weitere Zeilen nicht angezeigt</td></tr>")
                                    ' Leaving the loop ends the reader's Using block, and the
                                    ' table is still closed after it.
                                    Exit While
                                End If
                            End If
                        End While
                    End Using
                End If
                sb.Append("</table>")
            Next
        End Using
        Return Page(sb.ToString())
    End Function

    'Column letters to 0-based index ("AB3" => 27).
    Private Shared Function ColumnIndex(reference As String) As Integer
        ' For example, "AB3": A gives 1, then B gives 1*26+2 = 28, and the result is 28-1 = 27.
        ' Reading stops at the first non-letter, so a reference that starts with a digit returns
        ' -1.
        If String.IsNullOrEmpty(reference) Then Return -1
        Dim n As Integer = 0
        For Each ch As Char In reference
            If Not Char.IsLetter(ch) Then Exit For
            n = n * 26 + (AscW(Char.ToUpperInvariant(ch)) - AscW("A"c) + 1)
        Next
        Return n - 1
    End Function

    ''' <summary>
    ''' Shared-string indexes that fail to parse or are out of range give an empty string. Other
    ''' cells return their raw stored value, so numbers and dates appear unformatted and formulas
    ''' show their cached result.
    ''' </summary>
    Private Shared Function CellText(c As Cell, sharedStrings As List(Of String)) As String
        If c.DataType IsNot Nothing Then
            If c.DataType.Value = CellValues.SharedString Then
                Dim idx As Integer
                If Integer.TryParse(c.CellValue?.Text, idx) AndAlso idx >= 0 AndAlso idx < sharedStrings.Count Then
                    Return sharedStrings(idx)
                End If
                Return ""
            ElseIf c.DataType.Value = CellValues.InlineString Then
                Return c.InlineString?.InnerText
            End If
        End If
        Return c.CellValue?.Text
    End Function

    Public Shared Function FromPptx(path As String) As String
        Dim sb As New System.Text.StringBuilder()
        Using doc As PresentationDocument = PresentationDocument.Open(path, False)
            Dim pp As PresentationPart = doc.PresentationPart
            ' A presentation without a slide list yields an empty page.
            If pp?.Presentation?.SlideIdList Is Nothing Then Return Page("")
            Dim n As Integer = 0
            For Each sid As SlideId In pp.Presentation.SlideIdList.Elements(Of SlideId)()
                Dim currentSlide = TryCast(pp.GetPartById(sid.RelationshipId.Value), SlidePart)
                ' The counter is incremented only for slides that resolve, so the labels stay
                ' consecutive even when a slide is skipped.
                If currentSlide Is Nothing Then Continue For
                n += 1
                sb.Append("<div class=""slide""><h3>Folie ").Append(n).Append("</h3>")
                ' This covers paragraphs in every shape, table and group on the slide, in document
                ' order; empty paragraphs are not output.
                For Each t As D.Paragraph In currentSlide.Slide.Descendants(Of D.Paragraph)()
                    Dim txt As String = t.InnerText
                    If txt.Length > 0 Then sb.Append("<p>").Append(Enc(txt)).Append("</p>")
                Next
                If currentSlide.NotesSlidePart IsNot Nothing Then
                    For Each t As D.Paragraph In currentSlide.NotesSlidePart.NotesSlide.Descendants(Of D.Paragraph)()
                        ' The numeric filter also removes real note lines that consist only of a
                        ' number, such as "42".
                        Dim txt As String = t.InnerText
                        'Slide-number placeholders in the notes store a bare page number.
                        If txt.Length > 0 AndAlso Not IsNumeric(txt) Then
                            sb.Append("<p class=""note"">").Append(Enc(txt)).Append("</p>")
                        End If
                    Next
                End If
                sb.Append("</div>")
            Next
        End Using
        Return Page(sb.ToString())
    End Function

End Class
