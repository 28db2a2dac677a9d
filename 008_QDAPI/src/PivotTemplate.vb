Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO

Namespace QDAPI
''' <summary>
''' Holds one pivot setup: the per-column FieldInfo choices in SelectedFields plus two layout
''' streams. Save and Load_template write and read it as a single BinaryFormatter object graph, so
''' every type reachable from its fields must also be in TemplateBinder's Allowed list or loading
''' fails.
''' </summary>
<Serializable> Public Class PivotTemplate
    Public Version As Integer = 0
    Public MasterEstimate As String
    ''' <summary>
    ''' Keyed by ColumnId. SynchronizeWithEstimate adds, refreshes and removes entries so that the
    ''' keys follow the estimate's allowed columns.
    ''' </summary>
    Public SelectedFields As Dictionary(Of String, FieldInfo) = New Dictionary(Of String, FieldInfo) 
    ''' <summary>
    ''' Written out and read back as part of the template graph, which is why MemoryStream is in
    ''' TemplateBinder's Allowed list.
    ''' </summary>
    Public PivotLayout As MemoryStream
    Public DataLayout As MemoryStream
    Public IncludeOverhead As Boolean = False

    ''' <summary>
    ''' Writes the whole graph, both layout streams included. FileMode.Create replaces any existing
    ''' file, and the Finally closes the stream even when Serialize throws.
    ''' </summary>
    Public Sub Save(ByVal filename As String)
        Dim fs As FileStream
        fs = New FileStream(filename, FileMode.Create)
        Dim formatter As New BinaryFormatter
        Try
            formatter.Serialize(fs, Me)
        Finally
            fs.Close()
        End Try
    End Sub
    ''' <summary>
    ''' When the file does not exist, returns a fresh empty PivotTemplate, so callers cannot tell a
    ''' missing file from a new template. Open and deserialization errors are rethrown after the
    ''' stream is closed.
    ''' </summary>
    Public Shared Function Load_template(ByVal filename As String) As PivotTemplate
        Dim template As New PivotTemplate
        If IO.File.Exists(filename) Then
            Dim fs As FileStream = Nothing

            Try
                fs = New FileStream(filename, FileMode.Open, FileAccess.Read)

                Dim formatter As New BinaryFormatter
                ' Every type name in the stream passes through TemplateBinder.BindToType before
                ' anything is created.
                formatter.Binder = New TemplateBinder
                ' An allowed type other than PivotTemplate as the root object, such as a
                ' FieldInfo, gets past the binder but makes this CType throw InvalidCastException.
                template = CType(formatter.Deserialize(fs), PivotTemplate)
            Catch ex As Exception
                Throw
            Finally
                If fs IsNot Nothing Then
                    fs.Close()
                End If
            End Try
        End If
        Return template
    End Function

    ' A template file is read back only as the types that Save writes into it.
    Private Class TemplateBinder
        Inherits System.Runtime.Serialization.SerializationBinder
        ''' <summary>
        ''' Lists PivotTemplate and FieldInfo, the parts a Dictionary(Of String, FieldInfo)
        ''' serializes into (its key/value pair array and the default string comparer), and the
        ''' types of both classes' fields. A field of any new type added to either class needs its
        ''' type added here, or templates holding it stop loading.
        ''' </summary>
        Private Shared ReadOnly Allowed As Type() = {GetType(PivotTemplate), GetType(FieldInfo), GetType(Dictionary(Of String, FieldInfo)),
            GetType(KeyValuePair(Of String, FieldInfo)), GetType(KeyValuePair(Of String, FieldInfo)()), EqualityComparer(Of String).Default.GetType(),
            GetType(MemoryStream), GetType(System.Drawing.Color), GetType(Qdv.CommonApi.FieldFormat), GetType(TimeUnits), GetType(FromWhichTableEnum),
            GetType(EPeriod), GetType(Qdv.CommonApi.ColumnHalign)}

        Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
            ' Type.GetType returns Nothing for a name it cannot resolve, and IndexOf finds no
            ' Nothing in Allowed, so an unresolvable name is rejected exactly like an unlisted
            ' one.
            Dim t As Type = Type.GetType(typeName & ", " & assemblyName)
            If Array.IndexOf(Allowed, t) < 0 Then
                Throw New System.Runtime.Serialization.SerializationException(typeName)
            End If
            Return t
        End Function
    End Class


    ''' <summary>
    ''' Shared filter for both halves of SynchronizeWithEstimate. A column is refused when it is
    ''' reserved for the system, marked ColumnAllowed.No, named InternalArticleName or
    ''' ReferenceToInternalArticle, or taken from DataMinutesPLDetail; anything else passes.
    ''' </summary>
    Private Function FieldAllowed(coldef As ColumnDefiner) As Boolean
        If coldef.ReservedForSystem OrElse coldef.Allowed = ColumnAllowed.No Then
            Return False
        End If
        Select Case coldef.HardColumnName
            Case "InternalArticleName", "ReferenceToInternalArticle"
                Return False
        End Select

        Select Case coldef.FromWhichTable
            Case FromWhichTableEnum.DataMinutesPLDetail
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Aligns SelectedFields with the estimate's Nomenclatures columns: allowed columns are added
    ''' or refreshed, then entries whose column vanished or became disallowed are dropped. Existing
    ''' entries keep the user's Selected, Min, Max, Avg and Cnt choices, and keep Sum while the
    ''' field stays summable; the copied column metadata is overwritten.
    ''' </summary>
    Public Sub SynchronizeWithEstimate(ByVal estimate As Estimate, ByVal SetDefaultForAddedFields As Boolean)
        Dim coldefs As Dictionary(Of String, ColumnDefiner) = estimate.GetColumnDefinitionMap(Estimate.View.Nomenclatures, False, "")
        ' Add all field to the pivot info which are not currently in it

        For Each def As ColumnDefiner In coldefs.Values
            If FieldAllowed(def) Then
                Dim pf As New FieldInfo()
                ' FieldInfo is a class, so reusing the stored instance makes the assignments below
                ' update the dictionary entry in place without re-adding it.
                If SelectedFields.ContainsKey(def.ColumnId) Then
                    pf = SelectedFields(def.ColumnId)
                End If
                pf.FieldName = def.ColumnId
                ' Quantity and QuantityInOptions count as summable even when the definition does
                ' not ask for a sum.
                pf.IsSum = def.NeedsSum OrElse def.ColumnId = "Quantity" OrElse def.ColumnId = "QuantityInOptions"
                pf.IsTimeField = def.IsTimeField()
                pf.IsCurrencyField = def.IsCurrencyField()
                ' Every field gets the master currency, but AdaptShownName shows it only when
                ' IsCurrencyField is set.
                pf.Currency = estimate.GetMasterCurrency
                pf.TimeUnit = def.UnitOfTheList
                pf.FieldFormat = def.FieldFormat
                pf.NumberFormat = def.NumberFormat
                pf.ShownFieldName = def.ShownFieldName
                pf.SetOfFieldName = def.SetOfFieldName
                pf.ParentName = def.ParentName
                pf.FromWhichTable = def.FromWhichTable
                pf.HardColumnName = def.HardColumnName
                pf.Period = def.Period
                pf.Listbox = def.ListBox
                pf.BackColor = def.BackColor
                pf.HAlign = def.HAlign
                pf.DoNotWordWrap = def.DoNotWordWrap
                pf.PositionOfField = def.PositionOfField

                ' A field that is no longer summable loses any Sum choice carried over from an
                ' earlier template.
                If Not pf.IsSum Then
                    pf.Sum = False
                End If

                ' Defaults apply only to new entries. IsListOrKindId reads HardColumnName, Listbox
                ' and FieldName, so it must run after those are copied above. With
                ' SetDefaultForAddedFields True, a new Quantity column gets Sum and Selected, a
                ' new column whose HardColumnName is Supplier gets only Selected, and other new
                ' columns get neither; with False every new column is added unselected.
                If Not SelectedFields.ContainsKey(def.ColumnId) Then
                    If SetDefaultForAddedFields Then
                        If pf.IsSum Then
                            pf.Sum = True
                            pf.Selected = True
                        ElseIf pf.IsListOrKindId Then
                            pf.Selected = True
                        End If
                    End If
                    SelectedFields.Add(def.ColumnId, pf)
                End If
            End If
        Next
        ' Iterates over a copy, because removing from SelectedFields while enumerating its own
        ' Keys would throw InvalidOperationException.
        Dim toremove As Dictionary(Of String, FieldInfo) = New Dictionary(Of String, FieldInfo)(SelectedFields)
        For Each key As String In toremove.Keys
            ' OrElse stops coldefs(key) from being read for a key the map lacks, which would throw
            ' KeyNotFoundException.
            If Not coldefs.ContainsKey(key) OrElse Not FieldAllowed(coldefs(key)) Then
                SelectedFields.Remove(key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' One pivot column. It combines user aggregation choices, which survive synchronisation, with
    ''' display and type metadata that SynchronizeWithEstimate recopies from the column definition
    ''' on every call.
    ''' </summary>
    <Serializable> Public Class FieldInfo
        Public FieldName As String

        Public Selected As Boolean
        Public Sum As Boolean
        Public Min As Boolean
        Public Max As Boolean
        Public Avg As Boolean
        Public Cnt As Boolean
        Public FieldFormat As Qdv.CommonApi.FieldFormat
        Public NumberFormat As String
        Public IsSum As Boolean
        Public IsCurrencyField As Boolean
        Public IsTimeField As Boolean
        Public Currency As String
        Public TimeUnit As TimeUnits
        Public FromWhichTable As FromWhichTableEnum
        Public ParentName As String
        Public SetOfFieldName As String
        Public ShownFieldName As String
        Public HardColumnName As String
        Public Period As EPeriod
        Public Listbox As Integer
        Public BackColor As System.Drawing.Color
        Public HAlign As Qdv.CommonApi.ColumnHalign
        Public DoNotWordWrap As Integer
        Public PositionOfField As Integer


        ''' <summary>
        ''' True for the fixed text and kind-ID hard column names, for any Listbox above 0, or for
        ''' FieldName WBS_Item. For example, HardColumnName Unit with Listbox 0 and any other
        ''' FieldName gives False.
        ''' </summary>
        Public ReadOnly Property IsListOrKindId As Boolean
            Get
                Select Case HardColumnName
                    Case "Description", "Manufacturer", "Family", "Supplier",
                        "UserDefinedField", "Reference", "LineNumber"
                        Return True
                    Case "MaterialKindID", "TimeKindID", "PlannerKindID"
                        Return True
                    ' An empty Case Else; names not listed above fall through to the Listbox and
                    ' FieldName tests.
                    Case Else
                End Select
                If Listbox > 0 Then
                    Return True
                End If
                Select Case FieldName
                    Case "WBS_Item"
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' As the default property it is what Me(MyAPI) calls in this class. It translates the
        ''' stored ShownFieldName into the interface language from MyAPI's settings.
        ''' </summary>
        Default Public ReadOnly Property ShownFieldNameL(ByVal MyAPI As Common) As String
            Get
                Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(ShownFieldName,
                    MyAPI.CommonSettings.UserInterfaceLanguageCode, False)
            End Get
        End Property

        Public ReadOnly Property ParentNameL(ByVal MyAPI As Common) As String
            Get
                Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(ParentName,
                    MyAPI.CommonSettings.UserInterfaceLanguageCode, False)
            End Get
        End Property

        Public ReadOnly Property SetOfFieldNameL(ByVal MyAPI As Common) As String
            Get
                Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(SetOfFieldName,
                    MyAPI.CommonSettings.UserInterfaceLanguageCode, False)
            End Get
        End Property

        ''' <summary>
        ''' Prefix rule: use the set-of-fields name if there is one, but the PL tables and
        ''' CurrencyRatePL use the parent name instead, and no prefix is added when that name is
        ''' empty as well. Example: set Labour with shown name Hours from an ordinary table gives
        ''' Labour / Hours, while the same field from WorkForcePL with parent Team gives Team /
        ''' Hours. Each L property localises again on every call.
        ''' </summary>
        Public ReadOnly Property ShownNameNoSlash(ByVal MyAPI As Common) As String
            Get
                Dim ShownName As String = ""

                If SetOfFieldNameL(MyAPI) = "" OrElse
                        FromWhichTable = FromWhichTableEnum.DataMinutesPL OrElse
                        FromWhichTable = FromWhichTableEnum.DataMinutesPLDetail OrElse
                        FromWhichTable = FromWhichTableEnum.WorkForcePL OrElse
                        HardColumnName = "CurrencyRatePL" Then
                    If ParentNameL(MyAPI) = "" Then
                        ShownName = Me(MyAPI)
                    Else
                        ShownName = ParentNameL(MyAPI) & " / " & Me(MyAPI)
                    End If
                Else
                    ShownName = SetOfFieldNameL(MyAPI) & " / " & Me(MyAPI)
                End If

                Return ShownName
            End Get
        End Property

        ''' <summary>
        ''' Appends at most one bracketed suffix. The currency code comes first, then the time unit,
        ''' then the period of a DataMinutesPL Duration. A currency field with an empty Currency
        ''' falls through to the time-unit test, and an unlisted TimeUnit or Period adds nothing.
        ''' Example: Cost with Currency EUR becomes Cost (EUR).
        ''' </summary>
        Public Function AdaptShownName(ByVal Name As String) As String
            Dim ShownName As String = Name
            If IsCurrencyField AndAlso Currency <> "" Then
                ShownName += " (" & Currency & ")"
            ElseIf IsTimeField Then
                Select Case TimeUnit
                    Case TimeUnits.Day
                        ShownName += " (" & My.Resources.Day & ")"
                    Case TimeUnits.HalfDay
                        ShownName += " (" & My.Resources.HalfDay & ")"
                    Case TimeUnits.Hour
                        ShownName += " (" & My.Resources.Hour & ")"
                    Case TimeUnits.HundredthOfHour
                        ShownName += " (" & My.Resources.HourHundreths & ")"
                    Case TimeUnits.Minute
                        ShownName += " (" & My.Resources.Minute & ")"
                    Case TimeUnits.Month
                        ShownName += " (" & My.Resources.Month & ")"
                    Case TimeUnits.Second
                        ShownName += " (" & My.Resources.Second & ")"
                    Case TimeUnits.Week
                        ShownName += " (" & My.Resources.Week & ")"
                    Case TimeUnits.Year
                        ShownName += " (" & My.Resources.Year & ")"
                End Select
            ElseIf HardColumnName = "Duration" AndAlso
                FromWhichTable = FromWhichTableEnum.DataMinutesPL Then
                Select Case Period
                    Case EPeriod.Decade
                        ShownName += " (" & My.Resources.PeriodDecades & ")"
                    Case EPeriod.Year
                        ShownName += " (" & My.Resources.PeriodYears & ")"
                    Case EPeriod.Quarter
                        ShownName += " (" & My.Resources.PeriodQuaters & ")"
                    Case EPeriod.Month
                        ShownName += " (" & My.Resources.PeriodMonths & ")"
                    Case EPeriod.Week
                        ShownName += " (" & My.Resources.PeriodWeeks & ")"
                    Case EPeriod.Day
                        ShownName += " (" & My.Resources.PeriodDays & ")"
                End Select
            End If
            Return ShownName
        End Function

        Public ReadOnly Property ShownNameCurNoSlash(ByVal MyAPI As Common) As String
            Get
                Dim ShownName As String = AdaptShownName(ShownNameNoSlash(MyAPI))
                ' Removes only CR+LF pairs; a lone CR or LF stays in the name.
                Return ShownName.Replace(vbNewLine & "", "")
            End Get
        End Property
    End Class
End Class
End Namespace
