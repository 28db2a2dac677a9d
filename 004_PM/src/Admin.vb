' Backs an administration form that edits two groups of stored settings: the rule that builds
' project numbers out of four parts plus a counter, and the document parameters. The constructor
' fills the combos from the NumerationOption and NumberOption enums and from PMDesc table
' descriptions. Load then selects the current values from PMApp.PMNumber, and this must come after
' the filling because selection matches existing entries. Change handlers only enable an Apply
' button. Each Apply handler copies the values into PMApp and writes them through MasterConMgr, to
' row 1 of rules or to settings rows keyed by variable name.
Imports System.Data.Common
Imports ProMoPlus.Apps
Imports LorsaTro.Common
Imports LorsaTro.Data

Public Class Admin
    ''' <summary>
    ''' Stays False while the constructor fills the controls, so the parameter handlers ignore the
    ''' change events that filling raises. The numbering handlers don't check it, and SetNumBoxes
    ''' resets btnNumApply at its end instead.
    ''' </summary>
    Private LoadedForm As Boolean = False
    ''' <summary>
    ''' A structure with one field, so two instances with the same Name are equal under default
    ''' value equality. This is what lets SetNumBoxes select an existing entry by building a new
    ''' item from a stored name.
    ''' </summary>
    Private Structure NumerationOptionItem
        Public Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        ''' <summary>
        ''' Enum names show their resource text, and table names in PMDesc.PMtables show that
        ''' table's ShownFieldName. Any other name shows as is. Name itself is always the value
        ''' saved.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim luOption As NumerationOption
            If System.Enum.TryParse(Me.Name, luOption) Then
                Return GetResourceString(Me.Name)
            ElseIf PMDesc.PMtables.ContainsKey(Me.Name) Then
                Return PMDesc.PMtables(Me.Name).ShownFieldName
            Else
                Return Me.Name
            End If
        End Function
    End Structure

    Private Structure NumberOptionItem
        Public Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
        ''' <summary>
        ''' Only NumberOption names are translated here. Table names are not looked up.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim luOption As NumberOption
            If System.Enum.TryParse(Me.Name, luOption) Then
                Return GetResourceString(Me.Name)
            Else
                Return Me.Name
            End If
        End Function
    End Structure

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Both fillers run before LoadedForm becomes True, so only the numbering handlers react to
        ' the events they raise.
        InitNumeration()
        InitParametres()
        LoadedForm = True
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().

    End Sub

    ''' <summary>
    ''' Each of the four part combos gets the number entry at index 0, then each qualifying external
    ''' table, then enum names. CheckNumberPartsLenght treats index 0 as a part that adds no length.
    ''' </summary>
    Private Sub InitNumeration()
        Dim luOptions() As String = [Enum].GetNames(GetType(NumerationOption))
        ' remplir les quatre combos tout en ignorant la first option, numblib
        Dim luNumCombos() As System.Windows.Forms.ComboBox = {cmbPrefix, cmbNext1, cmbNext2, cmbSuffix}
        For Each lCombo As System.Windows.Forms.ComboBox In luNumCombos
            lCombo.BeginUpdate()
            With lCombo.Items
                .Clear()
                ' ajouter la zone number
                .Add(New NumerationOptionItem(NumerationOption.number.ToString))
                ' ajouter les tables externes ayant un number
                For Each lTable In PMDesc.PMtables.Values
                    ' Only external tables other than the main table are candidates.
                    If Not lTable.IsInternalTable AndAlso lTable.TableName <> PMDesc.MainTableName Then

                        ' trouver le tablename de la table externe  dans projects
                        ' Notez que PMDesc.PMTables n'est pas utilisable car  PMColumn n'implémente pas idem.PMColumn.RelatedTable
                        Dim lRelatedTableName = lTable.TableName

                        ' Looks for a main-table column that points to this table. The table is
                        ' offered only when that column has a non-empty name and the type
                        ' Combo_Array_ForeignTable_number.
                        Dim lCol = PMDesc.PMcolumns.Values.Where(Function(c) (c.TableName = PMDesc.MainTableName) AndAlso (c.RelatedTable = lRelatedTableName)).FirstOrDefault
                        If Not String.IsNullOrEmpty(lCol.ColumnName) AndAlso
                            lCol.ColumnType = PMColumnType.Combo_Array_ForeignTable_number Then
                            .Add(New NumerationOptionItem(lTable.TableName))
                        End If
                    End If
                Next
                ' compléter la liste
                ' ignorer  la first option, numblib- on commence par one
                For lu = 2 To luOptions.Count - 1
                    ' The loop starts at index 2, so the first two NumerationOption names are
                    ' never appended here.
                    .Add(New NumerationOptionItem(luOptions(lu)))
                Next
            End With
            lCombo.EndUpdate()
        Next
        ' Peupler  cmbNumber
        luOptions = [Enum].GetNames(GetType(NumberOption))
        cmbNumber.BeginUpdate()
        cmbNumber.Items.Clear()
        For lu = 0 To luOptions.Count - 1
            cmbNumber.Items.Add(New NumberOptionItem(luOptions(lu)))
        Next
        cmbNumber.EndUpdate()

        ' Peupler les Longueurs
        Dim luNumLenCombos() As System.Windows.Forms.ComboBox = {cmbPrefixLen, cmbNext1Len, cmbNext2Len, cmbSuffixLen, cmbNumberLen}

        For Each lCombo As System.Windows.Forms.ComboBox In luNumLenCombos
            With lCombo
                .BeginUpdate()
                .Items.Clear()
                ' Lengths are offered as the texts "1" to "10". Index 0 selects "1" until
                ' SetNumBoxes restores the stored lengths.
                For i = 1 To 10
                    .Items.Add(i.ToString)
                Next
                .SelectedIndex = 0
                .EndUpdate()
            End With
        Next
        ' choisir le radiobutton de StatusModify
        Select Case PMapp.GLB_StatusModify
            ' noProject maps to rbNum2, allProjects to rbNum1, and anything else to rbNum3.
            ' btnNumApply reads the buttons back the same way, with rbNum3 giving noChange.
            Case PMApplication.ModifyNumberOption.noProject
                rbNum2.Checked = True
            Case PMApplication.ModifyNumberOption.allProjects
                rbNum1.Checked = True
            Case Else
                rbNum3.Checked = True
        End Select


    End Sub

    ''' <summary>
    ''' Validates the total length, then copies each selection into PMApp.PMNumber before any
    ''' database write. A failed write therefore leaves the in-memory rule changed and the button
    ''' still enabled. Semicolons typed in the fixed texts become underscores, so "A;B" is stored as
    ''' "A_B" and SetNumBoxes' split keeps exactly four parts.
    ''' </summary>
    Private Sub btnNumApply_Click(sender As Object, e As EventArgs) Handles btnNumApply.Click
        Dim lModifyOption As PMApplication.ModifyNumberOption
        Try
            ' vérifier la présence d'une erreur de trop dans Longueur:
            If Not CheckNumberPartsLenght() Then Exit Sub

            If rbNum1.Checked = True Then lModifyOption = PMApplication.ModifyNumberOption.allProjects Else _
                If rbNum2.Checked = True Then lModifyOption = PMApplication.ModifyNumberOption.noProject Else _
                    lModifyOption = PMApplication.ModifyNumberOption.noChange

            PMApp.PMNumber.GLB_Prefix = DirectCast(cmbPrefix.SelectedItem, NumerationOptionItem).Name
            PMApp.PMNumber.GLB_Next1 = DirectCast(cmbNext1.SelectedItem, NumerationOptionItem).Name
            PMApp.PMNumber.GLB_Next2 = DirectCast(cmbNext2.SelectedItem, NumerationOptionItem).Name
            PMApp.PMNumber.GLB_Suffix = DirectCast(cmbSuffix.SelectedItem, NumerationOptionItem).Name
            PMApp.PMNumber.GLB_Number = DirectCast(cmbNumber.SelectedItem, NumberOptionItem).Name

            ' Lengths come from the combo text, which the list limits to 1 to 10.
            PMApp.PMNumber.GLB_PrefixLen = CInt(cmbPrefixLen.Text)
            PMApp.PMNumber.GLB_Next1Len = CInt(cmbNext1Len.Text)
            PMApp.PMNumber.GLB_Next2Len = CInt(cmbNext2Len.Text)
            PMApp.PMNumber.GLB_SuffixLen = CInt(cmbSuffixLen.Text)
            PMApp.PMNumber.GLB_NumberLen = CInt(cmbNumberLen.Text)

            PMApp.GLB_StatusModify = lModifyOption

            ' formatter le fixedtext: 4 strings séparés par ";"
            PMApp.PMNumber.GLB_FixedText = $"{txtFixedTextPrefix.Text.Replace(";", "_")};" &
                $"{txtFixedTextNext1.Text.Replace(";", "_")};" &
                $"{txtFixedTextNext2.Text.Replace(";", "_")};" &
                $"{txtFixedTextSuffix.Text.Replace(";", "_")}"

            'insérer dans ou actualiser la table 1 de rules, ainsi que statusmodify
            Using lMasterconnectionMgr = MasterConMgr
                ' Using disposes MasterConMgr at the end. UpdateSettings below relies on this
                ' connection still being open.
                lMasterconnectionMgr.OpenConnection()
                Using lCommand = MasterConMgr.CreateCommand("SELECT internalindex FROM rules WHERE internalindex = 1")
                    Dim lRowExists As Boolean
                    ' The reader is closed before the same command is reused for the write.
                    Using lReader = lCommand.ExecuteReader
                        lRowExists = lReader.Read
                    End Using
                        ' Row 1 is updated when present and inserted otherwise, with the same
                        ' parameter set either way.
                        If lRowExists Then
                            lCommand.CommandText = "UPDATE rules SET prefix = ?prefix, firstnext = ?firstnext, suffix = ?suffix, " &
                                "secondnext = ?secondnext, number=?number, longprefix = ?longprefix, " &
                                "longfirstnext = ?longfirstnext, longsuffix = ?longsuffix, " &
                                "longsecondnext = ?longsecondnext, longnumber = ?longnumber, " &
                                "fixedtext = ?fixedtext WHERE internalindex = ?internalindex"
                        Else
                            lCommand.CommandText = "INSERT INTO rules (internalindex, prefix, firstnext, suffix, " &
                                "secondnext, number, longprefix, longfirstnext, longsuffix, longsecondnext, longnumber, " &
                                "fixedtext) VALUES (?internalindex,?prefix,?firstnext,?suffix,?secondnext,?number,?longprefix,?longfirstnext,?longsuffix,?longsecondnext,?longnumber,?fixedtext)"
                        End If
                    ' Parameters are added only after CommandText is chosen. Both statements name
                    ' the same parameters.
                    CommandAddParameter(lCommand, "?internalindex", 1)
                    CommandAddParameter(lCommand, "?prefix", PMApp.PMNumber.GLB_Prefix)
                    CommandAddParameter(lCommand, "?firstnext", PMApp.PMNumber.GLB_Next1)
                    CommandAddParameter(lCommand, "?secondnext", PMApp.PMNumber.GLB_Next2)
                    CommandAddParameter(lCommand, "?suffix", PMApp.PMNumber.GLB_Suffix)
                    CommandAddParameter(lCommand, "?number", PMApp.PMNumber.GLB_Number)
                    CommandAddParameter(lCommand, "?longprefix", PMApp.PMNumber.GLB_PrefixLen)
                    CommandAddParameter(lCommand, "?longfirstnext", PMApp.PMNumber.GLB_Next1Len)
                    CommandAddParameter(lCommand, "?longsecondnext", PMApp.PMNumber.GLB_Next2Len)
                    CommandAddParameter(lCommand, "?longsuffix", PMApp.PMNumber.GLB_SuffixLen)
                    CommandAddParameter(lCommand, "?longnumber", PMApp.PMNumber.GLB_NumberLen)
                    CommandAddParameter(lCommand, "?fixedtext", PMApp.PMNumber.GLB_FixedText)
                    lCommand.ExecuteNonQuery()
                    ' The status option is stored as a numeric value with empty text.
                    UpdateSettings("STATUSMODIFY", lModifyOption, "")
                End Using
            End Using
            ' Disabled only once the rule and the status are both written.
            btnNumApply.Enabled = False
        Catch ex As Exception
            MsgBox(My.Resources.ImpossibleDAppliquerLesRcglesDeNumerotation & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical,
                   My.Resources.ModificationImpossible)
        End Try
    End Sub

    Private Sub cmbNumber_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbNumber.SelectedIndexChanged
        btnNumApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Enables the free-text box only when stringlib is chosen, and the matching length combo only
    ''' when it isn't. For example, stringlib in cmbNext1 enables txtFixedTextNext1 and disables
    ''' cmbNext1Len.
    ''' </summary>
    Private Sub numberoCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPrefix.SelectedIndexChanged,
         cmbNext1.SelectedIndexChanged, cmbNext2.SelectedIndexChanged, cmbSuffix.SelectedIndexChanged
        Try

            btnNumApply.Enabled = True
            ' le texte libre n'est acceptable que si numblib est le choix de l'utilisateur
            Dim lCombo As System.Windows.Forms.ComboBox = DirectCast(sender, System.Windows.Forms.ComboBox)
            Dim lFixedTextBox As TextBox = Nothing
            Dim lLenghtCombo As ComboBox = Nothing
            ' Select Case True matches the sender by reference to find its text box and length
            ' combo.
            Select Case True
                Case lCombo Is cmbPrefix
                    lFixedTextBox = txtFixedTextPrefix
                    lLenghtCombo = cmbPrefixLen
                Case lCombo Is cmbNext1
                    lFixedTextBox = txtFixedTextNext1
                    lLenghtCombo = cmbNext1Len
                Case lCombo Is cmbNext2
                    lFixedTextBox = txtFixedTextNext2
                    lLenghtCombo = cmbNext2Len
                Case lCombo Is cmbSuffix
                    lFixedTextBox = txtFixedTextSuffix
                    lLenghtCombo = cmbSuffixLen
            End Select
            lFixedTextBox.Enabled = DirectCast(lCombo.SelectedItem, NumerationOptionItem).Name = NumerationOption.stringlib.ToString
            lLenghtCombo.Enabled = Not (lFixedTextBox.Enabled)
        Catch ex As Exception
            HandleGeneralError(ex, True, "")
        End Try
    End Sub

    Private Sub numberoLenght_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPrefixLen.SelectedIndexChanged,
       cmbNext1Len.SelectedIndexChanged, cmbNext2Len.SelectedIndexChanged, cmbSuffixLen.SelectedIndexChanged, cmbNumberLen.SelectedIndexChanged
        btnNumApply.Enabled = True
    End Sub

    Private Sub txtFixedText_TextChanged(sender As Object, e As EventArgs) Handles txtFixedTextPrefix.TextChanged,
            txtFixedTextNext1.TextChanged, txtFixedTextNext2.TextChanged, txtFixedTextSuffix.TextChanged
        btnNumApply.Enabled = True
    End Sub

    Private Sub rbNum_CheckedChanged(sender As Object, e As EventArgs) Handles rbNum1.CheckedChanged, rbNum2.CheckedChanged, rbNum3.CheckedChanged
        btnNumApply.Enabled = True
    End Sub

    Private Sub SetNumBoxes()
        ' A new item equals an existing entry with the same Name. A stored name not in the list
        ' leaves SelectedItem empty, which the loop below handles.
        cmbPrefix.SelectedItem = New NumerationOptionItem(PMApp.PMNumber.GLB_Prefix)
        cmbNext1.SelectedItem = New NumerationOptionItem(PMApp.PMNumber.GLB_Next1)
        cmbNext2.SelectedItem = New NumerationOptionItem(PMApp.PMNumber.GLB_Next2)
        cmbSuffix.SelectedItem = New NumerationOptionItem(PMApp.PMNumber.GLB_Suffix)
        cmbNumber.SelectedItem = New NumberOptionItem(PMApp.PMNumber.GLB_Number)

        ' The format "0" turns 3 into "3", which matches the entry "3" among "1" to "10".
        cmbPrefixLen.Text = Format(PMApp.PMNumber.GLB_PrefixLen, "0")
        cmbNext1Len.Text = Format(PMApp.PMNumber.GLB_Next1Len, "0")
        cmbNext2Len.Text = Format(PMApp.PMNumber.GLB_Next2Len, "0")
        cmbSuffixLen.Text = Format(PMApp.PMNumber.GLB_SuffixLen, "0")
        cmbNumberLen.Text = Format(PMApp.PMNumber.GLB_NumberLen, "0")

        Dim luParts() As String = PMApp.PMNumber.GLB_FixedText.Split(";"c)
        ' With fewer than four parts the text boxes keep their current text.
        If luParts.Length > 3 Then
            txtFixedTextPrefix.Text = luParts(0)
            txtFixedTextNext1.Text = luParts(1)
            txtFixedTextNext2.Text = luParts(2)
            txtFixedTextSuffix.Text = luParts(3)
        End If
        ' provoquer SelectedIndexChanged correctement
        Dim luCombos() As System.Windows.Forms.ComboBox = {cmbPrefix, cmbNext1, cmbNext2, cmbSuffix, cmbNumber}
        For Each lCombo In luCombos
            ' A stored name with no matching entry leaves the combo empty. Falling back to the
            ' number entry (the first entry for the counter combo) gives each combo a selection
            ' and runs its change handler.
            If lCombo.SelectedItem Is Nothing Then
                If lCombo Is cmbNumber Then
                    lCombo.SelectedIndex = 0
                Else
                    lCombo.SelectedItem = New NumerationOptionItem(NumerationOption.number.ToString)
                End If
            End If
        Next
        ' The assignments above raise change events that enable the button, so it is reset to show
        ' nothing pending.
        btnNumApply.Enabled = False
    End Sub
    ''' <summary>
    ''' GLB_LinksOrDocuments 1 checks links, 2 checks documents, and any other value checks both.
    ''' Extensions are joined with ";" for editing.
    ''' </summary>
    Private Sub InitParametres()
        ' GLB_LinksOrDocuments
        Select Case PMApp.GLB_LinksOrDocuments
            Case 1
                rbParamLien.Checked = True
            Case 2
                rbParamDoc.Checked = True
            Case Else
                rbParamLienDoc.Checked = True
        End Select
        ' Max Zip fileSIze
        ' ALLOWED EXTENSIONS
        txtAllowedExtensions.Text = String.Join(";", PMApp.GLB_DOC_ALLOWED_EXTENSIONS)
        ' A NumericUpDown throws if the value lies outside its Minimum and Maximum.
        nupMaxFileSize.Value = PMApp.GLB_DOC_MAX_ZIP_FILESIZE
    End Sub

    Private Sub rbParam_CheckedChanged(sender As Object, e As EventArgs) Handles rbParamLien.CheckedChanged, rbParamDoc.CheckedChanged, rbParamLienDoc.CheckedChanged
        If Not LoadedForm Then Exit Sub
        btnParamApply.Enabled = True
    End Sub

    ''' <summary>
    ''' Maps the radios to 1, 2 or 0, the same mapping InitParametres reads. It writes the three
    ''' settings first and updates PMApp only after all writes succeed.
    ''' </summary>
    Private Sub btnParamApply_Click(sender As Object, e As EventArgs) Handles btnParamApply.Click
        Try
            Dim lWorkKey As Integer
            If rbParamLien.Checked Then
                lWorkKey = 1
            ElseIf rbParamDoc.Checked Then
                lWorkKey = 2
            Else
                lWorkKey = 0
            End If
            ' nettoyer le texte  des allowedextensions
            txtAllowedExtensions.Text = txtAllowedExtensions.Text.Replace(",", ";")

            Using lConMgr = MasterConMgr
                lConMgr.OpenConnection()
                ' DOCSORLINKS
                UpdateSettings("DOCSORLINKS", lWorkKey, "")

                ' DOC_ALLOWED_EXTENSIONS

                UpdateSettings("DOC_ALLOWED_EXTENSIONS", 0, txtAllowedExtensions.Text)

                ' DOC_MAX_ZIP_FILESIZE
                UpdateSettings("DOC_MAX_ZIP_FILESIZE", CDbl(nupMaxFileSize.Value), "")


            End Using
            With PMApp
                .GLB_LinksOrDocuments = lWorkKey
                .GLB_DOC_ALLOWED_EXTENSIONS = txtAllowedExtensions.Text.Split(";"c)
                ' CInt rounds the decimal value of the NumericUpDown.
                .GLB_DOC_MAX_ZIP_FILESIZE = CInt(nupMaxFileSize.Value)
                btnParamApply.Enabled = False
            End With
        Catch ex As Exception
            MsgBox(My.Resources.ImpossibleDAppliquerLesModifications & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, My.Resources.ModificationImpossible)

        End Try
    End Sub

    ''' <summary>
    ''' Upsert keyed by variable name. Numeric settings pass empty text and text settings pass 0.
    ''' The caller must already have opened the MasterConMgr connection.
    ''' </summary>
    Private Sub UpdateSettings(variableName As String, variableValue As Double, variableText As String)
        ' No row for the name yields Nothing, which selects the INSERT below.
        Dim lId = MasterConMgr.GetScalarValue($"SELECT id FROM settings WHERE variablename = {DataUtility.SQLString(variableName)}", Nothing)

        Using Command = MasterConMgr.CreateCommand(If(lId Is Nothing,
                                                         "INSERT INTO settings (variablename, variablevalue, variabletext) VALUES (?variablename,?variablevalue,?variabletext)",
                                                         "UPDATE settings SET variablevalue = ?variablevalue, variabletext = ?variabletext WHERE variablename = ?variablename"))
            CommandAddParameter(Command, "?variablename", variableName)
            CommandAddParameter(Command, "?variablevalue", variableValue)
            CommandAddParameter(Command, "?variabletext", variableText)
            Command.ExecuteNonQuery()
        End Using

    End Sub

    Private Sub txtExtensions_TextChanged(sender As Object, e As EventArgs) Handles txtAllowedExtensions.TextChanged
        If Not LoadedForm Then Exit Sub
        btnParamApply.Enabled = True
    End Sub

    Private Sub nupMaxFileSize_ValueChanged(sender As Object, e As EventArgs) Handles nupMaxFileSize.ValueChanged
        If Not LoadedForm Then Exit Sub
        btnParamApply.Enabled = True
    End Sub

    Private Sub Admin_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Runs after the constructor has filled every combo, so stored names can match existing
        ' entries.
        SetNumBoxes()
    End Sub

    ''' <summary>
    ''' Vérifie si la longueur actuelle de PMNumber.
    ''' </summary>
    ''' <returns>True si longueur acceptable, false sinon</returns>
    Private Function CheckNumberPartsLenght() As Boolean
        ' calculer la somme des longueurs ainsi que le nombre d'options choisies
        Dim luFieldSizeDef As Integer
        Dim luChosenFields As Integer

        ' The five length combos pair by position with the five option combos.
        Dim luLenghtCombos() As System.Windows.Forms.ComboBox = {cmbPrefixLen, cmbNext1Len, cmbNext2Len, cmbSuffixLen, cmbNumberLen}
        Dim luOptCombos() As System.Windows.Forms.ComboBox = {cmbPrefix, cmbNext1, cmbNext2, cmbSuffix, cmbNumber}

        For lu = 0 To luLenghtCombos.Length - 1
            ' A part counts only when its option is not at index 0. The counter length is always
            ' counted because position 4 pairs cmbNumberLen with cmbNumber.
            If luOptCombos(lu).SelectedIndex <> 0 OrElse luLenghtCombos(lu) Is cmbNumberLen Then
                luFieldSizeDef += CInt(luLenghtCombos(lu).Text)
                luChosenFields += 1
            End If
        Next
        ' Adds one per gap between counted parts. For example, prefix 3, suffix 2 and counter 5
        ' give 10 + 3 − 1 = 12, checked against the size of projects.number.
        If (luFieldSizeDef + luChosenFields - 1) > PMDesc.PMInternalColumns("projects.number").FieldSize Then

            MessageBox.Show(String.Format(My.Resources.SumOfNumberLenghtsParts, luFieldSizeDef, luChosenFields - 1, PMDesc.PMInternalColumns("projects.number").FieldSize),
                            "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        Else
            Return True
        End If
    End Function


End Class
