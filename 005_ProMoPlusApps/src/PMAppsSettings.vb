' Saves and loads a small per-user settings object as XML. Serialize writes the XML to a temporary
' file and then copies it over the target. If serialization fails, the target file is not touched,
' and the error goes to the shared error handler. Deserialize gives back a new default instance
' when the file is missing or cannot be read, so callers always get an object.
Imports System.Xml.Serialization
Imports System.IO

Public Class PMAppsSettingsLoader

    Public Shared Sub Serialize(ByVal us As PMAppsSettings, ByVal fileName As String)
        Try
            Dim xmlSerializer As New XmlSerializer(GetType(PMAppsSettings))


            ' Writing to a temp file first means a failure part-way through the XML does not leave
            ' the target half written.
            Dim tmpFile As String = System.IO.Path.GetTempFileName()
            Dim fs As New FileStream(tmpFile, FileMode.Create)
            Dim w As New StreamWriter(fs)
            xmlSerializer.Serialize(w, us)
            w.Close()
            ' Overwrite is True, so an existing settings file is replaced.
            System.IO.File.Copy(tmpFile, fileName, True)
            ProMoPlus.Common.CommonUtility.SafeDeleteFile(tmpFile)
        Catch ex As Exception
            ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True, "An error occurred in PM user settings saving.")
        End Try

    End Sub

    Public Shared Function Deserialize(ByVal settingsFile As String) As PMAppsSettings
        ProMoPlus.Common.CommonUtility.WriteLog("->Load PM user settings", False)
        Dim settings As PMAppsSettings = Nothing
        If System.IO.File.Exists(settingsFile) Then
            ProMoPlus.Common.CommonUtility.WriteLog(settingsFile, False)
            Dim reader As StreamReader = Nothing
            Try

                Dim xmlSerializer As New XmlSerializer(GetType(PMAppsSettings))
                Dim fs As New FileStream(settingsFile, FileMode.Open)
                reader = New StreamReader(fs)
                settings = CType(xmlSerializer.Deserialize(reader), PMAppsSettings)
                reader.Close()
            Catch ex As Exception
                Try
                    ProMoPlus.Common.CommonUtility.HandleGeneralError(ex, True, "")
                    ' If the failure happened before the reader was created, reader is still
                    ' Nothing; the empty inner Catch absorbs that second error.
                    reader.Close()

                Catch

                End Try

            End Try
        End If
        ProMoPlus.Common.CommonUtility.WriteLog("<-Load PM user settings", False)
        ' A missing or unreadable file falls back to defaults here.
        If settings Is Nothing Then
            Return New PMAppsSettings
        Else
            Return settings
        End If

    End Function
End Class


<Serializable()> Public Class PMAppsSettings
    Public LastPMappName As String
    Public AutoStartPMappNextTime As Boolean

    Sub New()
        ' Starts as an empty name, and AutoStartPMappNextTime starts as False.
        LastPMappName = ""
    End Sub
End Class
