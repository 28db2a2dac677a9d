''' <summary>
''' Lists the outcomes that can be recorded for one user import.
''' </summary>
Public Enum PMUserImportResultEnum
    Inserted
    Updated
    Deleted
    NTUserNotFound
End Enum
