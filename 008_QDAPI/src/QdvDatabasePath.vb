' Parses a database location string into its parts and identifies local files whose names carry a
' date and version stamp. A location is either a local file path or a remote descriptor of
' semicolon-separated fields that begins with a provider prefix. Both constructors run
' ParseDatabaseName to derive ShortName, DateFromFileName and VersionFromFileName from the
' database name. The shared functions scan a folder, build one instance per file and compare the
' parsed versions to list superseded copies.
Imports System.IO

#Region "Imports"

Imports LorsaTro.Common

#End Region

Namespace QDAPI

#Region "Classes"

#Region "QdvDatabasePath"

  ''' <summary>
  ''' A parsed database location; FullPath keeps the string as given, and the other properties are
  ''' derived from it or from the constructor arguments.
  ''' </summary>
  Public Class QdvDatabasePath

    Public Property PathNo() As Integer
    Public Property FullPath() As String
    Public Property RemotePath() As Boolean
    Public Property ProviderName() As String
    Public Property FriendlyName() As String
    Public Property Name() As String
    Public Property Server() As String
    Public Property Proxy() As String
    Public Property Database() As String
    Public Property UserName() As String
    Public Property Psw() As String
    Public Property WindowsAuthentication() As Boolean
    Public Property DateFromFileName() As Date
    Public Property VersionFromFileName() As Integer
    Public Property ShortName() As String

    Public Sub New(pathNo As Integer, ByVal fullDbPath As String)

      Me.PathNo = pathNo
      ' FullPath keeps any <...> placeholders; only the local copy used for parsing is expanded.
      Me.FullPath = fullDbPath
      
      ' Placeholders are expanded before parsing only when both angle brackets appear in the
      ' string.
      If fullDbPath.Contains("<") AndAlso fullDbPath.Contains(">") Then fullDbPath = CommonUtility.AdaptPathWithUserNameAndOtherStuff(fullDbPath)
      If QdvDatabasePath.IsRemotePath(fullDbPath) Then

        ' Remote layout is provider;server;database;user;password;auth\name with an optional proxy
        ' field. For "ProviderRemoteDatabaseServer;srv;db;;;True\Main.db" this gives Server "srv",
        ' Database "db", Name "Main.db", authentication True and FriendlyName "srv\db\Main.db".
        Dim parts As String() = fullDbPath.Split(";"c)
        Dim sProxy = ""
        ' A seventh field counts as the proxy only if it is not a lone backslash and does not end
        ' in "grp"; any backslashes are removed from it.
        If parts.Length > 6 AndAlso parts(6) <> "\" AndAlso Not parts(6).EndsWith("grp") Then sProxy = parts(6).Replace("\", "")

        Dim btmp As String() = parts(5).Split("\"c)

        Me.RemotePath = True
        Me.ProviderName = parts(0)
        Me.Server = parts(1)
        Me.Proxy = sProxy
        Me.Database = parts(2)
        Me.Name = btmp(1)
        Me.UserName = parts(3)
        Me.Psw = parts(4)
        ' btmp(0) is the text before the backslash, such as "True", and it is converted implicitly
        ' to Boolean.
        Me.WindowsAuthentication = btmp(0)

        If Me.ProviderName = "OracleServer" Then

          ' For Oracle, the friendly name shows the user in parentheses in place of the database
          ' name.
          Me.FriendlyName = String.Format("{0}\{1} ({2})", Me.Server, Me.Database, Me.UserName)

        Else

          Me.FriendlyName = String.Format("{0}\{1}\{2}", Me.Server, Me.Database, Me.Name)

        End If

      Else

        Me.RemotePath = False
        Me.ProviderName = ""
        Me.Server = ""
        Me.Database = Path.GetFileName(fullDbPath)
        Me.Name = Me.Database
        Me.UserName = ""
        Me.Psw = ""
        Me.WindowsAuthentication = False
        Me.FriendlyName = fullDbPath

      End If
      
      ParseDatabaseName(Me.Name)

    End Sub
    
    ''' <summary>
    ''' Builds a remote descriptor from its parts in the same layout that the first constructor
    ''' parses; PathNo -1 marks an instance not created from a numbered path.
    ''' </summary>
    Public Sub New(ByVal providerName As String, _
                   ByVal serverName As String, _
                   ByVal databaseName As String, _
                   ByVal userName As String, _
                   ByVal password As String, _
                   ByVal windowsAuth As Boolean, _
                   ByVal name As String, _
                   ByVal proxy As String)
                   
      Me.PathNo = -1
      ' With Windows authentication, the user and password are left out of FullPath but still
      ' stored in the UserName and Psw properties. The proxy is appended only for the remote
      ' service provider.
      Me.FullPath = String.Format("{0};{1};{2};{3};{4};{5}\{6}{7}", _
                                  providerName, _
                                  serverName, _
                                  databaseName, _
                                  If(windowsAuth, "", userName), _
                                  If(windowsAuth, "", password), _
                                  windowsAuth, _
                                  name, _
                                  If(providerName = Common.RemoteDatabaseServiceProviderName, ";" + proxy, ""))
      Me.RemotePath = QdvDatabasePath.IsRemotePath(Me.FullPath)
      Me.ProviderName = providerName
      Me.Server = serverName
      Me.Proxy = proxy
      Me.Database = databaseName
      Me.Name = name
      Me.UserName = userName
      Me.Psw = password
      Me.WindowsAuthentication = windowsAuth
      Me.FriendlyName = String.Format("{0}\{1}\{2}", Me.Server, Me.Database, name)
      ParseDatabaseName(name)
      
    End Sub
    
    Public Shared Function IsRemotePath(ByVal fullDbPath As String) As Boolean
      ' In VB, a Nothing string compares equal to "", so Nothing also returns False here.
      If fullDbPath = "" Then Return False
      Return fullDbPath.StartsWith("ProviderRemoteDatabaseServer;") OrElse fullDbPath.StartsWith("ProviderRemoteDatabaseService;")
    End Function

    ''' <summary>
    ''' Recognises names such as "Base [yyyy.mm.dd - nnnnnnn]", where # in Like matches one digit
    ''' and [[] matches a literal bracket. ShortName becomes "Base", because the -1 also drops the
    ''' space before the bracket, and a version "0000007" becomes 7, since CInt ignores the
    ''' surrounding spaces. Any other name keeps the full file name as ShortName and gets version
    ''' -1, leaving the date at its default. A name that matches but has an impossible date, such as
    ''' month 13, makes the Date constructor throw.
    ''' </summary>
    Private Sub ParseDatabaseName(ByVal fileName As String)
      Dim sn As String = Path.GetFileNameWithoutExtension(fileName)

      Dim shorty As String = sn
      Dim part As String() = Nothing
      If sn Like "* [[]####.##.## - #######]" Then
        part = sn.Substring(sn.LastIndexOf("[") + 1).TrimEnd("]"c).Split("-"c)
        shorty = sn.Substring(0, sn.LastIndexOf("[") - 1)
      End If

      Me.ShortName = shorty
      Me.VersionFromFileName = -1

      If part IsNot Nothing Then
        Dim dtparts As String() = part(0).Split("."c)
        Me.DateFromFileName = New Date(CInt(dtparts(0)), CInt(dtparts(1)), CInt(dtparts(2)))
        Me.VersionFromFileName = CInt(part(1))
      End If

    End Sub

    Public ReadOnly Property Extension As String
      Get
        Return Path.GetExtension(Me.Name)
      End Get
    End Property

    Public ReadOnly Property FileNameWithoutExtension As String
      Get
        Return Path.GetFileNameWithoutExtension(Me.Name)
      End Get
    End Property

    ''' <summary>
    ''' Expands placeholders the same way as the constructor before taking the directory part of
    ''' FullPath.
    ''' </summary>
    Public ReadOnly Property DirectoryName As String
      Get
        Dim p As String = Me.FullPath
        If p IsNot Nothing AndAlso p.Contains("<") AndAlso p.Contains(">") Then p = CommonUtility.AdaptPathWithUserNameAndOtherStuff(p)
        Return Path.GetDirectoryName(p)
      End Get
    End Property

    Public ReadOnly Property ProviderDisplayName As String
      Get
        ' An empty FullPath gives "" whatever the provider is; unknown providers return their raw
        ' name.
        If Me.FullPath = "" Then Return ""
        Select Case Me.ProviderName
          Case Common.LocalDatabaseServerProviderName
            Return "Local"
          Case Common.RemoteDatabaseServerProviderName
            Return "SQL Server"
          Case Common.OracleServer
            Return "Oracle"
          Case Common.RemoteDatabaseServiceProviderName
            Return "Web services"
          Case Else
            Return Me.ProviderName
        End Select
      End Get
    End Property

    ''' <summary>
    ''' The ? wildcards accept any character, so the VersionFromFileName check keeps only the names
    ''' whose digit pattern ParseDatabaseName accepted.
    ''' </summary>
    Public Shared Function GetVersionedDatabases(dirName As String, shortName As String, ext As String) As List(Of QdvDatabasePath)
      Dim di As New DirectoryInfo(dirName)
      Dim atmp As FileInfo() = di.EnumerateFiles(shortName & " [????.??.?? - ???????]" & ext, SearchOption.TopDirectoryOnly).ToArray()
      Dim result As New List(Of QdvDatabasePath)
      For Each fi In atmp
        Dim obj As New QdvDatabasePath(0, fi.FullName)
        If obj.VersionFromFileName > -1 Then
          result.Add(obj)
        End If
      Next
      Return result
    End Function

    ''' <summary>
    ''' Returns every file with the extension, versioned or not, without filtering.
    ''' </summary>
    Public Shared Function GetDatabases(dirName As String, ext As String) As List(Of QdvDatabasePath)
      Dim di As New DirectoryInfo(dirName)
      Dim atmp As FileInfo() = di.EnumerateFiles("*" & ext, SearchOption.TopDirectoryOnly).ToArray()
      Dim result As New List(Of QdvDatabasePath)
      For Each fi In atmp
        Dim obj As New QdvDatabasePath(0, fi.FullName)
        result.Add(obj)
      Next
      Return result
    End Function

    ''' <summary>
    ''' When no versioned copy exists, returns an empty list, and the unversioned base file is then
    ''' not listed either. Otherwise it lists the base file if present, plus each versioned copy
    ''' whose version or date differs from the one returned for the base path. With copies at
    ''' versions 3 and 5 and the latest at 5, the result is the base file and version 3.
    ''' </summary>
    Public Shared Function ObsoleteDatabases(dirName As String, shortName As String, ext As String) As List(Of String)

      Dim result = New List(Of String)
      Dim avdb = GetVersionedDatabases(dirName, shortName, ext)

      If avdb.Count = 0 Then Return result

      Dim sDbPath = IO.Path.Combine(dirName, shortName & ext)
      Dim sLatest = Common.GetLatestDatabaseInDirectory(sDbPath)
      Dim dblatest = New QdvDatabasePath(0, sLatest)
      If IO.File.Exists(sDbPath) Then result.Add(sDbPath)
      For i = 0 To avdb.Count - 1
        Dim db As QdvDatabasePath = avdb(i)
        If db.VersionFromFileName <> dblatest.VersionFromFileName OrElse db.DateFromFileName <> dblatest.DateFromFileName Then result.Add(db.FullPath)
      Next

      Return result

    End Function

    ''' <summary>
    ''' Groups the folder's files by ShortName, building each unversioned base path once through a
    ''' case-sensitive Contains, then gathers the obsolete copies of each group.
    ''' </summary>
    Public Shared Function ObsoleteDatabases(dirName As String, ext As String) As List(Of String)

      Dim result = New List(Of String)
      Dim shorts = New List(Of String)

      Dim avdb = GetDatabases(dirName, ext)

      For Each db As QdvDatabasePath In avdb
        Dim sDbPath = IO.Path.Combine(dirName, db.ShortName & ext)
        If Not shorts.Contains(sDbPath) Then shorts.Add(sDbPath)
      Next
      
      For Each [short] As String In shorts
        ' Rebuilds an instance from the unversioned path to get the short name in the form the
        ' other overload expects.
        Dim db = New QdvDatabasePath(0, [short])
        result.AddRange(ObsoleteDatabases(dirName, db.ShortName, ext))
      Next
      
      Return result
    End Function


    ''' <summary>
    ''' Makes the friendly name the text shown wherever the object is turned into a string, such as
    ''' in list controls.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return Me.FriendlyName
    End Function

  End Class

#End Region

#End Region

End Namespace
