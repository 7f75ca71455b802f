Namespace ChemProjectUi
''' <summary>
''' The notice shown at start while the program is not activated.
''' </summary>
Partial Friend Class DemoNoticeDialog

    Private Sub btnOK_Click() Handles btnOK.Click
        Me.Close()
    End Sub

End Class
End Namespace
