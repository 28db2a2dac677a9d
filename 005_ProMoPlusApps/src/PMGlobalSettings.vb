' Stores the global settings as XML. Serialize writes to a temporary file first and copies it over
' the target only after serialization succeeds, then always deletes the temporary file.
' Deserialize falls back to default settings when the file is absent.
Imports System.IO
Imports System.Xml.Serialization
Imports ProMoPlus.Common

<Serializable()>
Public Class PMGlobalSettings
    Public UseMasterProfile As Boolean
    Public MasterProfileDirectory As String = ""

    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create the object while reading.
    ''' </summary>
    Public Sub New()
    End Sub

End Class

Public Class PMGlobalSettingsLoader

    Public Shared Sub Serialize(ByVal us As PMGlobalSettings, ByVal fileName As String)
        Dim serializer As New XmlSerializer(GetType(PMGlobalSettings))

        Dim tmpFileName As String = System.IO.Path.GetTempFileName()
        Try
            Using stream As New FileStream(tmpFileName, FileMode.Create, FileAccess.Write)
                Using writer As New StreamWriter(stream)
                    serializer.Serialize(writer, us)
                End Using
            End Using

            ' The copy overwrites the target, so an existing settings file is replaced only once
            ' the XML is fully written.
            File.Copy(tmpFileName, fileName, True)
        Finally
            CommonUtility.SafeDeleteFile(tmpFileName)
        End Try

    End Sub

    Public Shared Function Deserialize(ByVal settingsFile As String) As PMGlobalSettings
        CommonUtility.WriteToLog("->Load PM user settings")
        Dim us As PMGlobalSettings = Nothing
        If File.Exists(settingsFile) Then
            CommonUtility.WriteToLog(settingsFile)
            Dim serializer As New XmlSerializer(GetType(PMGlobalSettings))
            Using stream As New FileStream(settingsFile, FileMode.Open, FileAccess.Read)
                Using reader As New StreamReader(stream)
                    us = DirectCast(serializer.Deserialize(reader), PMGlobalSettings)
                    reader.Close()
                End Using
            End Using
        End If
        CommonUtility.WriteToLog("<-Load PM global settings")
        ' A missing file leaves us as Nothing, so callers always get an object, possibly with
        ' default values.
        Return If(us, New PMGlobalSettings)
    End Function

End Class
