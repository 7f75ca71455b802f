Namespace ChemProjectUi
''' <summary>
''' Lists the project prices that differ from the price lists; the checked ones are updated on OK.
''' </summary>
Partial Friend Class PriceSyncDialog

    Private Sub btnOK_Click() Handles btnOK.Click
        grdPrices.CommitEdit()
        Me.DialogResult = True
    End Sub

End Class
End Namespace
