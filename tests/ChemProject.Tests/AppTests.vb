Imports System.Collections.Specialized
Imports System.IO
Imports System.Reflection
Imports ChemProjectUi
Imports LicenseManager = App.Licensing.LicenseManager
Imports State = ChemProjectUi.UpdateChecker.UpdateState

''' <summary>Tests of the program's own classes that touch no WPF type.</summary>
Public Class AppTests

    ''' <summary>A 7-part token as the server sends it, encrypted as the activation stores it.</summary>
    Private Shared Function MakeToken(productCode As String, expiry As String) As String
        Dim phrase = GetType(LicenseManager).GetField("mSecretPhrase", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Return LicenseManager.Encrypt(String.Join("/", "0", "0", productCode, "HW1", "6.0.0", "x", expiry), CStr(phrase))
    End Function

    <Fact>
    Public Sub LicenseTokenGivesProductCodeAndExpiry()
        Dim settings = Global.My.MySettings.Default
        Dim saved = settings.LicenseToken
        Try
            settings.LicenseToken = MakeToken("PC-123", "2031-12-31")
            Assert.Equal("PC-123", LicenseManager.GetProductCode())
            Assert.Equal(New Date(2031, 12, 31), LicenseManager.GetExpiryDate())
            ' 0000-00-00 is a lifetime licence
            settings.LicenseToken = MakeToken("PC-123", "0000-00-00")
            Assert.Equal(Date.MaxValue, LicenseManager.GetExpiryDate())
            settings.LicenseToken = ""
            Assert.Equal("", LicenseManager.GetProductCode())
        Finally
            settings.LicenseToken = saved
        End Try
    End Sub

    <Fact>
    Public Sub NoStoredLicenceRunsAsDemo()
        Dim settings = Global.My.MySettings.Default
        Dim saved = settings.LicenseToken
        Try
            settings.LicenseToken = ""
            Assert.False(LicenseManager.GetActivationState())
        Finally
            settings.LicenseToken = saved
        End Try
    End Sub

    Private Shared Function Names(files As RecentFilesList) As String
        Return String.Join(",", files.GetRecentFileNames())
    End Function

    <Fact>
    Public Sub RecentFilesAreNewestFirstAndCapped()
        Dim p = Function(n As String) Path.Combine("docs", n)
        Dim files As New RecentFilesList(New StringCollection From {p("a"), p("b"), p("c")})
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
            Assert.Equal("d", Names(files))
            files.RemoveFile(p("d"))
            Assert.Equal(sample, files.GetRecentFiles()(0))
        Finally
            File.Delete(sample)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateStateFollowsTheVersionRules()
        Assert.Equal(State.Update, UpdateChecker.GetUpdateState("6.2.0.0", "6.1.0.0", ""))
        Assert.Equal(State.UpToDate, UpdateChecker.GetUpdateState("6.1.0.0", "6.1.0.0", ""))
        Assert.Equal(State.UpToDate, UpdateChecker.GetUpdateState("6.0.9.0", "6.1.0.0", ""))
        Assert.Equal(State.Skipped, UpdateChecker.GetUpdateState("6.2.0.0", "6.1.0.0", "6.2.0.0"))
        Assert.Equal(State.Update, UpdateChecker.GetUpdateState("6.3.0.0", "6.1.0.0", "6.2.0.0"))
        Assert.Equal(State.MajorUpgrade, UpdateChecker.GetUpdateState("7.0.0.0", "6.1.0.0", ""))
        Assert.Equal(State.Failed, UpdateChecker.GetUpdateState("", "6.1.0.0", ""))
    End Sub

End Class
