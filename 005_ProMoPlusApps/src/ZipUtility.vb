Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' The compression of a zip entry.
''' </summary>
Public Enum CL_Method
    Stored = 0
    Deflated = 8
End Enum

''' <summary>
''' Password zips of the PM: the published templates (.dat), the customization package, the
''' stored documents and the UCC workbooks. The work is SharpZipLib's.
''' </summary>
Public Class ZipUtility
    ''' <summary>
    ''' Zips the files. A relative name or a pattern (Images\*.*) is taken in baseDir and keeps its
    ''' relative path in the zip; any other file is stored under its name. Missing files are left
    ''' out. Returns False when the zip cannot be written.
    ''' </summary>
    Public Shared Function NewZip(zipFileName As String, files As String(), baseDir As String, password As String, method As CL_Method) As Boolean
        Try
            Using zipStream As New ZipOutputStream(File.Create(zipFileName))
                If Not String.IsNullOrEmpty(password) Then
                    zipStream.Password = password
                End If
                zipStream.SetLevel(If(method = CL_Method.Stored, 0, 6))
                For Each entry As String In files
                    If String.IsNullOrEmpty(entry) Then
                        Continue For
                    End If
                    For Each f As KeyValuePair(Of String, String) In ExpandEntry(entry, baseDir)
                        AddEntry(zipStream, f.Key, f.Value)
                    Next
                Next
            End Using
            Return True
        Catch ex As Exception
            HandleGeneralError(ex, False, "NewZip " & zipFileName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unzips into targetDir; with a targetName the (first) entry is written under that name.
    ''' Returns False when the file is no zip or the password does not fit.
    ''' </summary>
    Public Shared Function UnZip(zipFileName As String, targetDir As String, targetName As String, password As String) As Boolean
        Try
            Using zf As New ZipFile(zipFileName)
                If Not String.IsNullOrEmpty(password) Then
                    zf.Password = password
                End If
                For Each ze As ZipEntry In zf
                    If Not ze.IsFile Then
                        Continue For
                    End If
                    Dim destName As String = If(String.IsNullOrEmpty(targetName), ze.Name.Replace("/"c, Path.DirectorySeparatorChar), targetName)
                    Dim destPath As String = Path.Combine(targetDir, destName)
                    Directory.CreateDirectory(Path.GetDirectoryName(destPath))
                    Using input As Stream = zf.GetInputStream(ze), output As FileStream = File.Create(destPath)
                        input.CopyTo(output)
                    End Using
                    If Not String.IsNullOrEmpty(targetName) Then
                        Exit For
                    End If
                Next
            End Using
            Return True
        Catch ex As Exception
            WriteToLog("UnZip " & zipFileName & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The file zipped in memory. The password is the stored (encrypted) one, as UCC holds it;
    ''' the zip takes its plain text, which UnZip is given.
    ''' </summary>
    Public Shared Function GetFileZipBytes(fileName As String, password As String) As Byte()
        Using ms As New MemoryStream()
            Using zipStream As New ZipOutputStream(ms)
                zipStream.IsStreamOwner = False
                If Not String.IsNullOrEmpty(password) Then
                    zipStream.Password = LorsaTro.Common.Crypto.DecryptData(password)
                End If
                AddEntry(zipStream, fileName, Path.GetFileName(fileName))
            End Using
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Function ExpandEntry(entry As String, baseDir As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        entry = entry.Replace("\"c, Path.DirectorySeparatorChar)
        Dim rooted As Boolean = Path.IsPathRooted(entry) OrElse String.IsNullOrEmpty(baseDir)
        Dim fullName As String = If(rooted, entry, Path.Combine(baseDir, entry))
        Dim pattern As String = Path.GetFileName(fullName)
        If pattern.Contains("*") OrElse pattern.Contains("?") Then
            Dim dir As String = Path.GetDirectoryName(fullName)
            If Directory.Exists(dir) Then
                Dim relDir As String = If(rooted, "", Path.GetDirectoryName(entry))
                For Each f As String In Directory.GetFiles(dir, pattern)
                    result(f) = Path.Combine(relDir, Path.GetFileName(f))
                Next
            End If
        ElseIf File.Exists(fullName) Then
            result(fullName) = If(rooted, Path.GetFileName(entry), entry)
        End If
        Return result
    End Function

    Private Shared Sub AddEntry(zipStream As ZipOutputStream, fileName As String, entryName As String)
        Dim ze As New ZipEntry(ZipEntry.CleanName(entryName.Replace("\"c, "/"c).Replace(Path.DirectorySeparatorChar, "/"c)))
        ze.DateTime = File.GetLastWriteTime(fileName)
        zipStream.PutNextEntry(ze)
        Using input As FileStream = File.OpenRead(fileName)
            input.CopyTo(zipStream)
        End Using
        zipStream.CloseEntry()
    End Sub
End Class
