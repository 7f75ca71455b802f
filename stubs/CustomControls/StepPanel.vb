' Stand-in for the control library's step panel: the bound step (DataContext = SynStep) with its
' branch and step names to edit, its reaction, operations, and buttons for the app's requests.
Namespace BririVel.ChemProject.CustomControls
    Public Class StepPanel
        Inherits UserControl

        Private ReadOnly mBranchName As New TextBox With {.Width = 150}
        Private ReadOnly mStepName As New TextBox With {.Width = 150}
        Private ReadOnly mInfo As New TextBlock With {.Margin = New Thickness(4), .TextWrapping = TextWrapping.Wrap}
        Private ReadOnly mButtons As WrapPanel
        Private mStep As SynStep
        Private ReadOnly mWatched As New List(Of INotifyPropertyChanged)

        ''' <summary>The drawing editor options used for the step dialogs.</summary>
        Public Property CbDrawProperties As BririVel.BririVelDraw.EditorOptions

        ''' <summary>selIndex is the field to focus: 0 step name, 1 reactant, 2 reactant MW, 3 product, 4 product MW, 5 yield.</summary>
        Public Event RequestEditStep(sender As Object, reqStep As SynStep, selIndex As Integer)
        ''' <summary>insertToIndex: 0-based position, or -1 to append.</summary>
        Public Event RequestAddOperation(sender As Object, reqStep As SynStep, insertToIndex As Integer)
        Public Event RequestChangeOpType(sender As Object, reqOp As Operation)
        Public Event SetWaitCursor(sender As Object, isWaiting As Boolean)

        Public Sub New()
            mBranchName.SetBinding(TextBox.TextProperty, "ParentBranch.Name")
            mStepName.SetBinding(TextBox.TextProperty, "Name")
            mButtons = NewRow(NewButton("Edit step ...", AddressOf EditStep),
                              NewButton("Add operation ...", Sub() If mStep IsNot Nothing Then RaiseEvent RequestAddOperation(Me, mStep, -1)),
                              NewButton("Change operation type ...", AddressOf ChangeOpType))
            mButtons.IsEnabled = False
            Dim panel As New StackPanel
            panel.Children.Add(NewRow(New Label With {.Content = "Branch"}, mBranchName, New Label With {.Content = "Step"}, mStepName))
            panel.Children.Add(mInfo)
            panel.Children.Add(mButtons)
            Content = panel
            AddHandler DataContextChanged, AddressOf StepChanged
        End Sub

        Public Sub ActivateControls()
            mButtons.IsEnabled = True
        End Sub

        Public Sub EditStepName()
            mStepName.Focus()
            mStepName.SelectAll()
        End Sub

        Public Sub EditBranchName()
            mBranchName.Focus()
            mBranchName.SelectAll()
        End Sub

        ''' <summary>Shows the step's reaction, yield and operations again.</summary>
        Public Sub UpdateOperationSequence()
            Watch()
            If mStep Is Nothing Then
                mInfo.Text = ""
                Return
            End If
            mInfo.Text = String.Format("{0} ({1:0.00}) → {2} ({3:0.00}), yield {4}" & vbNewLine & "Operations: {5}",
                                       mStep.StartingMaterial?.Name, mStep.StartingMaterial?.Molweight, mStep.Product?.Name,
                                       mStep.Product?.Molweight, mStep.Yield,
                                       String.Join(" → ", mStep.Operations.AsObservableCollection.Select(Function(o) o.Name)))
        End Sub

        ''' <summary>Follows the step, its reactant, product and operations, so the text shows their current values.</summary>
        Private Sub Watch()
            For Each item In mWatched
                RemoveHandler item.PropertyChanged, AddressOf StepPropertyChanged
            Next
            mWatched.Clear()
            If mStep IsNot Nothing Then
                mWatched.AddRange(New INotifyPropertyChanged() {mStep, mStep.StartingMaterial, mStep.Product}.Where(Function(x) x IsNot Nothing))
                mWatched.AddRange(mStep.Operations.AsObservableCollection)
            End If
            For Each item In mWatched
                AddHandler item.PropertyChanged, AddressOf StepPropertyChanged
            Next
        End Sub

        Private Sub StepChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            mStep = TryCast(DataContext, SynStep)
            UpdateOperationSequence()
        End Sub

        Private Sub StepPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            UpdateOperationSequence()
        End Sub

        Private Sub EditStep()
            If mStep Is Nothing Then Return
            RaiseEvent SetWaitCursor(Me, True)
            Try
                RaiseEvent RequestEditStep(Me, mStep, 0)
            Finally
                RaiseEvent SetWaitCursor(Me, False)
            End Try
        End Sub

        ''' <summary>For the operation shown for the step (IsSelectedOrFirstDefault), else its first.</summary>
        Private Sub ChangeOpType()
            If mStep Is Nothing Then Return
            Dim ops = mStep.Operations.AsObservableCollection
            RaiseEvent RequestChangeOpType(Me, If(ops.FirstOrDefault(Function(o) o.IsSelectedOrFirstDefault), ops.First))
            UpdateOperationSequence()
        End Sub
    End Class
End Namespace
