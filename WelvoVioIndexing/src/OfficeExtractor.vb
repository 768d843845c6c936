Imports System.Threading
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports S = DocumentFormat.OpenXml.Spreadsheet
Imports P = DocumentFormat.OpenXml.Presentation
Imports D = DocumentFormat.OpenXml.Drawing

''' <summary>
''' Text extraction for Word, Excel and PowerPoint files (OpenXML, including macro and template
''' variants) through DocumentFormat.OpenXml. Encrypted packages are left to the SDK's exception,
''' which FileIndexer records as password protected.
''' </summary>
Public Class OfficeExtractor
    Implements ITextExtractor

    Private Shared ReadOnly WordExts() As String = {".docx", ".docm", ".dotx", ".dotm"}
    Private Shared ReadOnly ExcelExts() As String = {".xlsx", ".xlsm", ".xltx", ".xltm"}
    Private Shared ReadOnly PowerPointExts() As String = {".pptx", ".pptm", ".ppsx", ".potx"}
    Private Shared ReadOnly Exts() As String = WordExts.Concat(ExcelExts).Concat(PowerPointExts).ToArray()
    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) Implements ITextExtractor.Extensions
        Get
            Return Exts
        End Get
    End Property

    Public Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync
        Return Task.Run(Function()
                            Dim collector As New TextCollector(ctx.MaxChars)
                            Dim ext = System.IO.Path.GetExtension(path)
                            If WordExts.Contains(ext, StringComparer.OrdinalIgnoreCase) Then
                                Using doc = WordprocessingDocument.Open(path, False)
                                    If doc.MainDocumentPart IsNot Nothing Then ReadWordPart(doc.MainDocumentPart, collector, ctx.CancellationToken)
                                End Using
                            ElseIf ExcelExts.Contains(ext, StringComparer.OrdinalIgnoreCase) Then
                                Using doc = SpreadsheetDocument.Open(path, False)
                                    ReadWorkbook(doc.WorkbookPart, collector, ctx.CancellationToken)
                                End Using
                            Else
                                Using doc = PresentationDocument.Open(path, False)
                                    ReadSlides(doc.PresentationPart, collector, ctx.CancellationToken)
                                End Using
                            End If
                            Return collector.ToResult(False)
                        End Function, ctx.CancellationToken)
    End Function

    ''' <summary>Streams the document body: one line per paragraph or line break.</summary>
    Private Shared Sub ReadWordPart(part As OpenXmlPart, collector As TextCollector, ct As CancellationToken)
        Using r = OpenXmlReader.Create(part)
            While Not collector.IsFull AndAlso r.Read()
                If r.IsStartElement AndAlso r.ElementType Is GetType(W.Text) Then
                    collector.Append(r.GetText())
                ElseIf r.IsStartElement AndAlso r.ElementType Is GetType(W.TabChar) Then
                    collector.Append(vbTab)
                ElseIf r.IsStartElement AndAlso (r.ElementType Is GetType(W.Break) OrElse r.ElementType Is GetType(W.CarriageReturn)) Then
                    collector.Append(vbLf)
                ElseIf r.IsEndElement AndAlso r.ElementType Is GetType(W.Paragraph) Then
                    collector.Append(vbLf)
                    ct.ThrowIfCancellationRequested()
                End If
            End While
        End Using
    End Sub

    ''' <summary>Streams every sheet: one line per row, cells separated by tabs.</summary>
    Private Shared Sub ReadWorkbook(wbPart As WorkbookPart, collector As TextCollector, ct As CancellationToken)
        If wbPart?.Workbook?.Sheets Is Nothing Then Return
        Dim sharedStrings = If(wbPart.SharedStringTablePart?.SharedStringTable?.Elements(Of S.SharedStringItem)().Select(Function(i) i.InnerText).ToList(),
                               New List(Of String)())
        For Each sheet In wbPart.Workbook.Sheets.Elements(Of S.Sheet)()
            Dim part = TryCast(wbPart.GetPartById(sheet.Id.Value), WorksheetPart)
            If part Is Nothing Then Continue For
            collector.AppendLine(sheet.Name?.Value)
            Using r = OpenXmlReader.Create(part)
                While Not collector.IsFull AndAlso r.Read()
                    If r.IsStartElement AndAlso r.ElementType Is GetType(S.Cell) Then
                        Dim c = DirectCast(r.LoadCurrentElement(), S.Cell)
                        collector.Append(CellText(c, sharedStrings) & vbTab)
                    ElseIf r.IsEndElement AndAlso r.ElementType Is GetType(S.Row) Then
                        collector.Append(vbLf)
                        ct.ThrowIfCancellationRequested()
                    End If
                End While
            End Using
        Next
    End Sub

    Private Shared Function CellText(c As S.Cell, sharedStrings As List(Of String)) As String
        Dim idx As Integer
        If c.DataType IsNot Nothing AndAlso c.DataType.Value = S.CellValues.SharedString Then
            If Integer.TryParse(c.CellValue?.Text, idx) AndAlso idx >= 0 AndAlso idx < sharedStrings.Count Then Return sharedStrings(idx)
            Return ""
        End If
        If c.DataType IsNot Nothing AndAlso c.DataType.Value = S.CellValues.InlineString Then Return c.InlineString?.InnerText
        Return c.CellValue?.Text
    End Function

    ''' <summary>Text of every slide and its notes, one line per paragraph.</summary>
    Private Shared Sub ReadSlides(pp As PresentationPart, collector As TextCollector, ct As CancellationToken)
        If pp?.Presentation?.SlideIdList Is Nothing Then Return
        For Each sid In pp.Presentation.SlideIdList.Elements(Of P.SlideId)()
            ct.ThrowIfCancellationRequested()
            Dim slide = TryCast(pp.GetPartById(sid.RelationshipId.Value), SlidePart)
            If slide Is Nothing Then Continue For
            Dim paragraphs = slide.Slide.Descendants(Of D.Paragraph)()
            If slide.NotesSlidePart IsNot Nothing Then
                paragraphs = paragraphs.Concat(slide.NotesSlidePart.NotesSlide.Descendants(Of D.Paragraph)())
            End If
            For Each para In paragraphs
                If Not collector.AppendLine(para.InnerText) Then Return
            Next
        Next
    End Sub

End Class
