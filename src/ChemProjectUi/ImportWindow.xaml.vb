Namespace ChemProjectUi
''' <summary>
''' Lets the user choose the main or the additional price list; OK returns True.
''' </summary>
Partial Friend Class ImportWindow

    Private Sub btnOK_Click() Handles btnOK.Click
        Me.DialogResult = True
    End Sub

End Class
End Namespace
