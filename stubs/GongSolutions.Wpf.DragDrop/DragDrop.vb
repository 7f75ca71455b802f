' Stand-in for the drag-and-drop package of this namespace (not served here): only
' what the ELN import dialog uses. Items are dragged from one list and dropped on another;
' the drop goes to the target's DropHandler.
Namespace GongSolutions.Wpf.DragDrop

    ''' <summary>What is dragged: the item, or a List(Of item type) when several are selected.</summary>
    Public Class DragInfo
        ''' <summary>ItemsSource of the list the drag started from.</summary>
        Public Property SourceCollection As Object
        ''' <summary>Index of the (first) dragged item in the source list.</summary>
        Public Property SourceIndex As Integer
        Public Property Data As Object
    End Class

    Public Class DropInfo
        Public Property Data As Object
        ''' <summary>ItemsSource of the list dropped on.</summary>
        Public Property TargetCollection As Object
        ''' <summary>Index of the item under the mouse, +1 in its lower half; Count below the last item.</summary>
        Public Property InsertIndex As Integer
        Public Property DragInfo As DragInfo
    End Class

    ''' <summary>Receives the drops on a list whose DragDrop.DropHandler it is.</summary>
    Public Interface IDropTarget
        ''' <summary>
        ''' The package's IDropTarget also declares DragOver, in which the handler sets the drop
        ''' effects and can refuse a drop; this stub's interface has only Drop.
        ''' </summary>
        Sub Drop(dropInfo As DropInfo)
    End Interface

    ''' <summary>Attached properties for an ItemsControl (e.g. ListBox): IsDragSource, IsDropTarget, DropHandler.</summary>
    Public NotInheritable Class DragDrop
        Public Shared ReadOnly IsDragSourceProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "IsDragSource", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False, AddressOf IsDragSourceChanged))
        Public Shared ReadOnly IsDropTargetProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "IsDropTarget", GetType(Boolean), GetType(DragDrop), New PropertyMetadata(False, AddressOf IsDropTargetChanged))
        ''' <summary>
        ''' In this stub a list with no DropHandler refuses every drop, because TargetDragOver then
        ''' gives None and TargetDrop returns; the package instead falls back to its default
        ''' handler, which inserts the dragged items itself.
        ''' </summary>
        Public Shared ReadOnly DropHandlerProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "DropHandler", GetType(IDropTarget), GetType(DragDrop))

        ' One mouse, one drag at a time.
        Private Shared mStart As Point
        Private Shared mStartItem As Object
        Private Shared mDrag As DragInfo

        Public Shared Function GetIsDragSource(o As DependencyObject) As Boolean
            Return CBool(o.GetValue(IsDragSourceProperty))
        End Function
        Public Shared Sub SetIsDragSource(o As DependencyObject, value As Boolean)
            o.SetValue(IsDragSourceProperty, value)
        End Sub
        Public Shared Function GetIsDropTarget(o As DependencyObject) As Boolean
            Return CBool(o.GetValue(IsDropTargetProperty))
        End Function
        Public Shared Sub SetIsDropTarget(o As DependencyObject, value As Boolean)
            o.SetValue(IsDropTargetProperty, value)
        End Sub
        Public Shared Function GetDropHandler(o As DependencyObject) As IDropTarget
            Return CType(o.GetValue(DropHandlerProperty), IDropTarget)
        End Function
        Public Shared Sub SetDropHandler(o As DependencyObject, value As IDropTarget)
            o.SetValue(DropHandlerProperty, value)
        End Sub

        Private Shared Sub IsDragSourceChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim ic = TryCast(o, ItemsControl)
            If ic Is Nothing Then Return
            RemoveHandler ic.PreviewMouseLeftButtonDown, AddressOf SourceMouseDown
            RemoveHandler ic.PreviewMouseMove, AddressOf SourceMouseMove
            If CBool(e.NewValue) Then
                AddHandler ic.PreviewMouseLeftButtonDown, AddressOf SourceMouseDown
                AddHandler ic.PreviewMouseMove, AddressOf SourceMouseMove
            End If
        End Sub

        Private Shared Sub IsDropTargetChanged(o As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim ic = TryCast(o, ItemsControl)
            If ic Is Nothing Then Return
            ic.AllowDrop = CBool(e.NewValue)
            RemoveHandler ic.DragOver, AddressOf TargetDragOver
            RemoveHandler ic.Drop, AddressOf TargetDrop
            If ic.AllowDrop Then
                AddHandler ic.DragOver, AddressOf TargetDragOver
                AddHandler ic.Drop, AddressOf TargetDrop
            End If
        End Sub

        ''' <summary>The container (e.g. ListBoxItem) of the list that holds the element, or Nothing.</summary>
        Private Shared Function ContainerAt(ic As ItemsControl, element As Object) As FrameworkElement
            Dim d = TryCast(element, DependencyObject)
            If d Is Nothing Then Return Nothing
            Return TryCast(ItemsControl.ContainerFromElement(ic, d), FrameworkElement)
        End Function

        Private Shared Sub SourceMouseDown(sender As Object, e As MouseButtonEventArgs)
            Dim ic As ItemsControl = sender
            Dim c = ContainerAt(ic, e.OriginalSource)
            mStartItem = If(c Is Nothing, Nothing, ic.ItemContainerGenerator.ItemFromContainer(c))
            mStart = e.GetPosition(ic)
        End Sub

        Private Shared Sub SourceMouseMove(sender As Object, e As MouseEventArgs)
            Dim ic As ItemsControl = sender
            If e.LeftButton <> MouseButtonState.Pressed OrElse mStartItem Is Nothing OrElse mDrag IsNot Nothing Then Return
            Dim moved = e.GetPosition(ic) - mStart
            If Math.Abs(moved.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso
               Math.Abs(moved.Y) < SystemParameters.MinimumVerticalDragDistance Then Return

            Dim info As New DragInfo With {.SourceCollection = ic.ItemsSource, .Data = mStartItem,
                                           .SourceIndex = ic.Items.IndexOf(mStartItem)}
            Dim lb = TryCast(ic, ListBox)
            If lb IsNot Nothing AndAlso lb.SelectedItems.Count > 1 AndAlso lb.SelectedItems.Contains(mStartItem) Then
                ' Several selected: a typed List of them, in list order.
                Dim list As IList = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(ItemType(ic.ItemsSource)))
                For Each item In ic.Items
                    If lb.SelectedItems.Contains(item) Then list.Add(item)
                Next
                info.Data = list
                info.SourceIndex = ic.Items.IndexOf(list(0))
            End If
            mStartItem = Nothing
            mDrag = info
            Try
                System.Windows.DragDrop.DoDragDrop(ic, New DataObject(GetType(DragInfo).FullName, info), DragDropEffects.Move)
            Finally
                mDrag = Nothing
            End Try
        End Sub

        ''' <summary>T of the source's IList(Of T), else Object.</summary>
        Private Shared Function ItemType(source As Object) As Type
            If source IsNot Nothing Then
                For Each t In source.GetType().GetInterfaces()
                    If t.IsGenericType AndAlso t.GetGenericTypeDefinition() Is GetType(IList(Of )) Then Return t.GetGenericArguments()(0)
                Next
            End If
            Return GetType(Object)
        End Function

        Private Shared Sub TargetDragOver(sender As Object, e As DragEventArgs)
            ' Any drag started by this stub gets Move here whenever a handler is set, without
            ' asking the handler; in the package, the handler's DragOver decides the effects.
            e.Effects = If(mDrag IsNot Nothing AndAlso GetDropHandler(sender) IsNot Nothing, DragDropEffects.Move, DragDropEffects.None)
            e.Handled = True
        End Sub

        Private Shared Sub TargetDrop(sender As Object, e As DragEventArgs)
            Dim ic As ItemsControl = sender
            Dim handler = GetDropHandler(ic)
            If mDrag Is Nothing OrElse handler Is Nothing Then Return
            Dim index = ic.Items.Count
            Dim c = ContainerAt(ic, e.OriginalSource)
            If c IsNot Nothing Then
                index = ic.ItemContainerGenerator.IndexFromContainer(c)
                ' The halfway test here uses only the vertical position, for every list; the
                ' package uses the horizontal position in horizontally laid-out lists.
                If e.GetPosition(c).Y > c.ActualHeight / 2 Then index += 1
            End If
            e.Handled = True
            handler.Drop(New DropInfo With {.Data = mDrag.Data, .TargetCollection = ic.ItemsSource,
                                            .InsertIndex = index, .DragInfo = mDrag})
        End Sub
    End Class
End Namespace
