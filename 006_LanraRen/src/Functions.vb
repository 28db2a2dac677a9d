' Loads and saves a server settings object as XML in a LanraRen folder under the user's
' application data directory. Both routines pick the same file name from the ClickOnce context, so
' a load reads what the matching save wrote. Failures are shown to the user in a message box and
' are not passed on to the caller.
Imports System.IO
Imports System.Xml.Serialization
Imports LorsaTro.Common
Imports System.Xml

Module Functions

    Public Sub DeserializeServerSettings(ByRef ImageOfServerSettings As LorsaTro.Common.mdlClickOnceStuff.ServerSettings)

        Dim strDirPath As String

        strDirPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        If Not Directory.Exists(strDirPath & "\LanraRen") Then Directory.CreateDirectory(strDirPath & "\LanraRen")

        Dim strFileName As String = ""
        ' Each context has its own file, so the two settings sets don't overwrite each other; this
        ' choice must match the one in SerializeServerSettings.
        If (LorsaTro.Common.mdlClickOnceStuff.GetClickOnceContext() = LorsaTro.Common.mdlClickOnceStuff.ClickOnceContext.LorsaTro) Then
            strFileName = "ServerOptions.xml"
        Else
            strFileName = "ServerOptionsProMoPlus.xml"
        End If

        ' If the file is absent, the caller's object is left as passed in.
        If (File.Exists(strDirPath & "\LanraRen\" & strFileName)) Then

            ' Because a new instance is assigned first, a failed read leaves the caller with this
            ' newly constructed object instead of the one passed in.
            ImageOfServerSettings = New LorsaTro.Common.mdlClickOnceStuff.ServerSettings
            Dim reader As StreamReader
            Dim slz As XmlSerializer

            Try
                reader = New StreamReader(strDirPath & "\LanraRen\" & strFileName)
                slz = New XmlSerializer(ImageOfServerSettings.GetType)

                ' The inner handler catches bad XML so that the reader is still closed below; the
                ' outer handler covers failures opening the file.
                Try
                    ImageOfServerSettings = slz.Deserialize(reader)
                Catch ex As Exception
                    MsgBox("Cannot read from: " & strDirPath & "\LanraRen\" & strFileName & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "")
                End Try

                reader.Close()

            Catch ex As Exception
                MsgBox("Cannot read from: " & strDirPath & "\LanraRen\" & strFileName & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "")
            End Try


        End If

    End Sub

    Public Sub SerializeServerSettings(ByVal ImageOfServerSettings As LorsaTro.Common.mdlClickOnceStuff.ServerSettings)

        Dim strFileName As String = ""
        If (LorsaTro.Common.mdlClickOnceStuff.GetClickOnceContext() = LorsaTro.Common.mdlClickOnceStuff.ClickOnceContext.LorsaTro) Then
            strFileName = "ServerOptions.xml"
        Else
            strFileName = "ServerOptionsProMoPlus.xml"
        End If

        Dim strDirPath As String

        strDirPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

        Try
            If Not Directory.Exists(strDirPath & "\LanraRen") Then Directory.CreateDirectory(strDirPath & "\LanraRen")

            Dim writer As StreamWriter
            Dim slz As XmlSerializer


            ' A StreamWriter created from only a path replaces any existing file rather than
            ' appending to it.
            writer = New StreamWriter(strDirPath & "\LanraRen\" & strFileName)
            Try
                slz = New XmlSerializer(ImageOfServerSettings.GetType)

                slz.Serialize(writer, ImageOfServerSettings)
            Finally
                writer.Close()
            End Try

        Catch ex As Exception
            MsgBox("Cannot save to: " & strDirPath & "\LanraRen\" & strFileName & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, "")
        End Try


    End Sub

End Module
