' Stand-in for the control library's synthesis tree: branches > steps > operations of the bound
' Synthesis (DataContext), with one context menu that raises each request of the app.
Namespace BririVel.ChemProject.CustomControls
    Public Class SynthesisTree
        Inherits UserControl

        Private ReadOnly mTree As New TreeView
        Private ReadOnly mNameTemplate As New DataTemplate

        ''' <summary>The material panel of the same view.</summary>
        Public Property MaterialsPanel As MatSourcePanel

        ''' <summary>item is the selected TreeViewItem; its Header is a Branch, SynStep or Operation.</summary>
        Public Event ItemSelected(sender As Object, item As Object)
        Public Event RequestDeleteBranch(sender As Object, branch As Branch)
        Public Event RequestPasteBranchAfter(sender As Object, branch As Branch)
        Public Event RequestRenameStep(sender As Object, reqStep As SynStep)
        Public Event RequestRenameBranch(sender As Object, branch As Branch)
        Public Event RequestBranchToSynth(sender As Object, branch As Branch)
        ''' <summary>isInsert True: a new first step before reqStep; False: a new step after it.</summary>
        Public Event RequestAddStep(sender As Object, reqStep As SynStep, isInsert As Boolean)
        Public Event RequestDeleteFirstStep(sender As Object, reqStep As SynStep)
        Public Event RequestDeleteLastStep(sender As Object, reqStep As SynStep)
        ''' <summary>insertToIndex: 0-based position, or -1 to append.</summary>
        Public Event RequestAddOperation(sender As Object, reqStep As SynStep, insertToIndex As Integer)
        Public Event RequestChangeOpType(sender As Object, reqOp As Operation)
        Public Event OperationDeleted(sender As Object, reqStep As SynStep)

        Public Sub New()
            Dim name As New FrameworkElementFactory(GetType(TextBlock))
            name.SetBinding(TextBlock.TextProperty, New Binding("Name"))
            mNameTemplate.VisualTree = name
            Content = mTree
            mTree.ContextMenu = New ContextMenu
            AddHandler mTree.ContextMenu.Opened, AddressOf MenuOpened
            AddHandler mTree.SelectedItemChanged, Sub() If mTree.SelectedItem IsNot Nothing Then RaiseEvent ItemSelected(Me, mTree.SelectedItem)
            AddHandler mTree.PreviewMouseRightButtonDown, AddressOf SelectUnderMouse
            AddHandler DataContextChanged, Sub() Rebuild()

            AddMenu("Insert step before", Function(s As SynStep) s.PreviousStep Is Nothing, Sub(s) RaiseEvent RequestAddStep(Me, s, True))
            AddMenu("Append step after", Function(s As SynStep) s.NextStep Is Nothing, Sub(s) RaiseEvent RequestAddStep(Me, s, False))
            AddMenu("Rename step", Function(s As SynStep) True, Sub(s) RaiseEvent RequestRenameStep(Me, s))
            AddMenu("Delete step", Function(s As SynStep) s.ParentBranch.StepCount > 1 AndAlso (s.PreviousStep Is Nothing OrElse s.NextStep Is Nothing),
                    Sub(s)
                        If s.PreviousStep Is Nothing Then RaiseEvent RequestDeleteFirstStep(Me, s) Else RaiseEvent RequestDeleteLastStep(Me, s)
                    End Sub)
            AddMenu("Append operation", Function(s As SynStep) True, Sub(s) RaiseEvent RequestAddOperation(Me, s, -1))
            AddMenu("Insert operation before", Function(o As Operation) True,
                    Sub(o) RaiseEvent RequestAddOperation(Me, o.ParentStep, o.ParentStep.Operations.AsObservableCollection.IndexOf(o)))
            AddMenu("Change operation type", Function(o As Operation) True, Sub(o) RaiseEvent RequestChangeOpType(Me, o))
            AddMenu("Delete operation", Function(o As Operation) o.ParentStep.Operations.Count > 1,
                    Sub(o)
                        Dim stp = o.ParentStep
                        o.Delete()
                        RaiseEvent OperationDeleted(Me, stp)
                        stp.Operations(1).IsSelected = True
                    End Sub)
            AddMenu("Rename branch", Function(b As Branch) True, Sub(b) RaiseEvent RequestRenameBranch(Me, b))
            AddMenu("Copy branch", Function(b As Branch) True, Sub(b) b.Copy())
            AddMenu("Paste branch after", Function(b As Branch) b.ParentSynthesis.Branches.CanPaste, Sub(b) RaiseEvent RequestPasteBranchAfter(Me, b))
            AddMenu("Delete branch", Function(b As Branch) b.ParentSynthesis.Branches.AsObservableCollection.IndexOf(b) > 0,
                    Sub(b) RaiseEvent RequestDeleteBranch(Me, b))
            AddMenu("Save branch as synthesis ...", Function(b As Branch) True, Sub(b) RaiseEvent RequestBranchToSynth(Me, b))
        End Sub

        ''' <summary>The Branch, SynStep or Operation of the selected item.</summary>
        Private ReadOnly Property Selected As Object
            Get
                Return TryCast(mTree.SelectedItem, TreeViewItem)?.Header
            End Get
        End Property

        ''' <summary>A menu item for a selected T; enabled when the selection is a T and isEnabled says so.</summary>
        Private Sub AddMenu(Of T)(header As String, isEnabled As Func(Of T, Boolean), action As Action(Of T))
            Dim mi As New MenuItem With {.Header = header}
            mi.Tag = New Func(Of Object, Boolean)(Function(o) TypeOf o Is T AndAlso isEnabled(CType(o, T)))
            AddHandler mi.Click, Sub() If TypeOf Selected Is T Then action(CType(Selected, T))
            mTree.ContextMenu.Items.Add(mi)
        End Sub

        Private Sub MenuOpened(sender As Object, e As RoutedEventArgs)
            For Each mi As MenuItem In mTree.ContextMenu.Items
                mi.Visibility = If(CType(mi.Tag, Func(Of Object, Boolean))(Selected), Visibility.Visible, Visibility.Collapsed)
            Next
        End Sub

        Private Sub SelectUnderMouse(sender As Object, e As MouseButtonEventArgs)
            Dim d = TryCast(e.OriginalSource, DependencyObject)
            While d IsNot Nothing AndAlso TypeOf d IsNot TreeViewItem
                d = If(TypeOf d Is Visual, VisualTreeHelper.GetParent(d), Nothing)
            End While
            If d IsNot Nothing Then CType(d, TreeViewItem).IsSelected = True
        End Sub

        ''' <summary>Builds the items again; runs when the synthesis is bound or one of its lists changes.</summary>
        Private Sub Rebuild()
            mTree.Items.Clear()
            Dim syn = TryCast(DataContext, Synthesis)
            If syn Is Nothing Then Return
            Watch(syn.Branches.AsObservableCollection)
            For Each br In syn.Branches.AsObservableCollection
                Dim brItem = NewItem(br, mTree.Items)
                Watch(br.Steps.AsObservableCollection)
                For Each stp In br.Steps.AsObservableCollection
                    Dim stpItem = NewItem(stp, brItem.Items)
                    Watch(stp.Operations.AsObservableCollection)
                    For Each op In stp.Operations.AsObservableCollection
                        NewItem(op, stpItem.Items)
                        RemoveHandler op.PropertyChanged, AddressOf OperationChanged
                        AddHandler op.PropertyChanged, AddressOf OperationChanged
                    Next
                Next
            Next
        End Sub

        Private Sub Watch(list As INotifyCollectionChanged)
            RemoveHandler list.CollectionChanged, AddressOf ListChanged
            AddHandler list.CollectionChanged, AddressOf ListChanged
        End Sub

        Private Sub ListChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Rebuild()
        End Sub

        Private Function NewItem(header As Object, items As ItemCollection) As TreeViewItem
            Dim item As New TreeViewItem With {.Header = header, .HeaderTemplate = mNameTemplate, .IsExpanded = True}
            items.Add(item)
            Return item
        End Function

        Private Sub OperationChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "IsSelected" AndAlso CType(sender, Operation).IsSelected Then SelectOperation(sender)
        End Sub

        ''' <summary>Selects the item of op, which raises ItemSelected.</summary>
        Public Sub SelectOperation(op As Operation)
            For Each br As TreeViewItem In mTree.Items
                For Each stp As TreeViewItem In br.Items
                    For Each item As TreeViewItem In stp.Items
                        If item.Header Is op Then
                            item.IsSelected = True
                            item.BringIntoView()
                            Return
                        End If
                    Next
                Next
            Next
        End Sub

        Public Sub FocusTree()
            If TypeOf mTree.SelectedItem Is TreeViewItem Then CType(mTree.SelectedItem, TreeViewItem).Focus() Else mTree.Focus()
        End Sub
    End Class
End Namespace
