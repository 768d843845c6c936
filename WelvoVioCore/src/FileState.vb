' Plain value type holding one file's byte size, UTC modification time and IndexStatus.
Imports System

Public Structure FileState
    Public Size As Long
    Public ModifiedUtc As DateTime
    Public Status As IndexStatus
End Structure
