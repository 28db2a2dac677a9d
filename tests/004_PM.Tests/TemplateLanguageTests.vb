''' <summary>
''' The template languages that the backstage's language buttons store: the start reads each one's
''' texts from the shipped template.
''' </summary>
<Collection("MainForm")>
Public Class TemplateLanguageTests

    <Fact>
    Public Sub EachTemplateLanguage_HasItsLabelsAndNames()
        Dim savedDesc As PMDescriptor = PMGlobal.PMDesc
        Dim savedConMgr As ConnectionManager = PMGlobal.MasterConMgr
        ' As MyApplication's start opens the profile, with the language that a button stored.
        Dim app As New PMApplication(MainFormFixture.AppName, False)
        MainFormFixture.Messages.Clear()
        Try
            For Each code As String In {"en", "fr", "sp", "du", "it", "ge", "po", "ch"}
                app.UserSettings.PMappLanguage = code
                app.InitializePMDescriptor(False)
                Assert.All(app.PMDescriptor.PMlabels.Values, Sub(l) Assert.False(String.IsNullOrEmpty(l.NativeLanguage), code & ": " & l.Name))
                Assert.Equal("Title", app.PMDescriptor.PMcolumns("projects.title").ShownFieldName)
                Assert.Equal("Closed", app.PMDescriptor.PMseries("COMBOLIST_STATUS")("CLOSED"))
            Next
            Assert.Empty(MainFormFixture.Messages)
        Finally
            app.Close()
            PMGlobal.PMDesc = savedDesc
            PMGlobal.MasterConMgr = savedConMgr
        End Try
    End Sub
End Class
