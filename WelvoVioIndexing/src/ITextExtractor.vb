''' <summary>
''' Contract for pulling text from files: the extensions it handles, plus asynchronous extraction of
''' one path.
''' </summary>
Public Interface ITextExtractor
    ReadOnly Property Extensions As IReadOnlyCollection(Of String)
    Function ExtractAsync(path As String, ctx As ExtractionContext) As Task(Of ExtractionResult)
End Interface
