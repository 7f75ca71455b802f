' Fills the info window on load with the running assembly's version, the licence product code and,
' when set, the expiry date with days remaining; the link opens a web page and the button closes
' the window.
Imports System.Windows
Imports App.Licensing
Namespace AboutDialogs
    Partial Friend Class InfoDialog

        Private Sub dlgInfo_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
            blkAppVersion.Text = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString

            'get current activation code - BUILD, disable for BETA
            Dim aLabel As String = LicenseManager.GetProductCode()
            ' An empty or null product code falls back to the fixed placeholder text.
            txtActivationCode.Text = If(Not String.IsNullOrEmpty(aLabel), aLabel, "jdoe[Example Group]")

            'get expiry date and if any days left, show them
            Dim aExpiry As DateTime = LicenseManager.GetExpiryDate()
            ' DateTime.MaxValue means no expiry, so both expiry blocks are hidden.
            If aExpiry = DateTime.MaxValue Then
                'no expiry date specified
                blkExpiryTitle.Visibility = Visibility.Collapsed
                blkExpiryDate.Visibility = Visibility.Collapsed
            Else
                'total total days left
                Dim aTimeSpan As TimeSpan = aExpiry - Now
                ' Days truncates toward zero: 36 hours left gives 1, and 12 hours past expiry
                ' gives 0, which still shows "0 days left".
                Dim aDays As Integer = aTimeSpan.Days
                Dim aStr As String = If(aDays >= 0, " (" & aDays.ToString & " days left)", " (expired!)")
                blkExpiryDate.Text = aExpiry.ToString("MMMM d, yyyy") & aStr
            End If
        End Sub

        Private Sub OpenBririVelLink(sender As Object, e As Input.MouseButtonEventArgs) Handles lnkBririVel.PreviewMouseUp
            System.Diagnostics.Process.Start("https://www.vendor.example")
        End Sub

        Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
            Me.Close()
        End Sub

    End Class
End Namespace
