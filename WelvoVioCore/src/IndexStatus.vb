''' <summary>
''' Status codes stored as Short with fixed values 0, 1 and 2: Ok, NameOnly and Error.
''' </summary>
Public Enum IndexStatus As Short
    Ok = 0
    NameOnly = 1
    [Error] = 2
End Enum
