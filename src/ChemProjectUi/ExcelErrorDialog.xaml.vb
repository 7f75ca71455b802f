Namespace ChemProjectUi
''' <summary>
''' Lists the errors of a price list import in a scrolling box.
''' </summary>
Partial Friend Class ExcelErrorDialog

    Public Sub SetParentHeading(text As String)
        blkHeading.Text = text
    End Sub

    Public Sub SetScrollInfo(text As String)
        txtInfo.Text = text
    End Sub

    Private Sub btnClose_Click() Handles btnClose.Click
        Me.Close()
    End Sub

End Class
End Namespace
