' One function returning a list of QDVMenus_APIControl entries.
Imports Elegant.Ui
Imports System.Collections.Generic
Imports Qdv.CommonApi
Imports Qdv.UserApi
imports QDAPI
Namespace QDAPI
Public Interface ImacrosMDIMenus

    Function GetImageOfControlsForAPI() As List(Of QDVMenus_APIControl)
End Interface
End Namespace
