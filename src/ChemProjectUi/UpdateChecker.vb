Imports System.Reflection
Imports LicenseManager = App.Licensing.LicenseManager

Namespace ChemProjectUi
''' <summary>
''' Asks the maker's server for the latest version and offers it. At start (manual False) it stays
''' silent unless a newer version that the user did not skip is found.
''' </summary>
Friend Class UpdateChecker

    Friend Enum UpdateState
        Failed
        UpToDate
        Skipped
        Update
        MajorUpgrade
    End Enum

    Public Sub CheckForUpdates(manual As Boolean)
        ' The server is asked on a worker thread; the answer is shown on the UI thread.
        Dim ui As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext
        Task.Run(Function() GetLatestVersion()).ContinueWith(Sub(t) ShowUpdateStatus(t.Result, manual), ui)
    End Sub

    ''' <summary>
    ''' The version string the server answers with; "" on error.
    ''' </summary>
    Public Function GetLatestVersion() As String
        Dim answer As String = LicenseManager.PostRequest("https://bririvel.example/products/ChemProject/ChemPro_Version.php",
                                                          "appVersion=" & Assembly.GetExecutingAssembly.GetName.Version.ToString)
        If answer.StartsWith("Error:") OrElse answer.Contains("<?php") Then Return ""
        Return answer.Trim
    End Function

    Public Sub ShowUpdateStatus(latestVersion As String, manual As Boolean)
        Dim current As String = Assembly.GetExecutingAssembly.GetName.Version.ToString
        ' A manual check offers a skipped version too.
        Dim state As UpdateState = GetUpdateState(latestVersion, current, If(manual, "", My.Settings.SkipUpdateVersion))
        Select Case state
            Case UpdateState.Update, UpdateState.MajorUpgrade
                Dim infoView As New UpdateDialogs.UpdateInfoWindow(latestVersion, current, state = UpdateState.MajorUpgrade)
                Dim main As System.Windows.Window = System.Windows.Application.Current.MainWindow
                If main IsNot Nothing AndAlso main.IsVisible Then infoView.Owner = main
                infoView.ShowDialog()
                If infoView.chkSkipVersion.IsChecked = True Then
                    My.Settings.SkipUpdateVersion = latestVersion
                    My.Settings.Save()
                End If
            Case UpdateState.UpToDate
                If manual Then MsgBox("ChemProject is up to date (version " & current & ").", MsgBoxStyle.Information, " ChemProject")
            Case UpdateState.Failed
                If manual Then MsgBox("The update server could not be reached.", MsgBoxStyle.Exclamation, " ChemProject")
        End Select
    End Sub

    ''' <summary>
    ''' Compares the server's version with the running one. A newer version up to the skipped one
    ''' counts as skipped; a newer major number is a major upgrade.
    ''' </summary>
    Friend Shared Function GetUpdateState(latest As String, current As String, skipped As String) As UpdateState
        Dim vLatest As Version = Nothing, vCurrent As Version = Nothing, vSkipped As Version = Nothing
        If Not Version.TryParse(latest, vLatest) OrElse Not Version.TryParse(current, vCurrent) Then Return UpdateState.Failed
        If vLatest <= vCurrent Then Return UpdateState.UpToDate
        If Version.TryParse(skipped, vSkipped) AndAlso vLatest <= vSkipped Then Return UpdateState.Skipped
        Return If(vLatest.Major > vCurrent.Major, UpdateState.MajorUpgrade, UpdateState.Update)
    End Function

End Class
End Namespace
