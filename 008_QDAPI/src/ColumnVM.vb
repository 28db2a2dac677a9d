' Describes one grid column: the group it belongs to, its header, field kind, default values,
' total mode, visibility and position. Group and header names are stored raw in the fields ending
' in All, and the two properties return their text for the current interface language.
Namespace QDAPI
Public Class ColumnVM
    Public RowID As Integer
    Public BelongsToID As Integer   'Id of Group/SubGroup 
    Public BelongsToAll As String   ' This is the name of Group/SubGroup Head line (the textfield of this row) 
    Public ParentColumn As String
    Public IsFreeField As Boolean = False
    Public IsIdentifier As Boolean = False
    Public Formula As String = ""
    Public Mnemonic As String
    Public FirstHeaderAll As String
    Public UseWhatEnum As UseWhat2 = UseWhat2.text
    Public DefaultValueTextField As String = ""
    Public DefaultValueNumericField As Object = 0
    Public IDToShow As Integer
    Public WhichTotalEnum As WhichTotal2 = WhichTotal2.Nothing
    Public ListBoxData As String = ""
    Public IsVisible As Boolean = True
    Public MnemonicValueOld As String
    Public ReadWrite As Integer = 1 'the same as in BoQ 
    Public FormattingAllowed As Boolean = True

    Public Position As Integer
    Public ParentBelongToId As Integer = -1

    ''' <summary>
    ''' The getter reads the interface language from the common settings on each call and returns
    ''' the localized part of BelongsToAll. The setter stores the value unchanged. FirstHeader works
    ''' the same way with FirstHeaderAll.
    ''' </summary>
    Public Property BelongsTo As String
        Get
            Dim qdvs As QDVSettingsCommon = Common.SingleAPI.CommonSettings

            Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(BelongsToAll, qdvs.UserInterfaceLanguageCode, False)
        End Get
        Set(value As String)
            BelongsToAll = value
        End Set
    End Property

    Public Property FirstHeader As String
        Get
            Dim qdvs As QDVSettingsCommon = Common.SingleAPI.CommonSettings
            Return LocaliseUserSettingsAPI.GetLocalizedStringFromMultiLanguage(FirstHeaderAll, qdvs.UserInterfaceLanguageCode, False)
        End Get
        Set(value As String)
            FirstHeaderAll = value
        End Set
    End Property

    ''' <summary>
    ''' Positions start at 2. An empty list, or one whose highest Position is 0, gives 2. Otherwise
    ''' the result is the maximum plus one, so positions 2, 5 and 3 give 6.
    ''' </summary>
    Public Shared Function GetNewLatestColumnPosition(lst As List(Of ColumnVM)) As Integer
        If lst.Count = 0 Then Return 2
        Dim maxValue = lst.Max(Function(w) w.Position)
        If maxValue = 0 Then Return 2

        Return maxValue + 1
    End Function

End Class
End Namespace
