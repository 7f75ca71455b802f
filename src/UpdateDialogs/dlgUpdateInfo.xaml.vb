' Shows the installed and offered versions with a fee notice, opens the download page from a link,
' and closes on Escape.
Imports System.Windows
Imports System.Windows.Input

Namespace UpdateDialogs
Class UpdateInfoWindow

    ''' <summary>
    ''' The first argument is the offered version and the second the installed one.
    ''' </summary>
    Public Sub New(skiptothisversion As String, currversion As String, isMajorUpgrVersion As Boolean)
        InitializeComponent()

        blkCurrVersion.Text = currversion
        blkNewVersion.Text = skiptothisversion
        ' Only the flag picks the message; the two version strings are never compared.
        If isMajorUpgrVersion Then
            blkUpgrInfo.Text = "An upgrade fee applies for this major version upgrade - please install on a separate PC for evaluation!"
        Else
            blkUpgrInfo.Text = "This is a free of charge update for your current ChemProject version."
        End If
    End Sub

    Private Sub lnkUpdate_MouseDown() Handles lnkUpdate.MouseDown
        Process.Start("https://vendor.example/chemproject/download")
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyDown
        ' The tunnelling preview event sees Escape even while a child control has focus.
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

End Class
End Namespace
