Namespace QDAPI
    ''' <summary>
    ''' Represents the data formatting for a column.
    ''' </summary>
    Public Class ColumnFormatting
        Implements Qdv.UserApi.Fields.IColumnFormatting

        ''' <summary>
        ''' Position -1 means the column is not yet placed; a real position is zero-based. Width 10
        ''' is only a starting value.
        ''' </summary>
        Public Sub New()
            ' Set a -1 (undefined) position
            Me.ColumnPosition = -1
            ' Set the column width to 10, just to initialize the property
            Me.ColumnWidth = 10
            ' Set collapse state to false
            Me.Collapsed = False
        End Sub

        ''' <summary>
        ''' Each instance has its own read-only formatting objects. Copying overwrites their
        ''' contents rather than replacing them.
        ''' </summary>
        Public ReadOnly Property DataFormatting() As CellFormatting = New CellFormatting()
        Private ReadOnly Property IColumnFormatting_DataFormatting() As Qdv.UserApi.Fields.ICellFormatting Implements Qdv.UserApi.Fields.IColumnFormatting.DataFormatting
            Get
                Return Me.DataFormatting
            End Get
        End Property

        Public ReadOnly Property Header1Formatting() As BasicCellFormatting = New BasicCellFormatting()
        Private ReadOnly Property IColumnFormatting_Header1Formatting() As Qdv.UserApi.Fields.IBasicCellFormatting Implements Qdv.UserApi.Fields.IColumnFormatting.Header1Formatting
            Get
                Return Me.Header1Formatting
            End Get
        End Property

        Public ReadOnly Property Header2Formatting() As BasicCellFormatting = New BasicCellFormatting()
        Private ReadOnly Property IColumnFormatting_Header2Formatting() As Qdv.UserApi.Fields.IBasicCellFormatting Implements Qdv.UserApi.Fields.IColumnFormatting.Header2Formatting
            Get
                Return Me.Header2Formatting
            End Get
        End Property

        ''' <summary>
        ''' Zero based index of this column within group of columns, sorted by this position
        ''' </summary>
        Public Property ColumnPosition() As Integer Implements Qdv.UserApi.Fields.IColumnFormatting.ColumnPosition

        ''' <summary>
        ''' The width of the column.
        ''' </summary>
        Public Property ColumnWidth() As Integer Implements Qdv.UserApi.Fields.IColumnFormatting.ColumnWidth

        ''' <summary>
        ''' Indicates the when exporting data to WORD or excel if the column group must be collapsed or not
        ''' </summary>
        Public Property Collapsed() As Boolean Implements Qdv.UserApi.Fields.IColumnFormatting.Collapsed

        ''' <summary>
        ''' Used to hide by System the associated Column
        ''' </summary>
        Private _HiddenByAdmin As Boolean = False
        ''' <summary>
        ''' Independent of HiddenByUser; CopyTo carries both flags.
        ''' </summary>
        Public Property HiddenByAdmin() As Boolean Implements Qdv.UserApi.Fields.IColumnFormatting.HiddenByAdmin
            Get
                Return _HiddenByAdmin
            End Get
            Set(ByVal value As Boolean)
                _HiddenByAdmin = value
            End Set
        End Property

        ''' <summary>
        ''' Used to hide by User the associated Column
        ''' </summary>
        Public Property HiddenByUser() As Boolean


        ''' <summary>
        ''' Overridable and copies every setting, so a new property must also be added here.
        ''' Subclasses can extend it.
        ''' </summary>
        Public Overridable Sub CopyTo(ByVal destFormatting As ColumnFormatting)
            destFormatting.Collapsed = Me.Collapsed
            destFormatting.ColumnPosition = Me.ColumnPosition
            destFormatting.ColumnWidth = Me.ColumnWidth
            destFormatting.HiddenByAdmin = Me.HiddenByAdmin
            destFormatting.HiddenByUser = Me.HiddenByUser

            ' The destination keeps its own formatting objects; only their contents are copied, so
            ' the two instances stay separate.
            Me.DataFormatting.CopyTo(destFormatting.DataFormatting)
            Me.Header1Formatting.CopyTo(destFormatting.Header1Formatting)
            Me.Header2Formatting.CopyTo(destFormatting.Header2Formatting)
        End Sub

    End Class
End Namespace
