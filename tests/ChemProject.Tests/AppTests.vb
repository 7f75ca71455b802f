Imports System.Collections.Specialized
Imports System.IO
Imports ChemProjectUi
Imports LicenseManager = App.Licensing.LicenseManager
Imports State = ChemProjectUi.UpdateChecker.UpdateState

''' <summary>Tests of the program's own classes that touch no WPF type.</summary>
Public Class AppTests

    <Fact>
    Public Sub NoStoredLicenceRunsAsDemo()
        ' The test overwrites the stored licence token in the user settings, so it keeps the old
        ' value here and puts it back in Finally, even when the assertion fails. Otherwise a later
        ' run or test would see an empty token.
        Dim settings = Global.My.MySettings.Default
        Dim saved = settings.LicenseToken
        Try
            ' With an empty token, GetActivationState is expected to return False, which means the
            ' program runs as a demo.
            settings.LicenseToken = ""
            Assert.False(LicenseManager.GetActivationState())
        Finally
            settings.LicenseToken = saved
        End Try
    End Sub

    ''' <summary>
    ''' Joins the display names with commas. The assertions below show that these are bare file
    ''' names, while GetRecentFiles returns the full paths.
    ''' </summary>
    Private Shared Function Names(files As RecentFilesList) As String
        Return String.Join(",", files.GetRecentFileNames())
    End Function

    <Fact>
    Public Sub RecentFilesAreNewestFirstAndCapped()
        ' Puts every entry under a "docs" folder, so each full path differs from its name. That
        ' lets the test tell the two lists apart.
        Dim p = Function(n As String) Path.Combine("docs", n)
        Dim files As New RecentFilesList(New StringCollection From {p("a"), p("b"), p("c")})
        ' Lowering the cap to 2 trims the initial a,b,c list to its first two entries.
        files.SetMaxNumOfEntries(2)
        Assert.Equal("a,b", Names(files))
        files.AddFile(p("d"))
        Assert.Equal("d,a", Names(files))
        ' a known path moves to the top
        files.AddFile(p("a"))
        Assert.Equal("a,d", Names(files))
        Assert.Equal(p("a") & "|" & p("d"), String.Join("|", files.GetRecentFiles().Cast(Of String)))
        files.RemoveFile(p("a"))
        Assert.Equal("d", Names(files))
        ' an empty list falls back to the existing last-file path
        Dim sample = Path.GetTempFileName()
        Try
            files.SetLastFilePath(sample)
            ' Setting the last-file path does not add it to the list while the list still has
            ' entries.
            Assert.Equal("d", Names(files))
            files.RemoveFile(p("d"))
            Assert.Equal(sample, files.GetRecentFiles()(0))
        Finally
            File.Delete(sample)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateStateFollowsTheVersionRules()
        ' The arguments are the latest version, the current version and the skipped version. A
        ' newer latest gives Update and an equal one gives UpToDate. A latest equal to the skipped
        ' one gives Skipped, but a version beyond the skipped one gives Update again. A change in
        ' the first number gives MajorUpgrade, and an empty latest gives Failed.
        Assert.Equal(State.Update, UpdateChecker.GetUpdateState("6.2.0.0", "6.1.0.0", ""))
        Assert.Equal(State.UpToDate, UpdateChecker.GetUpdateState("6.1.0.0", "6.1.0.0", ""))
        Assert.Equal(State.Skipped, UpdateChecker.GetUpdateState("6.2.0.0", "6.1.0.0", "6.2.0.0"))
        Assert.Equal(State.Update, UpdateChecker.GetUpdateState("6.3.0.0", "6.1.0.0", "6.2.0.0"))
        Assert.Equal(State.MajorUpgrade, UpdateChecker.GetUpdateState("7.0.0.0", "6.1.0.0", ""))
        Assert.Equal(State.Failed, UpdateChecker.GetUpdateState("", "6.1.0.0", ""))
    End Sub

End Class
