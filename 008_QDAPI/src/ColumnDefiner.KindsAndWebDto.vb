Namespace QDAPI

    ''' <summary>
    ''' The filter of a time field, the names of a column's group sum, value kind and data type,
    ''' whether it takes input, and its description for the web client.
    ''' </summary>
    Partial Public Structure ColumnDefiner

        ''' <summary>
        ''' Filter of the values of a time field; empty when the field has none.
        ''' </summary>
        Dim Filter As String

        ''' <summary>
        ''' Values of SumGroupsKind.
        ''' </summary>
        Public Enum SumOfGroups
            None = 0
            Sum = 1
            Formula = 2
        End Enum

        ''' <summary>
        ''' Values of UseWhat.
        ''' </summary>
        Public Enum NumericOrText
            Numeric = UseWhatEnum.Numeric
            Text = UseWhatEnum.Text
        End Enum

        ''' <summary>
        ''' Values of the DataType of a set of fields (Common.EDataType).
        ''' </summary>
        Public Enum ValueTypeEnum
            NumericFieldType = Common.EDataType.Cost
        End Enum

        ''' <summary>
        ''' True when the column takes input.
        ''' </summary>
        Public ReadOnly Property AllowEntryInt As Boolean
            Get
                Return Me.AllowEntry <> 0
            End Get
        End Property

        ''' <summary>
        ''' The description of the column handed to the web client.
        ''' </summary>
        Public Function GetDTO() As ColumnDefinerDTO
            Return New ColumnDefinerDTO With {
                .HardColumnName = Me.HardColumnName,
                .ColumnId = Me.ColumnId,
                .Comment = Me.Comment,
                .FromWhichTable = Me.FromWhichTable,
                .SetOfFields = Me.SetOfFields,
                .FieldFormat = Me.FieldFormat,
                .FieldSize = Me.FieldSize,
                .AllowEntry = Me.AllowEntry,
                .DefaultValue = Me.DefaultValue,
                .IsVisible = Me.IsVisible,
                .SetOfFieldNameL = Me.SetOfFieldNameL(""),
                .ShownFieldNameL = Me.ShownFieldNameL(""),
                .ShownName = Me.ShownName("")}
        End Function

    End Structure

End Namespace
