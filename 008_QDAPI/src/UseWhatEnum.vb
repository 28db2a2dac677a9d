' Same five values as the first five of UseWhat2, Numeric 0 to AnyFile 4.
Namespace QDAPI
Public Enum UseWhatEnum
    Numeric = 0
    Text = 1
    Excel = 2
    Word = 3
    AnyFile = 4
End Enum
End Namespace
