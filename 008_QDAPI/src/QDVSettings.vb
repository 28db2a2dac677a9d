Imports System.IO
Imports System.Xml.Serialization

Namespace QDAPI

    ''' <summary>
    ''' Base of the settings saved per user (QDVSettingsCommon, QDVSettingsModule).
    ''' </summary>
    <Serializable()>
    Public Class QDVSettingsBase
        ''' <summary>
        ''' True when no saved file could be read and the defaults stand.
        ''' </summary>
        <XmlIgnore()>
        Public IsDefault As Boolean
    End Class

    <Serializable()>
    Public Class QDVSettingsManagement
        Inherits QDVSettingsModule
    End Class

    ''' <summary>
    ''' Reads and writes settings as XML. Each save keeps the previous file as a backup beside it.
    ''' </summary>
    Public Class QDVSettingsUtility

        Private Shared Function BackupName(fileName As String) As String
            Return fileName & ".bak"
        End Function

        ''' <summary>
        ''' The settings in the file, or new defaults (IsDefault set) when it is absent or unreadable.
        ''' </summary>
        Public Shared Function LoadSettings(fileName As String, type As Type) As QDVSettingsBase
            Try
                If File.Exists(fileName) Then
                    Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Dim settings = TryCast(New XmlSerializer(type).Deserialize(stream), QDVSettingsBase)
                        If settings IsNot Nothing Then Return settings
                    End Using
                End If
            Catch
            End Try
            Dim defaults = CType(Activator.CreateInstance(type), QDVSettingsBase)
            defaults.IsDefault = True
            Return defaults
        End Function

        Public Shared Function LoadBackupSettings(fileName As String, type As Type) As QDVSettingsBase
            Return LoadSettings(BackupName(fileName), type)
        End Function

        Public Shared Sub SaveSettings(fileName As String, type As Type, settings As Object)
            Dim folder = Path.GetDirectoryName(fileName)
            If folder <> "" AndAlso Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            If File.Exists(fileName) Then File.Copy(fileName, BackupName(fileName), True)
            Using stream As New FileStream(fileName, FileMode.Create, FileAccess.Write)
                Call New XmlSerializer(type).Serialize(stream, settings)
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' Raised when a published database cannot be reached.
    ''' </summary>
    Public Class QdvDatabaseNotAccessible
        Inherits Exception
        Public Sub New(friendlyName As String)
            MyBase.New(friendlyName)
        End Sub
    End Class

End Namespace
