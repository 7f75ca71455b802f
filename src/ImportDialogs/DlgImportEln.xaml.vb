Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports GongSolutions.Wpf.DragDrop
Imports BririVel.ChemProject.CustomControls
Imports BririVel.ChemProject.CustomControls.ExperimentImport
Namespace ImportDialogs
    Partial Class ElnImportDialog
        ''' <summary>
        ''' Shared, so one collection serves every instance and outlives the dialog. SetOperations
        ''' must run before the window loads, or Loaded binds the list to Nothing.
        ''' </summary>
        Private Shared _operationInfo As ObservableCollection(Of UnitOpInfo)

#Region "Window Events"
        Public Sub New()
            MyBase.New()

            'This call is required by the designer.
            InitializeComponent()

            'External Drag/Drop events
            AddHandler ElnImportDragDropHandler.ItemDropped, AddressOf Me.ItemDropped
        End Sub

        Private Sub DlgImportFromELN_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
            ' Binding happens on Loaded so the list shows whatever SetOperations stored before
            ' ShowDialog.
            DataContext = GetOperations()
        End Sub

        'this routine runs after the window is loaded and rendered, not during the loaded event
        Private Sub DlgImportFromELN_ContentRendered(sender As Object, e As EventArgs) Handles MyBase.ContentRendered
            chkShowPrices.IsChecked = My.Settings.ElnAssignPrices
            ' Needed even after setting IsChecked, because setting it to False from its default
            ' False raises no Unchecked event.
            ElnOpMaterialsCtrl.SetPriceVisibility(My.Settings.ElnAssignPrices)
        End Sub

        Private Sub DlgImportFromELN_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
            ' The drop event is shared, so its delegate keeps this instance reachable until
            ' removed here.
            RemoveHandler ElnImportDragDropHandler.ItemDropped, AddressOf Me.ItemDropped
        End Sub

        'The actual experimental operations collection to manipulate (from the outside, through the getter/setter)
        Public Function GetOperations() As ObservableCollection(Of UnitOpInfo)
            Return _operationInfo
        End Function

        Public Sub SetOperations(value As ObservableCollection(Of UnitOpInfo))
            _operationInfo = value
            ElnOpMaterialsCtrl.OperationData = _operationInfo
        End Sub

        Private Sub chkShowPrices_Changed(sender As Object, e As RoutedEventArgs) Handles chkShowPrices.Checked, chkShowPrices.Unchecked
            ElnOpMaterialsCtrl.SetPriceVisibility(chkShowPrices.IsChecked.Value)
            My.Settings.ElnAssignPrices = chkShowPrices.IsChecked.Value
        End Sub
#End Region

#Region "Drag & Drop Events"
        'Allow drop of MaterialInfo object into one of the materials list windows
        Private Sub ItemDropped(sender As Object, dropInfo As DropInfo)
            Dim aData As Object = dropInfo.Data
            Dim aCollection As ObservableCollection(Of MaterialInfo) = dropInfo.TargetCollection

            If TypeOf aData Is MaterialInfo Then
                'a single MaterialInfo object is being dragged
                Dim aSourceCollection As ObservableCollection(Of MaterialInfo) = dropInfo.DragInfo.SourceCollection
                ' Remove drops the first matching reference, which sets the order. Moving down,
                ' [A,B,C] with A to 2: insert gives [A,B,A,C], remove gives [B,A,C]. Moving up,
                ' inserting first would put the copy ahead of the original, and Remove would take
                ' the copy.
                If dropInfo.InsertIndex > dropInfo.DragInfo.SourceIndex Then
                    'move down: inserst first since drop index is of the previous item
                    aCollection.Insert(dropInfo.InsertIndex, aData)
                    aSourceCollection.Remove(dropInfo.DragInfo.Data)
                Else
                    'move up, or same collection but inserted at the same spot
                    aSourceCollection.Remove(dropInfo.DragInfo.Data)
                    aCollection.Insert(dropInfo.InsertIndex, aData)
                End If

            ElseIf TypeOf aData Is IList(Of MaterialInfo) Then
                'iterating through collection of MaterialInfo objects, there is more than one selected object.
                Dim aIdx As Integer = 0
                ' Each item goes in after the one dropped before it, so the items keep their order.
                Dim aInsertIdx As Integer = dropInfo.InsertIndex
                Dim aSourceCollection As ObservableCollection(Of MaterialInfo) = dropInfo.DragInfo.SourceCollection
                For Each aItem As MaterialInfo In CType(aData, List(Of MaterialInfo))
                    If dropInfo.InsertIndex > dropInfo.DragInfo.SourceIndex Then
                        'move down: inserst first since drop index is of the previous item
                        aCollection.Insert(aInsertIdx, aItem)
                        ' aIdx pairs each dropped item with its entry in DragInfo.Data.
                        aSourceCollection.Remove(dropInfo.DragInfo.Data(aIdx))
                    Else
                        'move up, or same collection but inserted at the same spot
                        aSourceCollection.Remove(dropInfo.DragInfo.Data(aIdx))
                        aCollection.Insert(aInsertIdx, aItem)
                    End If
                    aInsertIdx = aCollection.IndexOf(aItem) + 1

                    aIdx += 1
                Next
            End If

        End Sub
#End Region

#Region "Operations"
        Private Sub btnAddOp_Click(sender As Object, e As RoutedEventArgs) Handles btnAddOp.Click
            'show popup dialog where to add the operation (before/after which one)
            Dim aDlgSelectOp As New OperationDialogs.NewOperationDialog
            aDlgSelectOp.Owner = Me
            ' ShowDialog returns a nullable Boolean, and Nothing counts as not accepted.
            If aDlgSelectOp.ShowDialog Then
                'user has selected operation to add and spot.
                'since we set this up as a grid, just add a panel at random, and then it will resort itself
                Dim aOp As New UnitOpInfo
                aOp.UnitOpType = aDlgSelectOp.GetSelectedOperation()
                ' The ItemsControl is bound to this same collection, so the new panel appears
                ' without rebinding.
                _operationInfo.Add(aOp)
            End If
            aDlgSelectOp = Nothing
        End Sub
#End Region

#Region "OK and Close Window Events"
        Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
            Dim aOpList = GetOperations()
            StripEmptyOperations(aOpList)
            ' Re-stores the list so ElnOpMaterialsCtrl sees the trimmed operations before prices
            ' are cleared.
            SetOperations(aOpList)

            'if there are no prices to include, then strip out all prices from the materials imported so system can
            'make a better guess at the price later on
            If chkShowPrices.IsChecked = False Then
                aOpList = GetOperations()
                ClearPrices(aOpList)
                SetOperations(aOpList)
            End If

            DialogResult = True
            Close()
        End Sub

        ''' <summary>
        ''' Drags and added operations have already changed the shared collection in place.
        ''' Cancelling does not revert them.
        ''' </summary>
        Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
            DialogResult = False
            Close()
        End Sub
#End Region

    End Class

End Namespace
