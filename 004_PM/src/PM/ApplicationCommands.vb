' Holds shared Elegant.Ui command objects, each created once with a string name, for
' application-wide use.
Imports Elegant.Ui

Public Class ApplicationCommands
    ''' <summary>
    ''' Shared fields are initialized once per application domain, so every reference reaches the
    ''' same command instance.
    ''' </summary>
    Public Shared RefreshCommand As Command = New Command("RefreshCommand")
    Public Shared CreateNewProjectVersionCommand As Command = New Command("CreateNewProjectVersionCommand")
    Public Shared SearchInAllColumns As Command = New Command("SearchInAllColumns")
    Public Shared Search As Command = New Command("Search")
End Class
