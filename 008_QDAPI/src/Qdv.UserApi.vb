' The user-API contract of the estimating engine (namespace Qdv.UserApi): the multi-language text and the
' interfaces of the WBS field model, whose members are those that the field classes of this part implement.
Imports System.ComponentModel
Imports System.Drawing
Imports Qdv.CommonApi

Namespace Qdv.UserApi

    Public Enum Granularity
        Month = 0
        Quarter = 1
        Year = 2
    End Enum

    Public Enum ErrorIDs
        None = 0
    End Enum

    Public Enum DataSourceOrigin
        None = 0
    End Enum

    ''' <summary>
    ''' A text in several languages, kept in its raw form "native{EN}text{FR}texte" as the
    ''' LocaliseUserSettingsAPI functions read and write it.
    ''' </summary>
    Public Class MultilanguageString
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _RawString As String

        Public Sub New(raw As String)
            ' A Nothing argument is stored as "", so _RawString is never Nothing and every method
            ' below can scan it without a null check.
            _RawString = If(raw, "")
        End Sub

        Public Property RawString As String
            Get
                Return _RawString
            End Get
            Set(value As String)
                If value Is Nothing Then value = ""
                If value = _RawString Then Return
                _RawString = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("RawString"))
            End Set
        End Property

        ''' <summary>
        ''' The text of one language, falling back as the localisation functions do; an empty code
        ''' gives the native text.
        ''' </summary>
        Public Function GetText(languageCode As String) As String
            ' An empty or Nothing code asks for the exact text stored under the "" code, which is
            ' the native text in front of the first language tag.
            If String.IsNullOrEmpty(languageCode) Then Return QDAPI.LocaliseUserSettingsAPI.GetExactStringFromMultiLanguage(_RawString, "")
            Return QDAPI.LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(_RawString, languageCode, True)
        End Function

        Public Sub SetText(text As String, languageCode As String)
            If String.IsNullOrEmpty(languageCode) Then
                ' The native text is everything before the first "{". Only that prefix is replaced
                ' and the tagged tail is kept: "Door{FR}Porte" with "Gate" finds "{" at 5, keeps
                ' "{FR}Porte" and gives "Gate{FR}Porte". With no "{", the whole raw string is
                ' replaced.
                Dim pos As Integer = InStr(_RawString, "{")
                RawString = If(text, "") & If(pos > 0, Mid(_RawString, pos), "")
            Else
                ' Both branches assign through RawString rather than _RawString, so listeners are
                ' notified whenever the text changes.
                RawString = QDAPI.LocaliseUserSettingsAPI.WriteLocalizedStringToMultiLanguage(If(text, ""), _RawString, languageCode)
            End If
        End Sub

        ''' <summary>
        ''' The language codes that the text holds, without the native one.
        ''' </summary>
        Public ReadOnly Property Languages As List(Of String)
            Get
                Dim result As New List(Of String)
                ' Each brace pair with no braces inside counts as a tag, and group 1 is its code:
                ' "A{EN}B{FR}C" gives EN and FR. An empty "{}" gives "". Repeated codes are listed
                ' once, in order of first appearance.
                For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(_RawString, "\{([^{}]*)\}")
                    If Not result.Contains(m.Groups(1).Value) Then result.Add(m.Groups(1).Value)
                Next
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Appends another text language by language: each language of either side gets its text
        ''' followed by the other's text in the same language (or its native text).
        ''' </summary>
        Public Function Concat(other As MultilanguageString) As MultilanguageString
            ' A Nothing argument returns a separate copy of this text, so changing the result
            ' never changes the original.
            If other Is Nothing Then Return New MultilanguageString(_RawString)
            ' The native texts are joined first. The language list is then this text's codes
            ' followed by any new codes from the other text, so a code held by only one side is
            ' still written.
            Dim result As New MultilanguageString(GetText("") & other.GetText(""))
            Dim langs As New List(Of String)(Languages)
            For Each l As String In other.Languages
                If Not langs.Contains(l) Then langs.Add(l)
            Next
            For Each l As String In langs
                ' Each side is read through GetText, so a side without the code supplies whatever
                ' GetText falls back to for it. SetText adds or replaces that code in the result.
                result.SetText(GetText(l) & other.GetText(l), l)
            Next
            Return result
        End Function

        Public Function Concat(text As String) As MultilanguageString
            ' The plain text is wrapped with no tags, so it supplies only a native text. It is
            ' appended to every language through GetText's fallback for that text.
            Return Concat(New MultilanguageString(text))
        End Function

        Public Overrides Function ToString() As String
            ' Returns the raw tagged form, not a localized text, so it round-trips through the
            ' constructor.
            Return _RawString
        End Function
    End Class

    Namespace Fields

        ''' <summary>
        ''' Alignment, font and text options are shared by header and data cells. Fill and number
        ''' format live only in ICellFormatting below.
        ''' </summary>
        Public Interface IBasicCellFormatting
            Property HorizontalAlign As ColumnHalign
            Property VerticalAlign As ColumnValign
            Property ForeColor As Color
            Property WrapText As Boolean
            Property ShrinkToFit As Boolean
            Property MergeCells As Boolean
            Property Orientation As Integer
            Property Font As Font
            Property UnderlineStyle As SpreadsheetGear.UnderlineStyle
            Property Superscript As Boolean
            Property Subscript As Boolean
            ''' <summary>
            ''' Copies formatting into another object of this interface.
            ''' </summary>
            Sub CopyTo(destFormatting As IBasicCellFormatting)
        End Interface

        Public Interface ICellFormatting
            Inherits IBasicCellFormatting
            Property NumberFormat As String
            Property BackgroundColor As Color
            Property PatternColor As Color
            Property PatternStyle As SpreadsheetGear.Pattern
            ''' <summary>
            ''' This overload takes the fuller interface, so a call through an ICellFormatting
            ''' reference can also copy number format and fill. Through an IBasicCellFormatting
            ''' reference, only the overload above is visible.
            ''' </summary>
            Sub CopyTo(destFormatting As ICellFormatting)
        End Interface

        ''' <summary>
        ''' Data cells get the full ICellFormatting, while both header rows get only the basic set.
        ''' The three objects are read-only references whose properties are changed in place.
        ''' </summary>
        Public Interface IColumnFormatting
            ReadOnly Property DataFormatting As Qdv.UserApi.Fields.ICellFormatting
            ReadOnly Property Header1Formatting As Qdv.UserApi.Fields.IBasicCellFormatting
            ReadOnly Property Header2Formatting As Qdv.UserApi.Fields.IBasicCellFormatting
            Property ColumnPosition As Integer
            Property ColumnWidth As Integer
            Property Collapsed As Boolean
            Property HiddenByAdmin As Boolean
        End Interface

        ''' <summary>
        ''' FieldDefinitionEquals compares two fields through a member, separately from reference
        ''' equality.
        ''' </summary>
        Public Interface IWbsField
            Function FieldDefinitionEquals(otherField As IWbsField) As Boolean
            ReadOnly Property NumericID As Integer
            ReadOnly Property Kind As WbsFieldKind
            Property Mnemonic As String
            ReadOnly Property ConstructedID As String
            ReadOnly Property PartialColumnIdFromRow7 As String
            Property FieldName As String
            ReadOnly Property FieldNameMultilingual As MultilanguageString
            Property SubHeader As String
            ReadOnly Property SubHeaderMultilingual As MultilanguageString
            Property Comment As String
            Property HasFormula As Boolean
            Property ConditionalFormula As String
            Property Formula As String
            Property ShowInTotals As FieldShowInTotalsKind
            Property ReturnValueToQuantityOfEstimate As Boolean
            Property ReturnValueToQuantityOfProgress As Boolean
            Property ProgressField As String
            Property ProgressStatement As Integer
            Property VisibleInEstimate As Boolean
            Property VisibleInProgress As Boolean
            Property EditContext As WbsFieldAllowedContext
            Property DisplayContext As WbsFieldAllowedContext
            ''' <summary>
            ''' Read-only like Formatting, so breakdown settings are changed through the returned
            ''' object.
            ''' </summary>
            ReadOnly Property BreakdownInfo As IWbsFieldBreakdownInfo
            ReadOnly Property Formatting As IColumnFormatting
            Property DataType As WbsFieldDataType
        End Interface

        ''' <summary>
        ''' A breakdown field is either a master or a discrete value, and Kind tells which.
        ''' MasterBreakdown and DiscreteValue give the two views, and GetMasterField reaches the
        ''' master from either.
        ''' </summary>
        Public Interface IWbsFieldBreakdownInfo
            ReadOnly Property Kind As Qdv.CommonApi.WbsBreakdownFieldKind
            Property UseUnit As Boolean
            Property ShowTotals As Boolean
            ReadOnly Property MasterBreakdown As Qdv.UserApi.Fields.IWbsFieldMasterBreakdownInfo
            ReadOnly Property DiscreteValue As Qdv.UserApi.Fields.IWbsFieldBreakdownDiscreteValue
            Function GetMasterField() As Qdv.UserApi.Fields.IWbsField
        End Interface

        ''' <summary>
        ''' A master holds the fields created for each discrete value. AddDiscreteValue creates one
        ''' and GetDiscreteValue finds one by its value text.
        ''' </summary>
        Public Interface IWbsFieldMasterBreakdownInfo
            Property BreakdownMainField As String
            Property BreakdownByField As String
            ReadOnly Property BreakdownByDiscreteValues As IEnumerable(Of Qdv.UserApi.Fields.IWbsField)
            Property ShowMultipleFields As Boolean
            Function AddDiscreteValue(discreteValue As String) As Qdv.UserApi.Fields.IWbsField
            Function GetDiscreteValue(discreteValue As String) As Qdv.UserApi.Fields.IWbsField
        End Interface

        ''' <summary>
        ''' Points from a discrete-value field back to the master field that owns it.
        ''' </summary>
        Public Interface IWbsFieldBreakdownDiscreteValue
            ReadOnly Property MasterBreakdownField As Qdv.UserApi.Fields.IWbsField
        End Interface

        ''' <summary>
        ''' The second overload also receives the fields that exist alongside the one being checked.
        ''' </summary>
        Public Interface IWbsFieldValidator
            Function Validate(ByVal field As Qdv.UserApi.Fields.IWbsField) As Qdv.UserApi.Fields.IWbsFieldValidationResult
            Function Validate(ByVal field As Qdv.UserApi.Fields.IWbsField, ByVal availableFields As IEnumerable(Of Qdv.UserApi.Fields.IWbsField)) As Qdv.UserApi.Fields.IWbsFieldValidationResult
        End Interface

        ''' <summary>
        ''' The result carries the checked field, so results can be matched back to their fields.
        ''' Errors use the WbsFieldValidationError type of the common API.
        ''' </summary>
        Public Interface IWbsFieldValidationResult
            ReadOnly Property Field As Qdv.UserApi.Fields.IWbsField
            ReadOnly Property IsValid As Boolean
            ReadOnly Property Errors As IEnumerable(Of Qdv.CommonApi.WbsFieldValidationError)
        End Interface

    End Namespace

End Namespace
