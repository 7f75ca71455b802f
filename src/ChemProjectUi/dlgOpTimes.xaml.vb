Imports BririVel.ChemProject.SynthesisElements

Namespace ChemProjectUi
''' <summary>
''' Shows and edits the duration of every operation of the synthesis given as DataContext.
''' </summary>
Partial Friend Class dlgOpTimes

    Friend Enum InfoType
        OperationTimes
    End Enum

    Public Property TitleInfoType As InfoType

    ''' <summary>
    ''' Gathers every operation of every step of every branch into one list, branch by branch and
    ''' step by step, so the grid edits them together; DataContext must already hold a Synthesis.
    ''' </summary>
    Private Sub dlgOpTimes_Loaded() Handles Me.Loaded
        If TitleInfoType = InfoType.OperationTimes Then Title = "Operation Times"
        Dim ops As New List(Of Operation)
        For Each br In CType(DataContext, Synthesis).Branches.AsObservableCollection
            For Each stp In br.Steps.AsObservableCollection
                ops.AddRange(stp.Operations.AsObservableCollection)
            Next
        Next
        grdOps.ItemsSource = ops
    End Sub

    Private Sub btnClose_Click() Handles btnClose.Click
        ' Commits any open cell edit first, so a typed duration reaches its operation before
        ' closing.
        grdOps.CommitEdit()
        Me.Close()
    End Sub

End Class
End Namespace
