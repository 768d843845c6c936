' Converts an OpenDocument content stream into a simplified HTML body and wraps it as a preview
' page. FromFile picks a text, sheet or drawing mode from the lowercased extension, then ReadBody
' walks the XML once, forward only, and hands each element start and end to OpenElement and
' CloseElement. Output goes into one shared StringBuilder. A stack of TableState objects gives
' each nested table its own row and cell bookkeeping. Table rows and cells are written first and
' cut back out by resetting the builder length when they turn out empty.
Imports System.Net

Imports WelvoVio.Indexing

''' <summary>
''' Streams the content of an OpenDocument package (text, spreadsheet, presentation or drawing) into
''' a simplified HTML preview without images and layout. Spreadsheet tables get row numbers; empty
''' rows and trailing empty cells are dropped, repeated cells are written out up to 60 columns, and
''' each table stops after 2000 written rows.
''' </summary>
Public NotInheritable Class OpenDocumentHtml

    ''' <summary>
    ''' Tracks one open table. The Start fields are builder offsets that CloseElement truncates back
    ''' to. RowNumber counts source rows including repeats, while RowsWritten counts only rows that
    ''' reached the output.
    ''' </summary>
    Private Class TableState
        Public RowNumber As Integer
        Public RowsWritten As Integer
        Public RowStart As Integer
        Public RowHasCell As Boolean
        Public RowRepeat As Integer
        Public PendingEmpty As Integer
        Public Column As Integer
        Public CellRepeat As Integer
        Public CellStart As Integer
        Public CellContentStart As Integer
        Public CellOpen As Boolean
    End Class

    ''' <summary>
    ''' The single output buffer. Its Length is both read and reset to roll back rows and cells.
    ''' </summary>
    Private ReadOnly _sb As New Text.StringBuilder
    Private ReadOnly _tables As New Stack(Of TableState)
    Private ReadOnly _isSheet As Boolean
    Private ReadOnly _isDrawing As Boolean
    ''' <summary>
    ''' Kept from the heading's opening tag so the closing tag uses the same level.
    ''' </summary>
    Private _headingLevel As Integer = 1

    Private Sub New(ext As String)
        _isSheet = OpenDocumentPackage.SheetExts.Contains(ext)
        _isDrawing = OpenDocumentPackage.SlideExts.Contains(ext) OrElse OpenDocumentPackage.DrawExts.Contains(ext)
    End Sub

    Public Shared Function FromFile(path As String) As String
        Dim converter As New OpenDocumentHtml(IO.Path.GetExtension(path).ToLowerInvariant())
        Using package As New OpenDocumentPackage(path)
            Using reader = package.OpenContent()
                ' If OpenContent returns Nothing, the page is built with an empty body.
                If reader IsNot Nothing Then converter.ReadBody(reader)
            End Using
        End Using
        Return PreviewHtml.Page(converter._sb.ToString(), "Vereinfachte Darstellung ohne Bilder und Layout")
    End Function

    ''' <summary>
    ''' inParagraph is a nesting depth rather than a flag, so text is kept only while at least one p
    ''' or h is open. Text outside paragraphs is dropped.
    ''' </summary>
    Private Sub ReadBody(reader As Xml.XmlReader)
        Dim inBody As Boolean
        Dim inParagraph As Integer
        Dim go As Boolean = reader.Read()
        While go
            ' Checked once per node, so the buffer can exceed MaxPreviewChars by whatever the last
            ' node appended.
            If _sb.Length > PreviewHtml.MaxPreviewChars Then
                _sb.Append("<p class=""note"">… Vorschau gekürzt</p>")
                Return
            End If
            Select Case reader.NodeType
                Case Xml.XmlNodeType.Element
                    ' Once the innermost table has written MaxSheetRows rows, further rows are
                    ' skipped without being parsed.
                    Dim capped As Boolean = (reader.LocalName = "table-row") AndAlso _tables.Count > 0 AndAlso _tables.Peek().RowsWritten >= PreviewHtml.MaxSheetRows
                    ' Only the body child of the root is processed. Skip already moves past the
                    ' whole subtree, so the loop continues without calling Read again.
                    If OpenDocumentPackage.IsSkipped(reader.LocalName) OrElse capped OrElse (reader.Depth = 1 AndAlso reader.LocalName <> "body") Then
                        reader.Skip()
                        go = Not reader.EOF
                        Continue While
                    End If
                    If reader.Depth = 1 Then inBody = True
                    If inBody AndAlso reader.Depth > 1 Then
                        Dim name As String = reader.LocalName
                        Dim empty As Boolean = reader.IsEmptyElement
                        Dim paragraph As Boolean = (name = "p") OrElse (name = "h")
                        If paragraph Then inParagraph += 1
                        OpenElement(reader, name, inParagraph)
                        ' A self-closing element produces no EndElement node, so its close is
                        ' handled here to keep the tag pairs and inParagraph balanced.
                        If empty Then
                            CloseElement(name)
                            If paragraph Then inParagraph -= 1
                        End If
                    End If
                Case Xml.XmlNodeType.EndElement
                    If inBody AndAlso reader.Depth > 1 Then
                        CloseElement(reader.LocalName)
                        If reader.LocalName = "p" OrElse reader.LocalName = "h" Then inParagraph -= 1
                    End If
                Case Xml.XmlNodeType.Text, Xml.XmlNodeType.CDATA, Xml.XmlNodeType.Whitespace, Xml.XmlNodeType.SignificantWhitespace
                    If inParagraph > 0 Then _sb.Append(WebUtility.HtmlEncode(reader.Value))
            End Select
            go = reader.Read()
        End While
    End Sub

    Private Sub OpenElement(reader As Xml.XmlReader, name As String, inParagraph As Integer)
        Select Case name
            Case "h"
                _headingLevel = OpenDocumentPackage.Number(reader, If(OpenDocumentPackage.Attribute(reader, "outline-level") Is Nothing, "level", "outline-level"), 6)
                _sb.Append("<h").Append(_headingLevel).Append(">"c)
            Case "p"
                ' The same table-count test chooses the closing tag in CloseElement. This pairs
                ' correctly because a table opened inside a paragraph is popped before that
                ' paragraph ends.
                _sb.Append(If(_tables.Count > 0, "<div>", "<p>"))
            Case "s"
                ' Each space in the element's c count becomes a non-breaking space, so runs of
                ' spaces survive HTML whitespace collapsing.
                Dim spaces As Integer = OpenDocumentPackage.Number(reader, "c", 100)
                For i As Integer = 1 To spaces
                    _sb.Append("&nbsp;")
                Next
            Case "tab", "tab-stop"
                _sb.Append("&emsp;")
            Case "line-break"
                _sb.Append("<br>")
            Case "annotation", "note", "footnote", "endnote"
                If inParagraph > 0 Then _sb.Append(" ")
            Case "list", "unordered-list", "ordered-list"
                _sb.Append("<ul>")
            Case "list-item", "list-header"
                _sb.Append("<li>")
            Case "page"
                If _isDrawing Then _sb.Append("<div class=""slide"">")
            Case "table"
                ' Only the outermost spreadsheet table gets its name as a heading. Nested tables
                ' and tables in other document types do not.
                If _isSheet AndAlso _tables.Count = 0 Then _sb.Append("<h2>").Append(WebUtility.HtmlEncode(OpenDocumentPackage.Attribute(reader, "name"))).Append("</h2>")
                _sb.Append("<table>")
                _tables.Push(New TableState())
            Case "sub-table"
                _sb.Append("<table>")
                _tables.Push(New TableState())
            Case "table-row"
                If _tables.Count = 0 Then Return
                Dim row As TableState = _tables.Peek()
                row.RowStart = _sb.Length
                row.RowHasCell = False
                ' RowRepeat is stored and added to RowNumber when the row closes, so a run of
                ' repeated rows advances numbering but is written at most once.
                row.RowRepeat = OpenDocumentPackage.Number(reader, "number-rows-repeated", 2000000)
                row.PendingEmpty = 0
                row.Column = 0
                _sb.Append("<tr>")
                ' The row label is RowNumber + 1, giving 1-based labels. For example, a row
                ' repeated 3 times at RowNumber 4 shows 5, and the next row shows 8.
                If _isSheet AndAlso _tables.Count = 1 Then _sb.Append("<th>").Append(row.RowNumber + 1).Append("</th>")
            Case "table-cell", "covered-table-cell"
                If _tables.Count = 0 Then Return
                Dim cell As TableState = _tables.Peek()
                cell.CellRepeat = OpenDocumentPackage.Number(reader, "number-columns-repeated", 61)
                ' CellStart is taken before the pending empty cells are written, so rolling back
                ' an empty cell also removes those placeholders.
                cell.CellStart = _sb.Length
                cell.CellOpen = True
                ' Empty cells seen earlier are written only here, ahead of a cell with content, to
                ' keep column positions. Trailing empty cells are never written.
                For i As Integer = 1 To cell.PendingEmpty
                    _sb.Append("<td></td>")
                Next
                Dim columnSpan As Integer = OpenDocumentPackage.Number(reader, "number-columns-spanned", PreviewHtml.MaxSheetCols)
                ' Column spans become colspan only outside spreadsheets.
                _sb.Append("<td").Append(If(columnSpan > 1 AndAlso Not _isSheet, $" colspan=""{columnSpan}""", "")).Append(">"c)
                cell.CellContentStart = _sb.Length
        End Select
    End Sub

    Private Sub CloseElement(name As String)
        Select Case name
            Case "h"
                _sb.Append("</h").Append(_headingLevel).Append(">"c)
            Case "p"
                _sb.Append(If(_tables.Count > 0, "</div>", "</p>"))
            Case "creator", "initial", "date", "time", "author-name", "author-initials", "sender-firstname", "sender-lastname", "sender-email", "sender-position", "sender-phone-work", "sender-fax", "sender-city", "sender-state-or-province", "sender-postal-code", "sender-street", "sender-country", "sender-company", "sender-title", "date-string", "sender-initials", "creator-initials", "title", "desc", "scale"
                _sb.Append(" ")
            Case "list", "unordered-list", "ordered-list"
                _sb.Append("</ul>")
            Case "list-item", "list-header"
                _sb.Append("</li>")
            Case "page"
                If _isDrawing Then _sb.Append("</div>")
            Case "table", "sub-table"
                If _tables.Count = 0 Then Return
                ' Adds the truncation note when the table hit the row limit.
                If _tables.Pop().RowsWritten >= PreviewHtml.MaxSheetRows Then _sb.Append("<tr><td colspan=""5"" class=""note"">… weitere Zeilen nicht angezeigt</td></tr>")
                _sb.Append("</table>")
            Case "table-row"
                If _tables.Count = 0 Then Return
                Dim row As TableState = _tables.Peek()
                row.RowNumber += row.RowRepeat
                If row.RowHasCell Then
                    _sb.Append("</tr>")
                    row.RowsWritten += 1
                Else
                    ' A row with no cell content is removed completely, including its tr and row
                    ' label.
                    _sb.Length = row.RowStart
                End If
            Case "table-cell", "covered-table-cell"
                ' CellOpen guards against a close with no matching open in this table's state.
                If _tables.Count = 0 OrElse Not _tables.Peek().CellOpen Then Return
                Dim cell As TableState = _tables.Peek()
                cell.CellOpen = False
                Dim content As String = _sb.ToString(cell.CellContentStart, _sb.Length - cell.CellContentStart)
                ' Cells that are empty, or that start at or beyond MaxSheetCols, are removed.
                ' Their repeat count is added to PendingEmpty, which is capped at MaxSheetCols.
                If content.Length = 0 OrElse cell.Column >= PreviewHtml.MaxSheetCols Then
                    _sb.Length = cell.CellStart
                    ' Outside spreadsheets, covered cells are not counted, since the spanning
                    ' cell's colspan already fills their place.
                    If name = "table-cell" OrElse _isSheet Then cell.PendingEmpty = Math.Min(cell.PendingEmpty + cell.CellRepeat, PreviewHtml.MaxSheetCols)
                Else
                    _sb.Append("</td>")
                    ' Repeated content is copied only up to the column limit. For example, with a
                    ' limit of 60, Column 58 and a repeat of 5, one copy is added, filling columns
                    ' 58 and 59.
                    For i As Integer = 2 To Math.Min(cell.CellRepeat, PreviewHtml.MaxSheetCols - cell.Column)
                        _sb.Append("<td>").Append(content).Append("</td>")
                    Next
                    cell.PendingEmpty = 0
                    cell.RowHasCell = True
                End If
                ' Column advances by the full repeat count even when copies or the cell itself
                ' were dropped.
                cell.Column += cell.CellRepeat
        End Select
    End Sub

End Class
