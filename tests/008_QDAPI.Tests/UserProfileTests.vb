''' <summary>
''' Checks that user profiles are stored in the estimate. Column rights set on a profile come back
''' on a new instance of the same name, a frozen version takes editing away, and a withdrawn right
''' stays withdrawn after Store.
''' </summary>
<Collection("api")>
Public Class UserProfileTests
    Private ReadOnly F As ApiFixture
    Public Sub New(f As ApiFixture)
        Me.F = f
    End Sub

    <Fact>
    Public Sub AProfileRestriction_IsStoredInTheEstimate_AndTheFrozenVersionTakesEditingAway()
        Dim est = F.NewEstimate("Profiles")
        Try
            Dim buyer As New UserProfile("Buyer", est, False, "")
            buyer.SetColumnProfile(New UserProfile.Profile With {.TabID = "M", .SheetID1 = "", .SheetID2 = "", .SheetID3 = "", .ColumnID1 = "Quantity", .ColumnID2 = "", .ColumnID3 = "", .Visible = True, .Editable = False})
            buyer.SetColumnProfile(New UserProfile.Profile With {.TabID = "M", .SheetID1 = "", .SheetID2 = "", .SheetID3 = "", .ColumnID1 = "Description", .ColumnID2 = "", .ColumnID3 = "", .Visible = True, .Editable = True})
            ' Store writes the profile into the estimate, and the instance built next reads it
            ' back by its name.
            buyer.Store()
            Dim again As New UserProfile("Buyer", est, False, "")
            Assert.False(again.GetColumnProfile("M", "Quantity", "", "").EditAllowed)
            Assert.True(again.GetColumnProfile("M", "Description", "", "").EditAllowed)
            est.VersionFrozen = True
            ' With the version frozen, a profile built with True as its third argument denies
            ' editing even on Description, which the stored profile allows.
            Assert.False(New UserProfile("Buyer", est, True, "").GetColumnProfile("M", "Description", "", "").EditAllowed)
        Finally
            est.CloseEstimate()
        End Try
    End Sub

    <Fact>
    Public Sub ARightWithdrawnFromANewProfile_StaysWithdrawnOnceStored()
        Dim est = F.NewEstimate("ProfileRights")
        Try
            Dim viewer As New UserProfile("Viewer", est, False, "")
            viewer.EditAnalyticalReportsAndDataSources = False
            viewer.Store()
            ' A fresh instance reads the stored profile, so the right is false only if Store kept
            ' the withdrawal.
            Assert.False(New UserProfile("Viewer", est, False, "").EditAnalyticalReportsAndDataSources)
        Finally
            est.CloseEstimate()
        End Try
    End Sub
End Class
