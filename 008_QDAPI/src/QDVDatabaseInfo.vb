' Describes one published article or set database and resolves where it lives, whether it can be
' reached and what defaults it carries. The constructor fixes the normalized names, a per-instance
' view name and the path object. Exists then checks either the remote QDVPublishedDatabases table
' or the local file system. Load fills the ID, condition, defaults and tree ID from that table,
' and the DefaultValues setter splits the stored defaults into per-column values. Both Exists and
' Load go through the lazily created ConnectionManager.
Imports System.Data.Common
Imports System.IO
Imports LorsaTro.Common

Namespace QDAPI
Public Class QDVDatabaseInfo
  Public Property ID As Integer = -1
  Public Property FullName As String
  Public Property QDVDatabaseType As DatabaseType
  Public Property Name As String
  Public Property PathNo As Integer
  Public Property Condition As String
  Public Property DefaultDescription As String = ""
  Public Property DefaultReference As String = "New article..."
  Public Property DefaultFamily As String = ""
  Public Property DefaultUserDefinedField As String = ""
  Public Property DefaultManufacturer As String = ""
  Public Property ViewName As String
  Public Property ReadViewName As String
  Public Property TreeID As Integer = -1
  Public Property RebatesManufacturerCode As String
  ''' <summary>
  ''' Filled only by the DefaultValues setter, keyed by column name, and cleared each time a
  ''' non-empty value is assigned.
  ''' </summary>
  Public DefaultColumnValues As New Dictionary(Of String, String)
  Public QdvDbPath As QdvDatabasePath

  Public Property Description As String
  Public Property ReadOnlyCheckTableName As String
  Public Property ReadOnlyCheckColumnName As String

  Friend Sub New(fullName As String, qdvDatabaseType As Common.DatabaseType, name As String, pathNo As Integer, desc As String, Optional rebatesManCode As String = Nothing)
    Me.FullName = fullName
    Me.QDVDatabaseType = qdvDatabaseType
    Me.Name = name
    Me.PathNo = pathNo

    ' Dashes are replaced so the GUID can be part of an identifier, which gives each instance its
    ' own view name.
    Dim uniqueId As String = System.Guid.NewGuid.ToString.Replace("-", "_")
    If qdvDatabaseType = Common.DatabaseType.ArticleDatabase Then
      Me.ViewName = "ArticlesView" & uniqueId
      ' The extension is appended only when the lowercased name lacks it, so passing "Pumps" or a
      ' name already ending in the extension gives the same result.
      If Not Me.FullName.ToLower.EndsWith(Common.ArticleDatabaseExtension) Then _
        Me.FullName &= Common.ArticleDatabaseExtension
      If Not Me.Name.ToLower.EndsWith(Common.ArticleDatabaseExtension) Then _
        Me.Name &= Common.ArticleDatabaseExtension
      Me.ReadOnlyCheckTableName = "SettingsTable"
      Me.ReadOnlyCheckColumnName = "VariableName"
    ElseIf qdvDatabaseType = Common.DatabaseType.SetDatabase Then
      Me.ViewName = "GroupsView" & uniqueId
      If Not Me.FullName.ToLower.EndsWith(Common.SetDatabaseExtension) Then Me.FullName &= Common.SetDatabaseExtension
      If Not Me.Name.ToLower.EndsWith(Common.SetDatabaseExtension) Then Me.Name &= Common.SetDatabaseExtension
      Me.ReadOnlyCheckTableName = "SettingsTable"
      Me.ReadOnlyCheckColumnName = "VariableName"
    End If
    ' This tests the fullName argument as passed, not the normalized property. The first 30
    ' characters are kept, dropping most of the GUID suffix.
    If fullName.StartsWith("OracleServer") Then
      Me.ViewName = Me.ViewName.Substring(0, 30)
    End If
    Me.ReadViewName = Me.ViewName

    Me.QdvDbPath = New QdvDatabasePath(pathNo, Me.FullName)
    ' A remote path takes the manufacturer code passed by the caller, while a local one uses the
    ' path's short name. Load may later overwrite this for article databases.
    Me.RebatesManufacturerCode = If(QdvDatabasePath.IsRemotePath(QdvDbPath.FullPath),
                                    rebatesManCode,
                                    QdvDbPath.ShortName)

    ' Falls back to the name argument before any extension is appended.
    Me.Description = If(desc = "", name, desc)
  End Sub

  Public ReadOnly Property ConnectionManager As LorsaTro.Data.ConnectionManager
    Get
      ' The manager is created once per instance. The read-only check names are copied onto it on
      ' every access.
      If _conMgr Is Nothing Then _conMgr = Common.GetConnectionManager(Me.FullName, "")
      _conMgr.ReadOnlyCheckTableName = Me.ReadOnlyCheckTableName
      _conMgr.ReadOnlyCheckColumnName = Me.ReadOnlyCheckColumnName
      Return _conMgr
    End Get
  End Property
  Dim _conMgr As LorsaTro.Data.ConnectionManager

  Private _isLoaded As Boolean
  Public Sub Load()
    If _isLoaded Then Return
    ' A missing database fails here with the friendly path name, before any connection is opened.
    If Not Exists() Then Throw New QdvDatabaseNotAccessible(QdvDbPath.FriendlyName)

    ' File databases and wildcard names are not looked up in the table. They get ID 1, and
    ' _isLoaded stays False, so later calls run Exists again.
    If ConnectionManager.IsFileDatabase OrElse Name.StartsWith("*.") Then
      Me.ID = 1
      Return
    End If

    Try

      Using connMgr As LorsaTro.Data.ConnectionManager = ConnectionManager
        connMgr.OpenConnection()
        ' Article databases also select RebatesManufacturerCode and description, which puts them
        ' at ordinals 4 and 5 in the read below.
        Using dbCom As DbCommand = connMgr.CreateCommand(String.Format("SELECT id, condition, DefaultValues, TreeID{0} FROM QDVPublishedDatabases WHERE name = @name",
                                                                        If(QDVDatabaseType = Common.DatabaseType.ArticleDatabase, ", RebatesManufacturerCode, description", "")))
          ' Rows are stored without the extension, so only the file-name part is matched.
          connMgr.AddParameter(dbCom, "@name", DbType.String, System.IO.Path.GetFileNameWithoutExtension(Name))
          Using dbReader As DbDataReader = dbCom.ExecuteReader
            If dbReader.Read Then
              Me.ID = dbReader.GetInt32(0)
              Me.Condition = dbReader.GetString(1)
              Me.DefaultValues = If(dbReader.IsDBNull(2), "", dbReader.GetString(2))
              Me.TreeID = If(dbReader.IsDBNull(3), -1, dbReader.GetInt32(3))
              If QDVDatabaseType = Common.DatabaseType.ArticleDatabase Then
                Me.RebatesManufacturerCode = dbReader.GetString(4)
                ' An empty description in the table keeps the one set by the constructor.
                If dbReader.GetString(5) <> "" Then Me.Description = dbReader.GetString(5)
              End If
            Else
              Throw New QdvDatabaseNotAccessible(Me.FullName)
            End If
          End Using
        End Using
      End Using
      _isLoaded = True
    Catch ex As Exception
      ' Every failure, including a missing row, is rethrown as QdvDatabaseNotAccessible carrying
      ' the friendly name. _isLoaded stays False so a later call retries.
      Throw New QdvDatabaseNotAccessible(QdvDbPath.FriendlyName)
    End Try
  End Sub

  Public Shared Function Exists(dbPath As String, fileName As String) As Boolean
    ' Builds a throwaway instance with path number 0 only to run the instance check.
    Return QDVDatabaseList.CreateDatabaseInfo(0, dbPath, fileName).Exists
  End Function

  Public Function Exists() As Boolean
    Try
      If QdvDatabasePath.IsRemotePath(FullName) Then
        Using connMgr As LorsaTro.Data.ConnectionManager = ConnectionManager
          connMgr.OpenConnection()
          ' For wildcard names on a remote path, a successful connection is enough.
          If Name.StartsWith("*.") Then Return True
          Using dbCom As DbCommand = connMgr.CreateCommand("SELECT condition, id, DefaultValues, TreeID FROM QDVPublishedDatabases WHERE name = @name AND dbtype = @dbtype")
            ' Drops the last four characters, such as a dot plus a three-letter extension, to
            ' match the stored name. The database type must match too.
            connMgr.AddParameter(dbCom, "@name", DbType.String, Name.Substring(0, Name.Length - 4))
            connMgr.AddParameter(dbCom, "@dbtype", DbType.Int32, Me.QDVDatabaseType)
            Using dbReader As DbDataReader = dbCom.ExecuteReader
              ' True when at least one matching row exists.
              Return dbReader.Read
            End Using
          End Using
        End Using
      End If
      ' A local wildcard name only requires its directory to exist.
      If Name.StartsWith("*.") Then
        Return Directory.Exists(Path.GetDirectoryName(FullName))
      Else
        Return File.Exists(FullName)
      End If
    Catch
      ' Connection or query errors count as "does not exist" rather than propagating.
      Return False
    End Try
  End Function

  Public Property DefaultValues As String
    Get
      Return _defaultValues
    End Get
    Set(value As String)
      _defaultValues = value
      If Not String.IsNullOrEmpty(value) Then
        ' The expected format is "Key=Value;Key=Value", e.g. "Family=Pumps;Reference=P-100". An
        ' entry without "=" (including an empty one after a trailing ";") throws. A repeated key
        ' within the value throws; setting this again replaces the earlier entries. Text after a
        ' second "=" is lost.
        DefaultColumnValues.Clear()
        Dim tmp As String() = value.Split(New Char() {";"})
        For Each s As String In tmp
          Dim sTmp As String() = s.Split(New Char() {"="})
          DefaultColumnValues.Add(sTmp(0), sTmp(1))
        Next
        If DefaultColumnValues.ContainsKey("Description") Then DefaultDescription = DefaultColumnValues("Description")
        If DefaultColumnValues.ContainsKey("Reference") Then DefaultReference = DefaultColumnValues("Reference")
        If DefaultColumnValues.ContainsKey("Family") Then DefaultFamily = DefaultColumnValues("Family")
        If DefaultColumnValues.ContainsKey("UserDefinedField") Then DefaultUserDefinedField = DefaultColumnValues("UserDefinedField")
        If DefaultColumnValues.ContainsKey("Manufacturer") Then DefaultManufacturer = DefaultColumnValues("Manufacturer")
      End If
    End Set
  End Property
  Dim _defaultValues As String

  ''' <summary>
  ''' This fixed tick count marks the date as never set. Both properties below compare against it.
  ''' </summary>
  Private _dbDate As DateTime = New DateTime(599266080000000000)
  ''' <summary>
  ''' La date de la base donnée (enregistrée dans la base ou extraite du nom fichier).
  ''' </summary>
  Public Property DatabaseDate As DateTime
    Get
      ' Until a date is assigned, the date is derived from the file name.
      If _dbDate = New DateTime(599266080000000000) Then
        Return QdvDbPath.DateFromFileName
      End If
      Return _dbDate
    End Get
    Set(value As DateTime)
      _dbDate = value
    End Set
  End Property

  Public ReadOnly Property DatabaseVersion As Integer
    Get
      ' An explicitly set date always gives version 1. Otherwise the version is read from the file
      ' name.
      If _dbDate <> New DateTime(599266080000000000) Then Return 1
      Return QdvDbPath.VersionFromFileName
    End Get
  End Property

End Class
End Namespace
