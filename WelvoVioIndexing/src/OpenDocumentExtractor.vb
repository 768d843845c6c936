Imports System.Threading
Imports System.Xml

''' <summary>
''' Text extraction for OpenDocument text, spreadsheet, presentation and drawing files
''' (including the OpenOffice 1 and flat XML variants) from content.xml, without a Windows
''' IFilter. A file that only carries such an extension and holds no content is name-only.
''' </summary>
Public Class OpenDocumentExtractor
    Implements ITextExtractor

    Private Shared ReadOnly Exts() As String = OpenDocumentPackage.AllExtensions()
    Public ReadOnly Property Extensions As IReadOnlyCollection(Of String) Implements ITextExtractor.Extensions
        Get
            Return Exts
        End Get
    End Property

    Public Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult) _
        Implements ITextExtractor.ExtractAsync
        Return Task.Run(Function()
                            Dim collector As New TextCollector(ctx.MaxChars)
                            Using package As New OpenDocumentPackage(path)
                                Using reader = package.OpenContent()
                                    If reader Is Nothing Then
                                        Throw New NoTextAvailableException("Keine OpenDocument-Datei (kein Inhalt gefunden)")
                                    End If
                                    ReadText(reader, collector, ctx.CancellationToken)
                                End Using
                            End Using
                            Return collector.ToResult(False)
                        End Function, ctx.CancellationToken)
    End Function

    Private Shared Sub ReadText(reader As XmlReader, collector As TextCollector, ct As CancellationToken)
        Dim inParagraph = 0
        Dim go = reader.Read()
        While go AndAlso Not collector.IsFull
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    ' Of the root's children only the body holds document text.
                    If OpenDocumentPackage.IsSkipped(reader.LocalName) OrElse (reader.Depth = 1 AndAlso reader.LocalName <> "body") Then
                        reader.Skip()
                        go = Not reader.EOF
                        Continue While
                    End If
                    Select Case reader.LocalName
                        Case "p", "h"
                            ' A paragraph inside another (note body, comment, text box) starts its own line.
                            If inParagraph > 0 Then collector.Append(vbLf)
                            If Not reader.IsEmptyElement Then inParagraph += 1
                        Case "note", "annotation"
                            ' Keeps the note citation or comment apart from the word before it.
                            collector.Append(" ")
                        Case "s"
                            collector.Append(New String(" "c, OpenDocumentPackage.Number(reader, "c", 100)))
                        Case "tab", "tab-stop"
                            collector.Append(vbTab)
                        Case "line-break"
                            collector.Append(vbLf)
                    End Select
                Case XmlNodeType.EndElement
                    If reader.LocalName = "p" OrElse reader.LocalName = "h" Then
                        inParagraph -= 1
                        collector.Append(vbLf)
                        ct.ThrowIfCancellationRequested()
                    End If
                Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.Whitespace, XmlNodeType.SignificantWhitespace
                    ' Text outside paragraphs and headings is layout whitespace.
                    If inParagraph > 0 Then collector.Append(reader.Value)
            End Select
            go = reader.Read()
        End While
    End Sub

End Class
