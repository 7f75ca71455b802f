Namespace ChemProjectUi
''' <summary>
''' Lets the user enter the densities of the materials that need one; OK returns True.
''' </summary>
Partial Friend Class dlgMissingDensity

    Private Sub btnOK_Click() Handles btnOK.Click
        grdDensities.CommitEdit()
        Me.DialogResult = True
    End Sub

End Class
End Namespace
