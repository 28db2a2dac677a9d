' Three implicit values: Unchecked 0, Checked 1, Indeterminate 2.
Namespace QDAPI
Public Enum CheckState2
    Unchecked
    Checked
    Indeterminate
End Enum
End Namespace
