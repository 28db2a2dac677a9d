Imports System.Data.Common

Imports Qdv.CommonApi

Namespace QDAPI
Partial Public MustInherit Class QDVDatabase
#Region "Field name column definer"
    ''' <summary>
    ''' INTERNAL
    ''' 
    ''' Collection of column definer corresponding to Variables TE, MT, WF columns
    ''' </summary>
    Protected VarCols As Dictionary(Of String, ColumnDefiner)

#End Region
#Region "INTERNAL "
    ''' <summary>
    ''' INTERNAL
    ''' 
    ''' Settings for this database.
    ''' </summary>
    Private ReadOnly _settingsNumeric As New Dictionary(Of String, Double)
    ''' <summary>
    ''' Both caches are keyed by the upper-invariant variable name. LoadVariables fills them and
    ''' SetInformation keeps them in step with SettingsTable, so reads never go back to the
    ''' database.
    ''' </summary>
    Private ReadOnly _settingsText As New Dictionary(Of String, String)

    ''' <summary>
    ''' The cached information of fields (localized)
    ''' </summary>
    ''' <remarks></remarks>
    Protected daFieldNames As DbDataAdapter
    Protected cmdBuilderFieldNames As DbCommandBuilder

    ''' <summary>
    ''' KindOfBase:
    '''   PUBLIC
    '''   PRIVATE
    ''' </summary>
    ''' <remarks></remarks>
    Private _kindOfBase As String = "PRIVATE"
    ''' <summary>
    ''' Reset and set only by CheckEncryption.
    ''' </summary>
    Private _isEncrypted As Boolean = False
    Private _requestedEncryptionDll As String = ""
    Private _databaseProvider As String = ""
    Private _encryptedDbIsAllowed As Boolean = False

    Private _isManaged As Boolean
    Private _isOpenedByManager As Boolean
    ''' <summary>
    ''' Set after the first CreateQDVDbView call, so later calls drop the previous view before
    ''' creating it again.
    ''' </summary>
    Private _isViewCreated As Boolean

    ''' <summary>
    ''' do not call connection.Close()
    ''' </summary>
    ''' <remarks></remarks>
    Public PermanentlyOpen As Boolean = False
    'A reference database is not an embedded reference firm
    Public ReferenceRecognitionFlag As Boolean = True

    ''' <summary>
    ''' USED in Common class for Internals of AddOrUpdateFamilyTextForSearch
    ''' </summary>
    ''' <remarks></remarks>
    Friend DataBaseIsLocked As Boolean = False
    Friend Encrypted As Boolean = False
    Friend Key As String = ""
    Friend ManufacturerCode As String = ""
    Friend Origin As String = ""
    Friend Comment As String = ""
    Friend DateOfIssue As Date = Now
    Friend IsPublic As Boolean = False
    Friend DatabaseName As String = ""
    Friend ExpiryDate As Date = Now
    Friend TransferDate As Date = Now
    Friend FileName As String = ""
    Friend MustClose As Boolean = False
#End Region

End Class
End Namespace
