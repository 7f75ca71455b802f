' Stand-ins for the control library's ELN import pieces: the materials list of one imported
' operation, whose items are dragged between operations, and the drop handler behind it.
Imports GongSolutions.Wpf.DragDrop
Imports BririVel.ChemProject.CustomControls.ExperimentImport
Namespace BririVel.ChemProject.CustomControls

    ''' <summary>
    ''' The materials of one imported operation (DataContext = UnitOpInfo), which can be dragged to
    ''' another operation's list. Place it in the dialog's ItemTemplate.
    ''' </summary>
    Public Class ElnOpMaterialsCtrl
        Inherits UserControl

        Private Shared ReadOnly Shown As New List(Of ElnOpMaterialsCtrl)
        Private Shared mShowPrices As Boolean = True
        Private ReadOnly mView As New GridView
        Private ReadOnly mPriceColumn As New GridViewColumn With {.Header = "Price (/kg)", .DisplayMemberBinding = New Binding("Price")}

        ''' <summary>The operations of the import dialog (set by it).</summary>
        Public Shared Property OperationData As ObservableCollection(Of UnitOpInfo)

        ''' <summary>Shows or hides the price column of every list.</summary>
        Public Shared Sub SetPriceVisibility(visible As Boolean)
            mShowPrices = visible
            For Each c In Shown
                c.ShowPrices()
            Next
        End Sub

        Public Sub New()
            For Each col In {"Name", "CASNo", "Amount", "AmountUnit"}
                mView.Columns.Add(New GridViewColumn With {.Header = col, .DisplayMemberBinding = New Binding(col)})
            Next
            Dim list As New ListView With {.View = mView, .SelectionMode = SelectionMode.Extended, .MinHeight = 60}
            list.SetBinding(ItemsControl.ItemsSourceProperty, "Materials")
            GongSolutions.Wpf.DragDrop.DragDrop.SetIsDragSource(list, True)
            GongSolutions.Wpf.DragDrop.DragDrop.SetIsDropTarget(list, True)
            GongSolutions.Wpf.DragDrop.DragDrop.SetDropHandler(list, ElnImportDragDropHandler.Instance)
            Content = list
            AddHandler Loaded, Sub()
                                   If Not Shown.Contains(Me) Then Shown.Add(Me)
                                   ShowPrices()
                               End Sub
            AddHandler Unloaded, Sub() Shown.Remove(Me)
        End Sub

        Private Sub ShowPrices()
            If mShowPrices AndAlso Not mView.Columns.Contains(mPriceColumn) Then mView.Columns.Add(mPriceColumn)
            If Not mShowPrices Then mView.Columns.Remove(mPriceColumn)
        End Sub
    End Class

    ''' <summary>Drop handler of the material lists: passes every drop on to ItemDropped.</summary>
    Public Class ElnImportDragDropHandler
        Implements IDropTarget

        ''' <summary>The handler the lists use, for XAML {x:Static}.</summary>
        Public Shared ReadOnly Property Instance As New ElnImportDragDropHandler

        Public Shared Event ItemDropped(o As Object, s As DropInfo)

        Public Sub Drop(dropInfo As DropInfo) Implements IDropTarget.Drop
            RaiseEvent ItemDropped(Me, dropInfo)
        End Sub
    End Class
End Namespace
