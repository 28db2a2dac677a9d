' Holds the definition of one estimate column (table, identifiers, names, format, default value,
' visibility and layout flags) and derives from these fields and the owning Estimate whether the
' column is visible, editable, hosting- or WBS-oriented, how groups are summed, and how its
' caption is built. MyAPI must be set through Init, InitAll or a constructor before any
' language-dependent name property runs. Some properties read Estimate directly, so it must be
' assigned before them. Captions go from the raw multi-language names through the *L resolvers
' into ShownName or ShownNameNoSlash; AdaptShownName then adds a currency, unit or period suffix,
' and AdaptProgress adds a version label. SumType is read from MinMaxID and the marker character
' of ColumnXLFormula, and it feeds SumGroupsKind, NeedsSum and AllowedInHeadersAndWBS. Because
' this is a Structure, each assignment copies the fields, while Estimate and MyAPI still refer to
' the same objects.
Imports System.Globalization
Imports System.Linq
Imports Qdv.CommonApi
Imports LorsaTro.Common
Imports System.Transactions

Namespace QDAPI
' Informations sur une colonne en cours de modifications
Partial Public Structure ColumnDefiner

    ''' <summary>
    ''' Drives most branches below: ListBox columns never allow entry, and the DataMinutesPL,
    ''' DataMinutesPLDetail and WorkForcePL tables change how captions pick their group name.
    ''' </summary>
    Dim FromWhichTable As FromWhichTableEnum

    'Nom de la reference en fonction de HardColumnName et FromWhichTable
    Dim ColumnId As String ' T_Author
    ''' <summary>
    ''' IsCurrencyField and IsTimeField look this up, and the values "$WBS", "Duration",
    ''' "StartPeriod" and "CurrencyRatePL" trigger special cases in the properties below.
    ''' </summary>
    Dim HardColumnName As String 'hard column name: Exemple Author

    'Position of the field in the table
    Dim RowId As Integer 'Title row, Not used in the new version, has been replaced with column RowID in clExcelColumn
    'Chosen set of fields for separating names and update
    Dim SetOfFields As String   ' Nom initial du champ. Il peut être surchargé avec un Alias de table
    ''' <summary>
    ''' When this is empty, captions fall back to ParentName in front of the field name.
    ''' </summary>
    Dim SetOfFieldName As String ' Libéllé du set de champ.

    ''' <summary>
    ''' Any non-empty value stops IsUniqueField from returning True.
    ''' </summary>
    Dim FieldBehavior As String 'Use of a set of fields to express the same information in different ways. Extension property behavior and KeyOfKey for UnitOfTheList
    Dim UseWhat As UseWhatEnum  'Comment is the field actually used ?
    Dim IsIdentifier As Boolean ' When two occurrences  of this field is diferent, the line can not be merged
    Dim ForNomsInsteadOfMins As Integer ' To update articles instead of minutes
    ''' <summary>
    ''' A value of 1 makes DifferentiatorForArticles return False before any other test.
    ''' </summary>
    Dim DontTakeWhileSortingNoms As Integer ' Don't take it into account when sorting articles.
    Dim SharedField As Integer ' Do not stock it separatedly for each workforce (it is shared by all workforces of a same minute).
    Dim ShownFieldName As String  'ShownFieldName: Exemple Author in French, Auteur in English
    Dim ParentName As String     'Frame name

    ''' <summary>
    ''' SumType reads the first character as a marker: "@" means a summed or value column and "#"
    ''' means a formula. The Formula property replaces that character with "=".
    ''' </summary>
    Dim ColumnXLFormula As String
    ''' <summary>
    ''' SumType compares this exactly with "Min" and "Max"; any other value leaves the sum type to
    ''' ColumnXLFormula.
    ''' </summary>
    Dim MinMaxID As String '   TagID_AllSides, TagID_All2Sides, TagID_BeforeOrAboveChange, TagID_BeforeOrAboveChangeAndData, TagID_AfterOrUnderChange
    Dim ReplacementColumnId As String ' In case a of calculated field, ColumnId of a coherent field. If an error occuredd the value of ReplacementColumnId would be copied.
    Dim FormulaOnGroups As String 'In case of a calculated field by groups, formula used on sum of groups
    ''' <summary>
    ''' DefaultValue returns this for the Text, NotTranslatedText and OleObject formats.
    ''' </summary>
    Dim DefaultValueTextField As String 'Default value of the field A8StringField, A1StringField....
    ''' <summary>
    ''' DefaultValue returns this for every format other than Time and the three text-like ones.
    ''' </summary>
    Dim DefaultValueNumericField As Double 'Default value of all numeric fields
    Dim ShowDefaultValue As Integer
    ''' <summary>
    ''' A value of 1 makes IsHostingOriented True and 2 makes IsWBSOriented True, before any table
    ''' or column test.
    ''' </summary>
    Dim _TakeHostingRow As Integer ' Default value of TakeHostingRow
    ''' <summary>
    ''' Exposed read-only through ReplaceWhenUpdating; InitAll sets it to 1.
    ''' </summary>
    Dim _ReplaceWhenUpdating As Integer '1: Yes a field can be replaced
    ''' <summary>
    ''' A non-zero value is only the first condition of IsUniqueField; behaviours, formulas, forced
    ''' prices and IsQuantityRep columns can still exclude the field.
    ''' </summary>
    Dim UniqueField As Integer ' Whens set to 1, stock unique values of the field instead of stocking those values for each line.
    Dim TreeStructure As Integer 'Etete(1) arbostructure(2)
    'Object value of DefaultValue. Used when changing the FieldFormat
    Dim DefaultValueObject As Object
    '-----------------------------------------------------Properties to enter the MyAPI interface----------------------------------------------
    Dim IsPartOfCostPerUnit As Integer 'Is this field a UP field
    ''' <summary>
    ''' IsCurrencyField uses this as a Boolean, so any non-zero value marks a currency field.
    ''' </summary>
    Dim IsPartOfSellingPricePerUnit As Integer 'Is this field a PV field
    'Is field visible
    Dim HideInEstimate As Integer ' 1: Invisible in the Estimate
    ''' <summary>
    ''' IsVisibleRelatedToProgress reads this only when the Estimate is a progress statement and
    ''' editing is not enabled.
    ''' </summary>
    Dim HideInProgress As Integer 'Could be modified in the estimate but hidden in Progress (the sold field for example instead of the quantity).
    Dim HideInCore As Integer 'Could be modified in the estimate but hidden in Core.
    Dim HideInDatabaseOfEstimate As Integer 'Visible in the other line of the quotation
    Dim HideInOverheadMinute As Integer 'Not visible in the common section of the Overhead minute
    Dim ListBox As Integer
    Dim ListBoxData As String
    Dim Series As Dictionary(Of String, String)
    ''' <summary>
    ''' For DataMinutesExtended columns, the SumGroupsKind property replaces this with a value
    ''' derived from SumType, and the values 6 and 7 then come only from Min and Max.
    ''' </summary>
    Dim _SumGroupsKind As Integer '0: no sum of groups, 1: Sum, 2: formula Sum_Groups, 3: MIN_GROUPS , 4: MAX_GROUPS
    ' Format des displayed data (used with XL _FieldForm or in ColumnSettings in clEstimate to re-explain what is FieldFormat)
    Dim FieldFormat As FieldFormat
    Dim FieldSize As Integer
    Dim ForArticles As Integer ' Takes a sense for articles
    Dim ForSets As Integer ' Takes a sense for sets
    ''' <summary>
    ''' Below Enterprise licensing, ReservedForSystem still returns True for the columns it lists,
    ''' whatever this flag holds.
    ''' </summary>
    Dim _ReservedForSystem As Boolean 'Is always taken into the minute
    ''' <summary>
    ''' For a set's "_InputPerUnitPeriods" column, AdaptShownName prints this as the " Max:" bound
    ''' on Duration captions.
    ''' </summary>
    Dim NrOfPositions As Integer
    ''' <summary>
    ''' Chooses the period label that AdaptShownName adds to a DataMinutesPL Duration caption.
    ''' </summary>
    Dim Period As EPeriod
    ''' <summary>
    ''' Chooses the unit label that AdaptShownName adds to time fields; Unknown adds nothing.
    ''' </summary>
    Dim UnitOfTheList As TimeUnits      ' Quarter or month
    Dim TableName As String
    ''' <summary>
    ''' Bit flags: bit 8 sends the column to DataBoQFreeCols in FromWhichTableWBS, and bit 16 makes
    ''' IsWBSOriented True for DataMinutesExtended when the caller asks for WBS before minutes.
    ''' </summary>
    Dim AllowEntryDef As Integer
    Dim AllowedDef As Integer
    '---------------------------------------------------------------Exterieur / Interieur-------------------------------------------------
    Dim Comment As String 'Inside - Outside
    ' Regrouper le Type avec le ProgressField (si '' alors que type a 0 = Prévisionnel
    Dim ProgressField As String   'Progress feature
    ''' <summary>
    ''' Negative values make AdaptProgress and GetMultiLangFormula add a version label; zero or
    ''' positive values add none.
    ''' </summary>
    Dim ProgressLevel As Integer 'Can be to 0 for First level line, -1 To 10 for following lines 0:Line Costed at first estimate, -1: at 2nd estimate..., -10: at 11th.
    '---------------------------------------------------- Layout--------------------------------------------------------------
    '-----------------ColumnSettings----------------------
    Dim ConditionalFormat As String 'Format conditional applied to the columns
    ''' <summary>
    ''' Zero or a negative value makes IsVisible return False.
    ''' </summary>
    Dim PositionOfField As Integer  'Position int he table
    Dim NumberFormat As String      'Format of the Field 0,00 3 decimals OnlyDate ..
    Dim HAlign As ColumnHalign      'Left, Center, Right
    Dim VAlign As ColumnValign      'Top, middle, bottom
    Dim Width As Integer            'Column With
    Dim BackColor As System.Drawing.Color      'Back Cars
    Dim ForeColor As System.Drawing.Color     'Fore color
    ''' <summary>
    ''' Raw flag; AllowEntry returns 0 instead whenever a formula exists or the column comes from a
    ''' ListBox.
    ''' </summary>
    Dim _AllowEntry As Integer       'Viable of Editable Entry
    Dim DoNotWordWrap As Integer    ' Default value of DoNotWordwrap 0= wordwrap yes, 1 = no wordwrap
    Dim FontShape As Integer        ' Default value of fontshape (0 = normal , 1 = bold, 2 = Italic, 3 = Bold Italic) Underline and strickout not supported
    Dim FontSize As Integer         ' Default value of fontsize
    Dim FontName As String          ' Default value of fontName
    Dim Allowed As Integer           'Is visible in the overall minute
    Dim AllowedInBottom As Integer  'Is visible in the bottom
    ''' <summary>
    ''' IsVisible, and IsVisibleRelatedToProgress outside the bottom, hide the column when this is
    ''' 0.
    ''' </summary>
    Dim Visible As Integer          ' Is the column visible in the documents
    ''' <summary>
    ''' IsVisibleRelatedToProgress reads this instead of Visible when it is asked about the bottom.
    ''' </summary>
    Dim VisibleInBottom As Integer  ' Initial value of VisibleInBottom
    Dim Collapsed As Integer        ' Initial value of Collapse state
    '-----------------------------------------------------------------------------------------------------------------
    ' SystemPositionOfField is a position attributed by the software. When two columns have the same position les than 100, SystemPositionOfField allow to chose.  Ex: Quantity and Quantity in Option
    Dim SystemPositionOfField As Integer
    ' License
    Public AccessibleInFreeEdition As Boolean
    Public AccessibleInSmallBusinessEdition As Boolean
    Public AccessibleInEnterpriseEdition As Boolean

    ''' <summary>
    ''' IsVisible and several other properties handle Nothing here, but IsHostingOriented,
    ''' IsWBSOriented and AdaptProgress read it directly on some branches, so it must be assigned
    ''' before they run.
    ''' </summary>
    Friend Estimate As Estimate
    ''' <summary>
    ''' Supplies the interface language code that the *L name properties use when no code is passed.
    ''' </summary>
    Public MyAPI As Common
    ''' <summary>
    ''' Minimal setup: sets MyAPI, opens the column to all three editions and resets the position
    ''' count, period and time unit. Every other field keeps its current value.
    ''' </summary>
    Public Sub Init(MyAPI As Common)
        Me.MyAPI = MyAPI
        Me.AccessibleInFreeEdition = True
        Me.AccessibleInSmallBusinessEdition = True
        Me.AccessibleInEnterpriseEdition = True
        Me.NrOfPositions = 1
        Me.Period = EPeriod.None
        Me.UnitOfTheList = TimeUnits.Unknown
    End Sub

    ''' <summary>
    ''' Full reset: double format with two decimals, white background, black Calibri 11 text, width
    ''' 15, visible, replaceable, in DataMinutesExtended. Every string field is set to "", so later
    ''' comparisons and concatenations see empty text rather than Nothing. Estimate, Series and
    ''' _TakeHostingRow are left unchanged.
    ''' </summary>
    Public Sub InitAll(MyAPI As Common)
        Me.MyAPI = MyAPI
        ' FieldFormat must be set before DefaultValue is used, because both its getter and its
        ' setter branch on it.
        Me.FieldFormat = FieldFormat.DefaultDouble
        Me.NumberFormat = "#,##0.00"
        Me.HAlign = ColumnHalign.Undefined
        Me.ColumnId = ""
        Me.HardColumnName = ""
        Me.BackColor = Drawing.Color.White
        Me.ForeColor = Drawing.Color.Black
        Me.VAlign = ColumnValign.Undefined
        Me.HideInEstimate = 0
        Me.HideInProgress = 0
        Me.HideInCore = 0
        Me.HideInDatabaseOfEstimate = 0
        Me.HideInOverheadMinute = 0
        Me.ListBox = 0
        Me.ListBoxData = ""
        Me.PositionOfField = 0
        Me.Width = 15
        Me.DoNotWordWrap = 0
        Me.Visible = 1
        Me.VisibleInBottom = 1
        Me.Collapsed = 0
        Me._ReservedForSystem = False
        Me.AccessibleInFreeEdition = True
        Me.AccessibleInSmallBusinessEdition = True
        Me.AccessibleInEnterpriseEdition = True
        Me.FieldSize = 0
        Me.ForArticles = 0
        Me.ForSets = 0
        Me.FontName = "Calibri"
        Me.FontSize = 11
        Me.SystemPositionOfField = 0
        Me.SetOfFields = ""
        Me.Allowed = 0
        Me.AllowedInBottom = 0
        Me._AllowEntry = 0
        Me.AllowedDef = 0
        Me.AllowEntryDef = 0

        ' Repeats the table, position and period settings of Init, so calling InitAll alone is
        ' enough.
        Me.FromWhichTable = FromWhichTableEnum.DataMinutesExtended
        Me.NrOfPositions = 1
        Me.Period = EPeriod.None
        Me.UnitOfTheList = TimeUnits.Unknown

        Me._ReplaceWhenUpdating = 1
        Me.UniqueField = 0

        Me.ProgressField = ""
        Me.ProgressLevel = 0

        Me.ColumnXLFormula = ""
        Me.FormulaOnGroups = ""
        Me.ConditionalFormat = ""
        Me.FieldBehavior = ""
        Me.DefaultValueTextField = ""
        Me.MinMaxID = ""
        Me.Comment = ""
        Me.ParentName = ""
        Me.ReplacementColumnId = ""
        Me.SetOfFieldName = ""
        Me.ShownFieldName = ""
        Me.TableName = ""
    End Sub
    ''' <summary>
    ''' ForBottom chooses VisibleInBottom over Visible. With no Estimate, or with editing enabled,
    ''' the column is shown. In a progress statement only HideInProgress = 1 hides it; otherwise
    ''' only HideInEstimate = 1 does. Example: Visible 1 and HideInEstimate 1, in an estimate that
    ''' is not being edited and is not a progress statement, gives False.
    ''' </summary>
    Public ReadOnly Property IsVisibleRelatedToProgress(Optional ByVal ForBottom As Boolean = False) As Boolean
        Get
            If Not ForBottom AndAlso Me.Visible = 0 Then Return False
            If ForBottom AndAlso Me.VisibleInBottom = 0 Then Return False
            ' Handles Nothing here so that the later branches can read Estimate without a check.
            If Estimate Is Nothing OrElse Estimate.EditEnabled Then Return True
            If Estimate IsNot Nothing AndAlso Estimate.IsProgressStatement AndAlso Me.HideInProgress = 1 Then
                Return False
            ElseIf Estimate IsNot Nothing AndAlso Estimate.IsProgressStatement AndAlso Me.HideInProgress <> 1 Then
                Return True
            ElseIf Not Estimate.IsProgressStatement AndAlso Me.HideInEstimate = 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ' 1 = Obligatory taken into the minute to be realised by WBSLine
    ' 2 = Obligatory taken into the minute to be realised by WBSLine
    ' 3 = Yellow + Obligatory taken into the minute to be realised by WBSLine
    ' 4 = Optional field (better to enter it, but not making warning)

    Public ReadOnly Property IsHostingOriented() As Boolean
        Get
            ' Obligatoire en ligne hébergée
            If Me._TakeHostingRow = 1 Then Return True
            'Obligatoire seulement pour Gantt
            Select Case Me.FromWhichTable
                ' For Gantt-table columns, the result is the estimate's GanttIsHostingOriented
                ' setting.
                Case FromWhichTableEnum.Gantt
                    Return If(Me.Estimate.GanttIsHostingOriented, True, False)
                Case Else
                    Select Case Me.ColumnId
                        ' The Gantt task and key columns are hosting-oriented when the Gantt is
                        ' hosting-oriented, or when there is no Gantt at all.
                        Case "TaskInGantt", "KeyInGantt"
                            Return If(Me.Estimate.GanttIsHostingOriented OrElse Me.Estimate.GanttFeature = Estimate.EGantt.NoGantt, True, False)
                        ' The set-duration and set-start-date columns are hosting-oriented in
                        ' every Gantt mode except MinutesNoHost.
                        Case "Gantt_SetDuration", "Gantt_SetStartDate"
                            Return If(Me.Estimate.GanttFeature = Estimate.EGantt.MinutesNoHost, False, True)
                        Case Else
                            Return False
                    End Select
            End Select
        End Get

    End Property

    'Add Quantity, quanitity per Unit and SetDepth of Aritible
    Public ReadOnly Property IsHostingOrientedAll() As Boolean
        Get
            ' Extends IsHostingOriented with the quantity, quantity-per-unit and set-depth
            ' columns, and with any column the Estimate reports as IsQuantityRep. With no
            ' Estimate, only the three named columns are added.
            If Me.IsHostingOriented Then
                Return True
            Else
                Select Case Me.ColumnId
                    Case "Quantity", "QuantityPerUnit", "SetDepth"
                        Return True
                    Case Else
                        Return If(Me.Estimate IsNot Nothing AndAlso Me.Estimate.IsQuantityRep(Me.ColumnId), True, False)
                End Select
            End If
        End Get
    End Property

    ' Obligatoire en tête au niveau 0
    Public ReadOnly Property IsWBSOriented(Optional ByVal TakeWBSWIthPrioToMinutesIntoAccount As Boolean = False) As Boolean
        Get
            'Obligatoire dans WBS sauf en ligne hébergée

            If Me._TakeHostingRow = 2 Then Return True
            ' Cases that do not return fall through to the final False.
            Select Case Me.FromWhichTable
                Case FromWhichTableEnum.DataMinutesExtended
                    ' Bit 16 of AllowEntryDef counts only when the caller passes True.
                    If TakeWBSWIthPrioToMinutesIntoAccount AndAlso (Me.AllowEntryDef And 16) <> 0 Then Return True
                Case FromWhichTableEnum.GanttRes, FromWhichTableEnum.GanttConsolidated
                    Return True
                Case FromWhichTableEnum.Gantt
                    ' WBS mode always qualifies; WBSAndMinutes qualifies only when the caller
                    ' passes True.
                    If Me.Estimate.GanttFeature = Estimate.EGantt.WBS Then
                        Return True
                    ElseIf TakeWBSWIthPrioToMinutesIntoAccount AndAlso Me.Estimate.GanttFeature = Estimate.EGantt.WBSAndMinutes Then
                        Return True
                    End If
                Case Else
                    Select Case Me.ColumnId
                        Case "TaskInGantt"
                            If Me.Estimate.GanttFeature = Estimate.EGantt.WBS Then
                                Return True
                            ElseIf TakeWBSWIthPrioToMinutesIntoAccount AndAlso Me.Estimate.GanttFeature = Estimate.EGantt.WBSAndMinutes Then
                                Return True
                            End If
                        ' WBS_Level is WBS-oriented in every table not handled above.
                        Case "WBS_Level"
                            Return True
                    End Select
            End Select
            Return False
        End Get
    End Property
    ' Is a field coming from the WBS Or the ListBox. The qantity WBS should not be given in ListBox
    Public ReadOnly Property WBSOrientedReturnField As Boolean
        Get
            ' For ListBox columns, "$WBS" qualifies directly. Any other column qualifies when the
            ' Estimate's minutes column with the same HardColumnName resolves to DataBoQFreeCols
            ' through FromWhichTableWBS. A name missing from VarColsMinutes leaves the property at
            ' its default False.
            If Me.FromWhichTable = FromWhichTableEnum.ListBox AndAlso Me.HardColumnName = "$WBS" Then
                Return True
            ElseIf Me.FromWhichTable = FromWhichTableEnum.ListBox Then
                If Me.Estimate IsNot Nothing Then
                    If Me.Estimate.VarColsMinutes.ContainsKey(Me.HardColumnName) Then
                        Return Me.Estimate.VarColsMinutes(Me.HardColumnName).FromWhichTableWBS = FromWhichTableEnum.DataBoQFreeCols
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' IsWBSOriented is called with its default argument here, so bit 16 and WBSAndMinutes do not
    ''' count. A field that the Estimate computes from hosting rows also qualifies.
    ''' </summary>
    Public ReadOnly Property IsWBSOrHostingOriented() As Boolean
        Get
            Return Me.IsWBSOriented OrElse Me.IsHostingOriented OrElse (Me.Estimate IsNot Nothing AndAlso Me.Estimate.FieldIsResultOfHostingRowCalculation(Me.ColumnId))
        End Get
    End Property

    ''' <summary>
    ''' Needs a positive position and a non-zero Visible. InternalArticleName is never visible,
    ''' ReferenceToInternalArticle only in a database of estimate, and the Gantt columns only when
    ''' an Estimate with a Gantt is present.
    ''' </summary>
    Public ReadOnly Property IsVisible() As Boolean
        Get
            If Me.PositionOfField <= 0 Then Return False
            If Me.Visible = 0 Then Return False
            Select Case Me.ColumnId
                Case "InternalArticleName"
                    Return False
                Case "ReferenceToInternalArticle"
                    If Not (Me.Estimate IsNot Nothing AndAlso Me.Estimate.DatabaseOfEstimate = True) Then
                        Return False
                    End If
                Case "TaskInGantt", "Gantt_StartDate", "Gantt_EndDate", "Gantt_Duration", "Gantt_SetStartDate", "Gantt_SetDuration"
                    If Me.Estimate Is Nothing OrElse Me.Estimate.GanttFeature = Estimate.EGantt.NoGantt Then
                        Return False
                    End If
            End Select
            Return True
        End Get
    End Property

    Public ReadOnly Property ReplaceWhenUpdating() As Integer
        Get
            Return Me._ReplaceWhenUpdating
        End Get
    End Property

    ''' <summary>
    ''' Returns ColumnId unchanged.
    ''' </summary>
    Public ReadOnly Property ColumnIDWithBrackets As String
        Get
            Return Me.ColumnId
        End Get
    End Property

    ''' <summary>
    ''' The Time format returns a fixed date literal through the property's implicit return
    ''' variable. The text, untranslated-text and OLE formats read DefaultValueTextField, and every
    ''' other format reads DefaultValueNumericField.
    ''' </summary>
    Public Property DefaultValue As Object
        Get
            If Me.FieldFormat = FieldFormat.Time Then
                DefaultValue = #1/1/1900#
            Else
                If Me.FieldFormat = FieldFormat.Text OrElse Me.FieldFormat = FieldFormat.NotTranslatedText OrElse Me.FieldFormat = FieldFormat.OleObject Then
                    Return DefaultValueTextField
                Else
                    Return DefaultValueNumericField
                End If
            End If
        End Get
        Set(value As Object)
            ' Text formats store the value's string, and Nothing stays Nothing. Double and integer
            ' formats store it as a Double, where Nothing becomes 0. Other formats keep the raw
            ' object in DefaultValueObject.
            If Me.FieldFormat = FieldFormat.Text OrElse Me.FieldFormat = FieldFormat.NotTranslatedText Then
                DefaultValueTextField = If(value Is Nothing, Nothing, value.ToString)
            ElseIf Me.FieldFormat = FieldFormat.DefaultDouble OrElse Me.FieldFormat = FieldFormat.Integer Then
                DefaultValueNumericField = value
            Else
                Me.DefaultValueObject = value
            End If
        End Set
    End Property

    Public ReadOnly Property ReservedForSystem As Boolean
        Get
            ' Below Enterprise licensing, the listed Gantt, embedded-document, internal-article,
            ' WBS and target-value columns are reserved regardless of _ReservedForSystem.
            If LicenseVersion.WhichVersion < EVersion.Enterprise Then
                Select Case Me.ColumnId
                    Case "EmbeddedExcel", "EmbeddedWord", "Gantt_Duration", "Gantt_EndDate", "Gantt_SetDuration", "Gantt_SetStartDate", "Gantt_StartDate", "InternalArticleName", "TaskInGantt", "ReferenceToInternalArticle", "WBS_MergingDate", "WBS_Owner", "LineTargetValue"
                        Return True
                End Select
            End If
            Return _ReservedForSystem
        End Get
    End Property

    ''' <summary>
    ''' Caption "group / field" in the requested language, defaulting to the interface language. The
    ''' group is the parent name when the set-of-fields name is empty in that language, for the
    ''' three PL tables and for CurrencyRatePL; otherwise it is the set-of-fields name. Example:
    ''' ParentName "Labour" and ShownFieldName "Rate" give "Labour / Rate", while an empty parent
    ''' gives " / Rate".
    ''' </summary>
    Public ReadOnly Property ShownName(Optional ByVal LanguageCode As String = "") As String
        Get
            Dim TheShownName As String = ""
            If Me.SetOfFieldNameL(LanguageCode) = "" OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPL OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail OrElse Me.FromWhichTable = FromWhichTableEnum.WorkForcePL OrElse Me.HardColumnName = "CurrencyRatePL" Then
                TheShownName = Me.ParentNameL(LanguageCode) & " / " & Me.ShownFieldNameL(LanguageCode)
            Else
                TheShownName = Me.SetOfFieldNameL(LanguageCode) & " / " & Me.ShownFieldNameL(LanguageCode)
            End If
            Return TheShownName
        End Get
    End Property

    ''' <summary>
    ''' For DataMinutesExtended, the kind follows SumType: Sum and Val give 1, Min gives 6 and Max
    ''' gives 7. Otherwise a stored 6 or 7 is turned into 0. Other tables return the stored value.
    ''' Example: MinMaxID "Max" gives 7.
    ''' </summary>
    Public ReadOnly Property SumGroupsKind() As Integer
        Get
            If Me.FromWhichTable = FromWhichTableEnum.DataMinutesExtended Then
                Select Case Me.SumType
                    Case ESumType.Sum, ESumType.Val
                        Return 1
                    Case ESumType.Min
                        Return 6
                    Case ESumType.Max
                        Return 7
                    Case Else
                        If Me._SumGroupsKind = 6 OrElse Me._SumGroupsKind = 7 Then Return 0
                        Return Me._SumGroupsKind
                End Select
            Else
                Return Me._SumGroupsKind
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds an Excel-style string expression for the caption. Each name part goes through
    ''' GetMultiLangFormula, and the parts are joined by &amp;" / "&amp; so the slash stays literal
    ''' text. Example: ParentName "Labour" and ShownFieldName "Rate" give "Labour"&amp;" /
    ''' "&amp;"Rate". A parent name that is empty in the interface language drops the group.
    ''' </summary>
    Public ReadOnly Property ShownNameAsMultiLangFormula(Optional ByVal LanguageVariable As String = "SYS_LANG_REPORT", Optional ByVal WithProgress As Boolean = False) As String
        Get
            Dim TheShownName As String = ""
            ' The emptiness test here uses the raw SetOfFieldName, not a localised one.
            If Me.SetOfFieldName = "" OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPL OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail OrElse Me.FromWhichTable = FromWhichTableEnum.WorkForcePL OrElse Me.HardColumnName = "CurrencyRatePL" Then
                If Me.ParentNameL = "" Then
                    TheShownName = GetMultiLangFormula(Me.ShownFieldName, LanguageVariable, WithProgress) & Me.AdaptShownNameMultiLang(LanguageVariable)
                Else

                    TheShownName = GetMultiLangFormula(Me.ParentName, LanguageVariable) & "&"" / ""&" & GetMultiLangFormula(Me.ShownFieldName, LanguageVariable, WithProgress) & Me.AdaptShownNameMultiLang(LanguageVariable)
                End If
            Else
                TheShownName = GetMultiLangFormula(Me.SetOfFieldName, LanguageVariable) & "&"" / ""&" & GetMultiLangFormula(Me.ShownFieldName, LanguageVariable, WithProgress) & Me.AdaptShownNameMultiLang(LanguageVariable)
            End If
            Return TheShownName
        End Get
    End Property

    ''' <summary>
    ''' Uses the same group choice as ShownNameAsMultiLangFormula, but builds a MultilanguageString
    ''' by chaining Concat calls.
    ''' </summary>
    Public ReadOnly Property ShownNameAsMultiLanguageString() As Qdv.UserApi.MultilanguageString
        Get
            Dim ShownName As New Qdv.UserApi.MultilanguageString("")
            Dim ShownFieldName As New Qdv.UserApi.MultilanguageString(Me.ShownFieldName)
            Dim AdaptedShownFieldName = AdaptShownNameAsMultiLanguageString()
            If Me.SetOfFieldName = "" OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPL OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail OrElse Me.FromWhichTable = FromWhichTableEnum.WorkForcePL OrElse Me.HardColumnName = "CurrencyRatePL" Then
                If Me.ParentNameL = "" Then
                    ShownName = ShownFieldName.Concat(AdaptedShownFieldName)
                Else
                    ShownName = New Qdv.UserApi.MultilanguageString(Me.ParentName).Concat(" / ").Concat(ShownFieldName).Concat(AdaptedShownFieldName)
                End If
            Else
                ShownName = New Qdv.UserApi.MultilanguageString(Me.SetOfFieldName).Concat(" / ").Concat(ShownFieldName).Concat(AdaptedShownFieldName)
            End If
            Return ShownName
        End Get
    End Property

    ''' <summary>
    ''' Like ShownName, but without the slash when the chosen group is empty (just "Rate").
    ''' WithProgress passes the result through AdaptProgress, which adds either a formula wrapper or
    ''' a version label.
    ''' </summary>
    Public ReadOnly Property ShownNameNoSlash(Optional ByVal LanguageCode As String = "", Optional ByVal WithProgress As Boolean = False, Optional ByVal WithProgressAsFormula As Boolean = False) As String
        Get
            Dim TheShownName As String = ""
            If Me.SetOfFieldNameL(LanguageCode) = "" OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPL OrElse Me.FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail OrElse Me.FromWhichTable = FromWhichTableEnum.WorkForcePL OrElse Me.HardColumnName = "CurrencyRatePL" Then
                If Me.ParentNameL(LanguageCode) = "" Then
                    TheShownName = Me.ShownFieldNameL(LanguageCode)
                Else
                    TheShownName = Me.ParentNameL(LanguageCode) & " / " & Me.ShownFieldNameL(LanguageCode)
                End If
            Else
                TheShownName = Me.SetOfFieldNameL(LanguageCode) & " / " & Me.ShownFieldNameL(LanguageCode)
            End If
            If WithProgress Then
                Return Me.AdaptProgress(TheShownName, WithProgressAsFormula)
            Else
                Return TheShownName
            End If
        End Get
    End Property

    ''' <summary>
    ''' ShownName plus the currency, unit or period suffix and, for a negative ProgressLevel, the
    ''' version label.
    ''' </summary>
    Public ReadOnly Property ShownNameCur(Optional ByVal LanguageCode As String = "") As String 'Used in BoQ
        Get
            Return AdaptShownName(Me.ShownName(LanguageCode), True, False)
        End Get
    End Property

    ''' <summary>
    ''' The same suffixes applied to the slash-free caption.
    ''' </summary>
    Public ReadOnly Property ShownNameCurNoSlash(Optional ByVal LanguageCode As String = "") As String 'Used in BoQ
        Get
            Return AdaptShownName(Me.ShownNameNoSlash(LanguageCode, False, False), True)
        End Get
    End Property
    ''' <summary>
    ''' Unique values are stored only when UniqueField is set and the column has no behaviour and no
    ''' formula. With an Estimate present, forced-price columns under
    ''' HandleRepFieldsOfForcedPricesAsNative and IsQuantityRep columns are excluded too.
    ''' </summary>
    Public ReadOnly Property IsUniqueField As Boolean
        Get
            If Me.UniqueField = 0 Then Return False
            If Me.FieldBehavior <> "" Then Return False
            If Me.Formula <> "" Then Return False
            If Me.Estimate IsNot Nothing Then
                If Me.Estimate.EditingOptions.GetFlag(clEditingOptions.FL.HandleRepFieldsOfForcedPricesAsNative) AndAlso Me.Estimate.IsForcedFieldAll(Me, False) Then
                    Return False
                End If
                If Me.Estimate.IsQuantityRep(Me.ColumnId) Then Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Bit 8 of AllowEntryDef, or the HAS_REFERENCE_IN_BOQ column, sends the column to
    ''' DataBoQFreeCols; WBSOrientedReturnField depends on this.
    ''' </summary>
    Public ReadOnly Property FromWhichTableWBS As FromWhichTableEnum
        Get
            If (Me.AllowEntryDef And 8) <> 0 OrElse Me.ColumnId = "HAS_REFERENCE_IN_BOQ" Then
                Return FromWhichTableEnum.DataBoQFreeCols
            Else
                Return Me.FromWhichTable
            End If
        End Get
    End Property

    Public Function IsCurrencyField() As Boolean
        ' Either price flag marks a currency field; otherwise the result depends on whether
        ' Common's currency list contains HardColumnName.
        If Me.IsPartOfCostPerUnit = 1 OrElse Me.IsPartOfSellingPricePerUnit Then Return True
        Return Common.CurrencyFieldsContains(Me.HardColumnName)
    End Function

    Public Function IsTimeField() As Boolean
        Return Common.UnitOfTheListFieldsContains(Me.HardColumnName)
    End Function

    ''' <summary>
    ''' Suffix priority: a bracketed master currency comes first when there is one. Otherwise time
    ''' fields get a unit label, DataMinutesPL Duration gets a period label and maximum, and
    ''' StartPeriod gets the set's start date. Example: a currency field with MasterCurrency "EUR"
    ''' turns "Labour / Rate" into "Labour / Rate (EUR)".
    ''' </summary>
    Private Function AdaptShownName(ByVal Name As String, Optional WithProgress As Boolean = True, Optional WithProgressAsFormula As Boolean = False) As String
        Dim TheShownName As String = Name
        ' A currency field with an empty MasterCurrency falls through to the other branches.
        If Me.IsCurrencyField AndAlso Me.Estimate IsNot Nothing AndAlso Me.Estimate.MasterCurrency <> "" Then
            TheShownName &= " (" & Me.Estimate.MasterCurrency & ")"
        Else
            If Me.IsTimeField Then
                Select Case Me.UnitOfTheList
                    Case TimeUnits.Day
                        TheShownName &= " (" & My.Resources.Day & ")"
                    Case TimeUnits.HalfDay
                        TheShownName &= " (" & My.Resources.HalfDay & ")"
                    Case TimeUnits.Hour
                        TheShownName &= " (" & My.Resources.Hour & ")"
                    Case TimeUnits.HundredthOfHour
                        TheShownName &= " (" & My.Resources.HourHundreths & ")"
                    Case TimeUnits.Minute
                        TheShownName &= " (" & My.Resources.Minute & ")"
                    Case TimeUnits.Month
                        TheShownName &= " (" & My.Resources.Month & ")"
                    Case TimeUnits.Second
                        TheShownName &= " (" & My.Resources.Second & ")"
                    Case TimeUnits.Week
                        TheShownName &= " (" & My.Resources.Week & ")"
                    Case TimeUnits.Year
                        TheShownName &= " (" & My.Resources.Year & ")"
                End Select
            ElseIf Me.HardColumnName = "Duration" AndAlso Me.FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
                Select Case Me.Period
                    Case EPeriod.Decade
                        TheShownName &= " (" & My.Resources.PeriodDecades & ")"
                    Case EPeriod.Year
                        TheShownName &= " (" & My.Resources.PeriodYears & ")"
                    Case EPeriod.Quarter
                        TheShownName &= " (" & My.Resources.PeriodQuaters & ")"
                    Case EPeriod.Month
                        TheShownName &= " (" & My.Resources.PeriodMonths & ")"
                    Case EPeriod.Week
                        TheShownName &= " (" & My.Resources.PeriodWeeks & ")"
                    Case EPeriod.Day
                        TheShownName &= " (" & My.Resources.PeriodDays & ")"
                End Select
                If Me.Estimate IsNot Nothing Then
                    ' Reads the maximum from the set's "_InputPerUnitPeriods" column. For example,
                    ' SetOfFields "S1" looks up "S1_InputPerUnitPeriods", and a NrOfPositions of
                    ' 12 appends " Max:12".
                    TheShownName &= " Max:" & Me.Estimate.GetColumnDefinition(Me.SetOfFields & "_InputPerUnitPeriods", Estimate.View.General, False).NrOfPositions
                End If
            ElseIf Me.HardColumnName = "StartPeriod" AndAlso Me.Estimate IsNot Nothing Then
                Dim SetInfo As Estimate.SetOfFieldInfo = Me.Estimate.GetSetOfFieldInfo(Me.SetOfFields)
                ' The date is printed with the current culture's short date pattern "d".
                TheShownName &= " (" & SetInfo.StartDate.Date.ToString("d") & ")"
            End If
        End If
        ' Only negative levels are passed on, so here the formula wrapper of AdaptProgress never
        ' applies at level zero or above.
        If WithProgress AndAlso Me.ProgressLevel < 0 Then
            Return Me.AdaptProgress(TheShownName, WithProgressAsFormula)
        Else
            Return TheShownName
        End If
    End Function

    ''' <summary>
    ''' For negative levels with a formula requested, the result is ="Name" &amp; GetVersionID(-2).
    ''' Otherwise the level is mapped to a version name and appended as " (name)"; if no match is
    ''' found, the name is left as is. At level zero or above, only the ="Name" wrapper is added,
    ''' and only when a formula is requested. Without a formula, negative levels need Estimate.
    ''' </summary>
    Private Function AdaptProgress(ByVal Name As String, Optional WithProgressAsFormula As Boolean = False) As String
        Dim TheShownName As String = Name
        If Me.ProgressLevel < 0 Then
            If WithProgressAsFormula Then
                TheShownName = "=""" & TheShownName & """ & GetVersionID(" & Me.ProgressLevel & ")"
            Else
                ' Replacing "-" with "_" turns level -2 into the key "$_2", which
                ' GetExtensionsProgess maps to a database id.
                Dim KeyProgress As String = "$" & Me.ProgressLevel.ToString.Replace("-", "_")
                Dim ExtProgress As Dictionary(Of String, Integer) = Me.Estimate.GetExtensionsProgess
                If ExtProgress.ContainsKey(KeyProgress) Then
                    Dim DbId As Integer = ExtProgress(KeyProgress)
                    Dim VersionLevels As Dictionary(Of String, Integer) = Me.Estimate.GetVersionLevels
                    ' The first version name in GetVersionLevels whose id matches is used, and the
                    ' loop stops there.
                    For Each key In VersionLevels.Keys
                        If VersionLevels(key) = DbId Then
                            TheShownName &= " (" & key & ")"
                            Exit For
                        End If
                    Next
                End If
            End If
        Else
            If WithProgressAsFormula Then
                TheShownName = "=""" & TheShownName & """"
            End If
        End If
        Return TheShownName
    End Function
    ' Make a string composed of multiple ShownNames, the ShownName in the current language, and in the English, French, Spanish, Dutch, and German.

    Private Function GetMultiLangFormulaForResource(ResourceName As String, Optional LanguageVariable As String = "SYS_LANG_REPORT") As String
        ' Looks up ResourceName in the EN, FR, ES, NL and DE cultures and builds
        ' MULTILANG(variable;"{EN}text";"{FR}text";...) with Common.ListSeparator, skipping
        ' missing translations. The trailing separator is trimmed. When no translation is found, a
        ' single double-quote character is returned.
        Dim cultures As New Dictionary(Of String, CultureInfo)
        cultures.Add("EN", New CultureInfo("EN"))
        cultures.Add("FR", New CultureInfo("FR"))
        cultures.Add("ES", New CultureInfo("ES"))
        cultures.Add("NL", New CultureInfo("NL"))
        cultures.Add("DE", New CultureInfo("DE"))
        Dim Multilingstring = ""
        For Each cultureID As String In cultures.Keys
            Dim TranslationInOtherLanguage = My.Resources.ResourceManager.GetString(ResourceName, cultures(cultureID))
            If TranslationInOtherLanguage IsNot Nothing Then
                Multilingstring &= """" & "{" & cultureID & "}" & TranslationInOtherLanguage & """" & Common.ListSeparator
            End If
        Next
        If Multilingstring = "" Then
            Return """"
        Else
            Multilingstring = "MULTILANG(" & LanguageVariable & Common.ListSeparator & Multilingstring
            Multilingstring = Multilingstring.TrimEnd(Common.ListSeparator) & ")"
            Return Multilingstring
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string, so the callers append nothing to their captions.
    ''' </summary>
    Private Function AdaptShownNameMultiLang(Optional LanguageVariable As String = "SYS_LANG_REPORT") As String
        Dim TheShownName = ""
        Return TheShownName
    End Function

    ''' <summary>
    ''' Returns an empty MultilanguageString, which ShownNameAsMultiLanguageString concatenates
    ''' last.
    ''' </summary>
    Private Function AdaptShownNameAsMultiLanguageString() As Qdv.UserApi.MultilanguageString
        Dim TheShownName As New Qdv.UserApi.MultilanguageString("")
        Return TheShownName
    End Function

    ' ShownFieldName In LanguageCode
    Public ReadOnly Property ShownFieldNameL(Optional ByVal LanguageCode As String = "") As String
        Get
            ' An empty code is replaced with MyAPI's interface language, so MyAPI must be set; the
            ' name is then resolved through LocaliseUserSettingsAPI.
            If LanguageCode = "" Then LanguageCode = Me.MyAPI.CommonSettings.UserInterfaceLanguageCode
            Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(Me.ShownFieldName, LanguageCode, False)
        End Get
    End Property

    ''' <summary>
    ''' The localised field name with AdaptShownName's suffixes; the progress label is added by
    ''' default.
    ''' </summary>
    Public ReadOnly Property ShownFieldNameLCur(Optional ByVal LanguageCode As String = "", Optional ByVal WithProgress As Boolean = True, Optional ByVal WithProgressAsFormula As Boolean = False) As String
        Get
            Dim ShownName As String = Me.ShownFieldNameL(LanguageCode)
            Return AdaptShownName(ShownName, WithProgress, WithProgressAsFormula)
        End Get
    End Property

    ''' <summary>
    ''' Example with separator ";": "{EN}Cost{FR}Kost" becomes
    ''' MULTILANG(SYS_LANG_REPORT;"{EN}Cost";"{FR}Kost"), while plain "Cost" becomes "Cost" in
    ''' quotes. With WithProgress and ProgressLevel -2, " &amp; GetVersionID(-2)" is appended.
    ''' </summary>
    Private Function GetMultiLangFormula(ByVal InputString As String, Optional ByVal LanguageVariable As String = "SYS_LANG_REPORT", Optional WithProgress As Boolean = False) As String
        Dim TheShownName = InputString
        ' Any text before the first "{" is dropped.
        If TheShownName.Contains("{") Then
            TheShownName = TheShownName.Substring(TheShownName.IndexOf("{"))
            TheShownName = TheShownName.Replace("{", """" & Common.ListSeparator & """{") & """"
            ' After the replacement, the text starts with a stray quote and separator; both are
            ' trimmed so that the first language entry directly follows the variable.
            TheShownName = TheShownName.TrimStart(""""c)
            TheShownName = TheShownName.TrimStart(Common.ListSeparator)
            TheShownName = "MULTILANG(" & LanguageVariable & Common.ListSeparator & TheShownName & ")"
        Else
            TheShownName = """" & TheShownName & """"
        End If
        ' Appended outside the quotes so that GetVersionID is evaluated as part of the formula.
        If WithProgress AndAlso Me.ProgressLevel < 0 Then
            TheShownName &= " & GetVersionID(" & Me.ProgressLevel & ")"
        End If
        Return TheShownName
    End Function

    Public ReadOnly Property ShownFieldNameMultilang(Optional WithProgress As Boolean = True) As String
        Get
            ' Passes an empty language variable, so a multi-language name gives
            ' =MULTILANG(;"{EN}...") and a plain name gives ="Rate".
            Return "=" & Me.GetMultiLangFormula(Me.ShownFieldName, "", WithProgress) & Me.AdaptShownNameMultiLang
        End Get
    End Property
    Public ReadOnly Property ParentNameMultiLang() As String
        Get
            ' Uses the default language variable and never adds a version label.
            Return "=" & GetMultiLangFormula(Me.ParentName)
        End Get
    End Property

    ' Frame name in LanguageCode
    Public ReadOnly Property ParentNameL(Optional ByVal LanguageCode As String = "") As String
        Get
            If LanguageCode = "" Then LanguageCode = Me.MyAPI.CommonSettings.UserInterfaceLanguageCode
            Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(Me.ParentName, LanguageCode, False)
        End Get
    End Property

    ' Set of field name in LanguageCode
    Public ReadOnly Property SetOfFieldNameL(Optional ByVal LanguageCode As String = "") As String
        Get
            If LanguageCode = "" Then LanguageCode = Me.MyAPI.CommonSettings.UserInterfaceLanguageCode
            Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(Me.SetOfFieldName, LanguageCode, False)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 whenever a formula exists or the column comes from a ListBox; otherwise returns
    ''' the stored _AllowEntry.
    ''' </summary>
    Public ReadOnly Property AllowEntry() As Integer
        Get
            If Me.Formula <> "" OrElse Me.FromWhichTable = FromWhichTableEnum.ListBox Then Return 0
            Return Me._AllowEntry
        End Get
    End Property

    ''' <summary>
    ''' Turns AllowEntry into 0 or 1 (for example, 2 becomes 1) and also blocks OLE object columns.
    ''' </summary>
    Public ReadOnly Property AllowEntryForEditing As Integer
        Get
            If Me.AllowEntry = 0 Then
                Return 0
            ElseIf Me.FieldFormat = FieldFormat.OleObject Then
                Return 0
            Else
                Return 1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Decides whether a column's value tells articles apart when sorting. It is excluded when
    ''' flagged, when computed by a formula, when it comes from the ListBox or WBS tables, and for
    ''' the quantity, Gantt task and WBS level columns.
    ''' </summary>
    Public ReadOnly Property DifferentiatorForArticles() As Boolean
        Get
            If Me.DontTakeWhileSortingNoms = 1 Then Return False
            If Me.Formula <> "" Then
                Return False
            End If
            Select Case Me.FromWhichTable
                Case FromWhichTableEnum.ListBox, FromWhichTableEnum.WBS
                    Return False
                Case Else
                    Select Case Me.ColumnId
                        Case "Quantity", "QuantityInOptions"
                            Return False
                        Case "TaskInGantt"
                            Return False
                        Case "WBS_Level"
                            Return False
                        Case Else
                            Return True
                    End Select
            End Select
        End Get
    End Property


    ''' <summary>
    ''' True for every alias equal to Sum, since the enum gives them the same value.
    ''' </summary>
    Public ReadOnly Property NeedsSum As Boolean
        Get
            Return Me.SumType = ESumType.Sum
        End Get
    End Property

    ''' <summary>
    ''' Aliases share their base values, so SumEstimate or WeightedSum cannot be told apart from Sum
    ''' once stored, and Avg cannot be told apart from Val. For example, ESumType.Average =
    ''' ESumType.Val is True.
    ''' </summary>
    Public Enum ESumType
        NoFormula
        None
        Sum
        Formula
        Min
        Max
        Val

        SumEstimate = Sum
        NormalSum = Sum
        WeightedSum = Sum
        SpecialSum = Sum
        NonCollapsed = Sum
        Avg = Val
        Average = Val
        ValueIfEqual = Val
        Highest = Max
        Num1maxValue = Max
        Num2maxValue = Max
        ValueIfHigher = Max
        ValueIfLower = Min
    End Enum
    Public ReadOnly Property SumType As ESumType
        Get
            Select Case MinMaxID
                Case "Min"
                    Return ESumType.Min
                Case "Max"
                    Return ESumType.Max
                Case Else
                    If Me.ColumnXLFormula = "" Then Return ESumType.NoFormula
                    If Me.ColumnXLFormula.StartsWith("@") Then
                        If Me.FieldFormat = FieldFormat.Integer OrElse Me.FieldFormat = FieldFormat.DefaultDouble Then
                            Return ESumType.Sum
                        Else
                            Return ESumType.Val
                        End If
                    ElseIf Me.ColumnXLFormula.StartsWith("#") Then
                        Return ESumType.Formula
                    Else
                        Return ESumType.None
                    End If
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The getter drops the marker character and adds "=", so "#A1+B1" gives "=A1+B1", and a
    ''' formula of one character or less gives "". The setter stores the text raw, so callers must
    ''' include the marker: setting "=A1" makes SumType None, while Formula still returns "=A1".
    ''' </summary>
    Public Property Formula As String
        Get
            If Me.ColumnXLFormula IsNot Nothing AndAlso Me.ColumnXLFormula.Length > 1 Then
                Return "="c & Me.ColumnXLFormula.Substring(1)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            Me.ColumnXLFormula = value
        End Set
    End Property

    ''' <summary>
    ''' Columns with a sum, value, formula, min or max type can appear in headers and WBS; NoFormula
    ''' and None cannot.
    ''' </summary>
    Public ReadOnly Property AllowedInHeadersAndWBS() As Boolean
        Get
            Select Case Me.SumType
                Case ESumType.NoFormula, ESumType.None
                    Return False
                Case ESumType.Sum, ESumType.Formula, ESumType.Val
                    Return True
                Case ESumType.Min, ESumType.Max
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    ''' <summary>
    ''' FieldFormat is assigned before DefaultValue because the DefaultValue setter branches on it.
    ''' Other fields keep the structure defaults (Nothing strings, zeros) unless Init or InitAll is
    ''' called.
    ''' </summary>
    Public Sub New(ByVal hardColumnName As String, ByVal columnID As String, ByVal fromWhichTable As FromWhichTableEnum, ByVal shownFieldName As String, ByVal fieldFormat As FieldFormat, ByVal fieldSize As Integer, ByVal defaultValue As Object, ByVal allowEntry As Integer, MyAPI As Common)
        Me.HardColumnName = hardColumnName
        Me.ColumnId = columnID
        Me.FromWhichTable = fromWhichTable
        Me.ShownFieldName = shownFieldName
        Me.FieldFormat = fieldFormat
        Me.FieldSize = fieldSize
        Me.DefaultValue = defaultValue
        Me._AllowEntry = allowEntry
        Me.MyAPI = MyAPI
    End Sub

    ''' <summary>
    ''' Leaves ColumnId as Nothing, so ToString returns Nothing until ColumnId is assigned.
    ''' </summary>
    Public Sub New(ByVal hardColumnName As String, ByVal fieldFormat As FieldFormat, ByVal fieldSize As Integer, MyAPI As Common)
        Me.HardColumnName = hardColumnName

        Me.FieldFormat = fieldFormat
        Me.FieldSize = fieldSize
        Me.MyAPI = MyAPI
    End Sub
    Public Overrides Function ToString() As String
        Return ColumnId
    End Function
    ''' <summary>
    ''' Scans the dictionary values in order, ignores the keys, and compares ColumnId
    ''' case-insensitively. When nothing matches, FirstOrDefault returns a zeroed ColumnDefiner
    ''' whose ColumnId is Nothing, not Nothing itself, because this is a structure.
    ''' </summary>
    Public Shared Function FindColumn(varCols As System.Collections.Generic.Dictionary(Of String, ColumnDefiner), columnID As String) As ColumnDefiner
        Return varCols.Values.Where(Function(a) a.ColumnId.ToUpperInvariant = columnID.ToUpperInvariant).FirstOrDefault
    End Function


End Structure
End Namespace
