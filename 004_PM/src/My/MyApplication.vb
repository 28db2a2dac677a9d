' Startup handler that picks the application to load, shows a splash form, then builds the shared
' MainModule.PMapp instance. The name comes from a "PMapp" command-line argument, else the
' dialog's auto-start name, else the user's choice in that dialog. Cancelling the dialog ends the
' process.
Imports ProMoPlus.Apps

Namespace My

    Partial Friend Class MyApplication

        Private Shared logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()

        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Try
                Using New LorsaTro.Common.TimeReport("StartUp", logger)

                    Dim commands As System.Collections.Generic.Dictionary(Of String, String) = MainModule.getCommandLineArgs()

                    Dim PMappName As String

                    ' This call comes before the name is chosen, so it runs on every path.
                    PMApplication.InitProMoPlus(My.Settings.MCP, My.Settings.MWP)

                    If commands.ContainsKey("PMapp") Then
                        PMappName = commands("PMapp")
                    Else
                        Dim appsDialog As PMapps = New PMapps(True, False, False, True)
                        If Not String.IsNullOrEmpty(appsDialog.AutoStartPMappName) Then
                            PMappName = appsDialog.AutoStartPMappName
                        Else
                            If appsDialog.ShowDialog() = DialogResult.OK Then
                                PMappName = appsDialog.SelectedPMappName
                            Else
                                End
                            End If
                        End If
                    End If

                    My.Forms.About.StartPosition = FormStartPosition.CenterScreen
                    My.Forms.About.FormBorderStyle = FormBorderStyle.None
                    My.Forms.About.Size = New System.Drawing.Size(482, 342)
                    My.Forms.About.Show()
                    ' Processing pending messages here lets the About form paint before the
                    ' PMApplication constructor takes over this same thread.
                    My.Application.DoEvents()

                    MainModule.PMapp = New PMApplication(PMappName, My.Settings.DOMAIN_ENABLED)

                    If System.IO.File.Exists(MainModule.PMapp.TemplateFileName) Then 'in WORKGROUP mode for new Pmapp template is not available at start.
                        MainModule.PMapp.InitializePMDescriptor(False)
                    End If

                End Using
            Catch ex As Exception
                ' Any startup exception is reported and then ends the process, so the app never
                ' continues with a partly built PMapp.
                Utility.HandleGeneralError(ex, True, "")
                End
            End Try

        End Sub
    End Class

End Namespace
