Imports System.Security.Permissions

Imports EidClass
Imports Printing
Imports Qdv.UserApi
Imports Microsoft.VisualBasic.PowerPacks
Imports SpreadsheetGear

Namespace QDAPI
Partial Public Class UI

End Class
End Namespace
