' Lets the user choose, for each step of a synthesis, one operation whose volume limits that step,
' then turns the limits into runs per step. Clicking an operation cell refills that cell's context
' menu with the step's operations; picking one records it as the step's VolumeLimitingOp and
' starts editing the grid, while "None" or the clear-all link resets the choice. On OK, every step
' with a chosen op and a positive limit gets a run count. LoadSynthesis must come first, because
' every handler reads the Synthesis from DataContext.
Imports System.Windows.Controls
Imports BririVel.ChemProject.SynthesisElements
Imports BririVel.ChemProject.CustomControls

Namespace ChemProject.RunsPerStepWindows
Class RunsPerStepDialog

    Public Sub LoadSynthesis(ByVal o As Synthesis)
        DataContext = o
        ' Starts with the first item of cboBranches selected.
        cboBranches.SelectedIndex = 0
    End Sub

    Private Sub tblRuns_PreviewMouseDown(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles tblRuns.PreviewMouseDown
        ' Only cells tagged "opCol" open the menu; any other click passes on to the grid
        ' untouched.
        If Not e.OriginalSource.tag = "opCol" Then Exit Sub

        Dim locCell As TextBlock = e.OriginalSource
        Dim locSynStep As SynStep = locCell.DataContext

        ' The cell's own menu is emptied and rebuilt on every click, so it always lists the step's
        ' current operations.
        Dim locContextMenu As ContextMenu = locCell.ContextMenu
        locContextMenu.Items.Clear()

        Dim locItem As New MenuItem
        locItem.Header = "None"
        ' This item carries the step itself as its Tag, which is how the shared handler tells it
        ' apart from operation items, whose Tag is an Operation.
        locItem.Tag = locSynStep
        AddHandler locItem.PreviewMouseUp, AddressOf ContextMenu_PreviewMouseUp
        locContextMenu.Items.Add(locItem)
        locContextMenu.Items.Add(New Separator)

        Dim locOp As Operation
        For locIdx = 1 To locSynStep.Operations.Count
            locOp = locSynStep.Operations(locIdx)
            locItem = New MenuItem
            locItem.Header = locIdx.ToString & ": " & locOp.Name
            locItem.Tag = locSynStep.Operations(locIdx)
            ' Operations with zero effective volume stay listed but cannot be chosen.
            If locOp.EffectiveVolume = 0 Then locItem.IsEnabled = False
            AddHandler locItem.PreviewMouseUp, AddressOf ContextMenu_PreviewMouseUp
            locContextMenu.Items.Add(locItem)
        Next

        locContextMenu.IsOpen = True
        locContextMenu = Nothing
        ' Handling the event keeps the grid from acting on this mouse down as well.
        e.Handled = True
    End Sub

    Private Sub ContextMenu_PreviewMouseUp(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        If TypeOf sender.Tag Is SynStep Then
            Dim locSynStep As SynStep = sender.Tag
            ' The old limiting op has its limit reset to 0 before the step lets go of it.
            If Not IsNothing(locSynStep.VolumeLimitingOp) Then
                locSynStep.VolumeLimitingOp.UpperVolumeLimit = 0
                locSynStep.VolumeLimitingOp = Nothing
            End If
        Else
            Dim locOp As Operation = sender.Tag
            locOp.ParentStep.VolumeLimitingOp = locOp
            ' The row is found by walking ItemsSource up to the op's parent step; the cell at
            ' column index 2 of that row is then put into edit mode so a value can be typed at
            ' once.
            Dim locRow As Integer = 0
            For Each locStep In tblRuns.ItemsSource
                If locStep Is locOp.ParentStep Then
                    Exit For
                Else
                    locRow += 1
                End If
            Next

            WPFHelper.SelectCell(tblRuns, locRow, 2)
            tblRuns.BeginEdit()
        End If
    End Sub

    Private Sub lnkClearAll_PreviewMouseDown() Handles lnkClearAll.PreviewMouseDown
        If MsgBox("This will clear all limiting volume specifications" & vbCrLf &
                  "throughout the current synthesis. The current runs" & vbCrLf &
                  "per step assignments of unit ops are not affected." & vbCrLf &
                  vbCrLf &
                  "Would you like to continue?",
                  MsgBoxStyle.OkCancel + MsgBoxStyle.Question,
                  "Runs per step") = MsgBoxResult.Ok Then
            Dim locSynthesis As Synthesis = DataContext
            For Each locBranch In locSynthesis.Branches.AsObservableCollection
                For Each locStep In locBranch.Steps.AsObservableCollection
                    ' The same reset as the "None" item, applied to every step of every branch
                    ' once the user confirms.
                    If Not IsNothing(locStep.VolumeLimitingOp) Then
                        locStep.VolumeLimitingOp.UpperVolumeLimit = 0
                        locStep.VolumeLimitingOp = Nothing
                    End If
                Next
            Next
        End If
    End Sub

    Private Sub btnOk_Click() Handles btnOk.Click
        Dim locSynthesis As Synthesis = DataContext
        For Each locBranch In locSynthesis.Branches.AsObservableCollection
            For Each locStep In locBranch.Steps.AsObservableCollection
                Dim locOp As Operation = locStep.VolumeLimitingOp
                ' Steps with no chosen op, or whose limit is still 0, keep their current runs per
                ' step.
                If Not IsNothing(locOp) AndAlso locOp.UpperVolumeLimit > 0 Then
                    ' The fewest runs that keep each within the limit, at least one. For example,
                    ' 250/100 gives 3, and 200/100 gives 2.
                    Dim locRunsPerStep As Double = Math.Max(1, Math.Ceiling(locOp.EffectiveVolume / locOp.UpperVolumeLimit))
                    ' With rdoAssignSingle checked, only the limiting op gets the run count and
                    ' the other ops of the step lose their limits; otherwise every op in the step
                    ' gets the same count.
                    If rdoAssignSingle.IsChecked Then
                        locOp.RunsPerStep = locRunsPerStep
                        For Each op In locStep.Operations.AsObservableCollection
                            If op Is locOp Then
                                op.RunsPerStep = locRunsPerStep
                            Else
                                op.UpperVolumeLimit = 0
                            End If
                        Next
                    Else
                        For Each op In locStep.Operations.AsObservableCollection
                            op.RunsPerStep = locRunsPerStep
                            If op IsNot locOp Then op.UpperVolumeLimit = 0
                        Next
                    End If
                End If
            Next
        Next
        DialogResult = True
        Close()

    End Sub

    Private Sub btnCancel_Click() Handles btnCancel.Click
        DialogResult = False
        Close()
    End Sub

End Class
End Namespace
