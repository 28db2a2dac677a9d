Imports System.Data
Imports System.Xml.Linq
Imports LorsaTro.Data
Imports LorsaTro.ManagementBridge

''' <summary>
''' The estimate bridge on a PM profile of its own whose database is a SQLite file with the
''' projects columns that the bridge writes and the main program reads back. They run alone:
''' Crypto's shared cipher is not made for two threads at once.
''' </summary>
<CollectionDefinition("ManagementBridge", DisableParallelization:=True)>
Public Class ManagementBridgeCollection
End Class

''' <summary>
''' Each test gets a fresh instance, so the constructor builds a new temp folder, profile and
''' database. Dispose removes all three.
''' </summary>
<Collection("ManagementBridge")>
Public Class ManagementBridgeTests
    Implements IDisposable

    Private Const AppName As String = "UnitTestBridge"
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "bridge_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every test uses this same profile path, because AppName is a constant. Turning off parallel
    ''' runs in the collection keeps tests from overwriting each other's settings.
    ''' </summary>
    Private ReadOnly _profileDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ProMoPlus", "PMapp" & AppName)
    Private ReadOnly _db As ConnectionManager
    Private ReadOnly _project As Guid = Guid.NewGuid()
    Private ReadOnly _template As String

    Public Sub New()
        Directory.CreateDirectory(_dir)
        Directory.CreateDirectory(_profileDir)
        Dim dbFile As String = Path.Combine(_dir, "pm.db")
        ' The connection values are written through Crypto.EncryptData, so the settings file holds
        ' them encrypted.
        Dim enc = Function(text As String) Crypto.EncryptData(text)
        ' Call is needed because a Visual Basic statement cannot begin with New.
        Call New XDocument(New XElement("PMUserSettings", New XElement("ConnectionConfig",
            New XElement("DatabaseType", CInt(EProvider.SQLite)), New XElement("Remote_Address", enc(dbFile)),
            New XElement("Remote_Database", enc("")), New XElement("Remote_Login", enc("")), New XElement("Remote_Password", enc("")),
            New XElement("Remote_Replicate", "true")))).Save(Path.Combine(_profileDir, "PMUserSettings.xml"))
        _db = New ConnectionManager(EProvider.SQLite, dbFile)
        _db.ExecuteNonQuery("CREATE TABLE projects (id integer, projectid guid, isactive integer, lastqdvpath varchar(255))")
        ' Version 1 is the old one; version 2 is the active row that the main program reads.
        For id As Integer = 1 To 2
            Using cmd = _db.CreateCommand("INSERT INTO projects VALUES (@id, @projectid, @active, '')")
                _db.AddParameter(cmd, "@id", DbType.Int32, id)
                _db.AddParameter(cmd, "@projectid", DbType.Guid, _project)
                _db.AddParameter(cmd, "@active", DbType.Int32, If(id = 2, 1, 0))
                cmd.ExecuteNonQuery()
            End Using
        Next
        _template = Path.Combine(_dir, "template.qdv")
        File.WriteAllText(_template, "template")
    End Sub

    Private Function EstimateOf(id As Integer) As String
        Return CStr(_db.ExecuteScalar("SELECT lastqdvpath FROM projects WHERE id = " & id))
    End Function

    <Fact>
    Public Sub CreateEstimateCopiesTheTemplateIntoANewFolderAndLinksIt()
        Dim folder As String = Path.Combine(_dir, "estimates", "new")
        ' The folder "estimates\new" does not exist yet. With the last argument True,
        ' CreateEstimate creates it.
        MgmtUtility.CreateEstimate(1, AppName, _project, _template, folder, "Job.qdv", "", True)
        Dim estimate As String = Path.Combine(folder, "Job.qdv")
        Assert.Equal("template", File.ReadAllText(estimate))
        ' Only the active row, id 2, receives the path, and the old version keeps "".
        Assert.Equal(estimate, EstimateOf(2))
        Assert.Equal("", EstimateOf(1))
    End Sub

    <Fact>
    Public Sub LinkToEstimateRecordsTheNewEstimateAndImportsContent()
        Dim first As String = Path.Combine(_dir, "first.qdv")
        Dim second As String = Path.Combine(_dir, "second.qdv")
        File.WriteAllText(first, "first")
        File.WriteAllText(second, "second")
        MgmtUtility.LinkToEstimate(1, AppName, _project, first, "", _template, _dir, "", "")
        ' Linking second while first is passed as the previous estimate replaces the recorded path
        ' but leaves first's content alone.
        MgmtUtility.LinkToEstimate(1, AppName, _project, second, first, _template, _dir, "", "")
        Assert.Equal(second, EstimateOf(2))
        Assert.Equal("first", File.ReadAllText(first))
        ' A new estimate made from the template takes the content of the estimate it imports.
        MgmtUtility.LinkToEstimate(1, AppName, _project, first, "", _template, _dir, "", second)
        Assert.Equal("second", File.ReadAllText(first))
        Assert.Equal(first, EstimateOf(2))
    End Sub

    <Fact>
    Public Sub EstimatesAreNotMadeOrLinkedFromWhatIsMissing()
        Dim missingFolder As String = Path.Combine(_dir, "missing")
        Assert.Throws(Of FileNotFoundException)(Sub() MgmtUtility.CreateEstimate(1, AppName, _project, Path.Combine(_dir, "none.qdv"), _dir, "Job.qdv", "", True))
        ' With the last argument False, a missing folder throws and is not created.
        Assert.Throws(Of DirectoryNotFoundException)(Sub() MgmtUtility.CreateEstimate(1, AppName, _project, _template, missingFolder, "Job.qdv", "", False))
        Assert.False(Directory.Exists(missingFolder))
        File.WriteAllText(Path.Combine(_dir, "Job.qdv"), "mine")
        ' If the target name already exists, CreateEstimate throws IOException and the existing
        ' file keeps its content.
        Assert.Throws(Of IOException)(Sub() MgmtUtility.CreateEstimate(1, AppName, _project, _template, _dir, "Job.qdv", "", False))
        Assert.Equal("mine", File.ReadAllText(Path.Combine(_dir, "Job.qdv")))
        Assert.Throws(Of FileNotFoundException)(Sub() MgmtUtility.LinkToEstimate(1, AppName, _project, Path.Combine(_dir, "none.qdv"), "", _template, _dir, "", ""))
        ' A project GUID that has no row throws InvalidOperationException. Since every call here
        ' failed, EstimateOf(2) stays "".
        Assert.Throws(Of InvalidOperationException)(Sub() MgmtUtility.LinkToEstimate(1, AppName, Guid.NewGuid(), _template, "", _template, _dir, "", ""))
        Assert.Equal("", EstimateOf(2))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The database is disposed first, so its connection releases pm.db before the folder is
        ' deleted.
        _db.Dispose()
        Directory.Delete(_dir, True)
        Directory.Delete(_profileDir, True)
    End Sub
End Class
