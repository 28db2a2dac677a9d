''' <summary>
''' Table definition; when no shown name is given, the shown name is the table name.
''' </summary>
Public Class PMTable
    Public TableName As String
    Public ShownFieldName As String
    Public Image As String
    Public DisplayRequest As String
    Public DisplayRequestWithoutTree As String
    Public IsInternalTable As Boolean = False
    Public IsVirtualTable As Boolean
    Public UseAutoNumbering As Boolean
    Public NTGroupNames() As String

    ''' <summary>
    ''' The select of the table's rows (alias p) that reports add their conditions to.
    ''' </summary>
    Public ReadOnly Property ReportRequest As String
        Get
            Return DisplayRequest
        End Get
    End Property
    ''' <summary>
    ''' Creates a new TableDefinition.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <param name="natLang"></param>
    ''' <param name="iconName"></param>
    ''' <param name="internalTable"></param>
    ''' <remarks></remarks>
    Sub New(name As String, natLang As String, iconName As String, internalTable As Boolean)
        With Me
            .TableName = name
            ' Only Nothing falls back to the table name; an empty string is kept as the shown
            ' name.
            .ShownFieldName = If(natLang IsNot Nothing, natLang, name)
            .Image = iconName
            .IsInternalTable = internalTable

        End With
    End Sub

    Public Overrides Function ToString() As String
        ' Gives "TableName (ShownFieldName)", e.g. "Tasks (Tasks)" when no shown name was given.
        Return String.Format("{0} ({1})", Me.TableName, Me.ShownFieldName)
    End Function

End Class
