''' <summary>
''' Six sort keys for results; Relevance is zero, so it is this enum's default value.
''' </summary>
Public Enum ResultSortField
    Relevance
    Name
    Type
    Folder
    [Date]
    Size
End Enum
