' A WPF dialog that collects an activation code, formats it into five dash-separated groups of
' five characters as the user types, and hands it to the license manager when OK is pressed. Key
' presses are recorded before the text changes, so the text-changed handler can skip adding a dash
' after Backspace or Delete. The license manager's response decides the outcome. An empty response
' closes the dialog with a true result. A response containing "try again" keeps it open. Any other
' response closes it with a false result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace ActivationDialogs
Class ActivationDialog
    Private m_LastKeys As Key
    Private m_ActivationCode As String

    Public Sub New()
        Try
            InitializeComponent()
            AddHandler Me.ContentRendered, AddressOf SetFocusTextBox
            AddHandler Me.PreviewKeyDown, AddressOf CheckKeyDown
            m_ActivationCode = ""
            txtActivationCode.Text = ""
        Catch ex As System.Exception

        End Try
    End Sub

    Public Function GetActivationCode() As String
        Return m_ActivationCode
    End Function

    Public Sub SetActivationCode(value As String)
        m_ActivationCode = value
    End Sub

    Private Sub SetFocusTextBox()
        txtActivationCode.Focus()
    End Sub

    'Capture Keydown
    Private Sub CheckKeyDown(ByVal sender As Object, e As KeyEventArgs)
        ' PreviewKeyDown fires before the text changes, so TextChanged sees the key that caused
        ' the edit.
        m_LastKeys = e.Key
    End Sub

    'Only allow non-dash chars
    Private Sub txtActivationCode_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles txtActivationCode.PreviewTextInput
        ' Typed dashes are swallowed, so the only dashes that come from typing are the ones the
        ' TextChanged handler inserts.
        If e.Text = "-" Then
            e.Handled = True
        End If
    End Sub

    Private Sub txtActivationCode_TextChanged(sender As Object, e As RoutedEventArgs) Handles txtActivationCode.TextChanged

        Dim Shift As Integer
        Dim Groups As Integer
        Dim MaxLength As Integer
        Dim tb As TextBox

        Shift = 5
        Groups = 5

        tb = txtActivationCode

        ' Add dash if needed. Do not add at start of textbox
        ' Cancel if a key is deleted
        If tb.Text.Length > 1 AndAlso tb.Text.Length < 25 AndAlso
            Not tb.Text.EndsWith("-") AndAlso
            m_LastKeys <> Key.Back AndAlso m_LastKeys <> Key.Delete AndAlso
            (tb.Text.Length + 1) Mod (Shift + 1) = 0 Then

            ' For example, at length 5, (5 + 1) Mod 6 = 0, giving "ABCDE-". Dashes also fall at
            ' lengths 11, 17 and 23, and the check below 25 stops one after the last group.
            ' Setting Text re-enters this handler, but the EndsWith check stops a second dash.
            tb.Text += "-"

            'Advance 1 space
            tb.Select(tb.Text.Length, 1)
        End If

        ' 5 * (5 + 1) - 1 = 29, which is five groups of five plus four dashes.
        MaxLength = (Groups * (Shift + 1)) - 1

        'Disallow past max length
        If tb.Text.Length > MaxLength Then
            ' Longer text, such as a paste, is cut back to 29 characters.
            tb.Text = tb.Text.Substring(0, MaxLength)
            'Advance 1 space
            tb.Select(tb.Text.Length, 1)
        End If

    End Sub

    Private Sub lnkPurchase_MouseDown() Handles lnkPurchase.PreviewMouseDown
        Process.Start("https://vendor.example/ChemProject/purchase")
    End Sub

    Private Sub lnkSupportMail_MouseDown() Handles lnkSupportMail.PreviewMouseDown
        Process.Start("mailto:support@vendor.example")
    End Sub

    Private Sub btnOK_Click() Handles btnOK.Click
        Dim Response As String

        ' An empty string from the license manager means activation succeeded.
        Response = App.Licensing.LicenseManager.GetActivationMessage(txtActivationCode.Text)

        'Activation Succeeded
        If Response = "" Then
            DialogResult = True
            Me.Close()
            Exit Sub
        End If

        'Show the error
        MsgBox(Response, MsgBoxStyle.Information)

        'For retry attempts
        If Response.Contains("try again") Then
            'Keep the dialog open
            Exit Sub
        End If

        ' Any other message ends the dialog as not activated.
        DialogResult = False
        Me.Close()
        Exit Sub

    End Sub

    Private Sub btnCancel_click() Handles btnCancel.Click
        DialogResult = False
        Me.Close()
    End Sub

End Class
End Namespace
