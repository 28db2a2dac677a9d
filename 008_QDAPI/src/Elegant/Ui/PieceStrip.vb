Namespace QDAPI.Elegant.Ui
End Namespace
