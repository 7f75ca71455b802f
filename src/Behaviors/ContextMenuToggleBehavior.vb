Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interactivity
Imports System.Windows.Controls.Primitives

Namespace Behaviors
''' ------------------------------------------------------------------------------------
''' <summary>
''' a PopupBehavior that sets the IsChecked property of the AssociatedObject (ToggleButton)
''' to the ToggleButtons ContextMenu's Visibility
''' </summary>
Friend Class ContextMenuToggleBehavior
    Inherits Behavior(Of ToggleButton)

    Private MenusOpenCount As Long

    Private mIsPopuped As Boolean

    Private TargetToggleButton As ToggleButton
    ''' -------------------------------------------------------------------------------------
    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        ' Passing True subscribes even to handled events. ToggleButton marks the mouse-down of its
        ' click as handled, so without this the handler would not run on a left click.
        AssociatedObject.AddHandler(
                                    Button.MouseDownEvent, New RoutedEventHandler(AddressOf ToggleButtonMouseDownHandler),
                                    True
                                    )
    End Sub


    ''' ----------------------------------------------------------------------------------
    ''' <summary>
    ''' if ToggleButton has a ContextMenu, opens it below the button
    ''' </summary>
    Private Sub ToggleButtonMouseDownHandler(sender As Object, e As RoutedEventArgs)
        'if the sender is a button and it's context menu is not visible then...
        Dim clickedButton As ToggleButton = TryCast(sender, ToggleButton)
        ' The mIsPopuped check stops a second press while the menu is open from reopening it and
        ' adding another Closed handler.
        If clickedButton IsNot Nothing AndAlso clickedButton.ContextMenu IsNot Nothing AndAlso mIsPopuped = False Then
            TargetToggleButton = Me.AssociatedObject
            'initialize checked state of the ToggleButton to True
            clickedButton.IsChecked = True
            'add handler for close event of its ContextMenu
            clickedButton.ContextMenu.AddHandler(ContextMenu.ClosedEvent, New RoutedEventHandler(AddressOf ToggleButtonMenuClosedHandler), True)
            'increment the number of opened menus for the object
            System.Threading.Interlocked.Increment(MenusOpenCount)
            'set the placement target of the ToggleButtons menu 
            clickedButton.ContextMenu.PlacementTarget = clickedButton
            'set the placement (positioning) of the popup menu to Bottom
            clickedButton.ContextMenu.Placement = Primitives.PlacementMode.Bottom
            'open the ToggleButtons menu 
            clickedButton.ContextMenu.IsOpen = True
            'set popup state to true
            mIsPopuped = True
        End If

    End Sub
    ''' -------------------------------------------------------------------------------------
    Protected Overrides Sub OnDetaching()
        MyBase.OnDetaching()

        ' A new delegate over the same method and instance matches the one added in OnAttached, so
        ' this still unsubscribes it.
        AssociatedObject.RemoveHandler(
                                Button.MouseDownEvent,
                                New RoutedEventHandler(AddressOf ToggleButtonMouseDownHandler)
                                )
    End Sub

    ''' -------------------------------------------------------------------------------------
    ''' <summary>
    ''' handles the closed event of the ToggleButtons contextmenu
    ''' </summary>
    Private Sub ToggleButtonMenuClosedHandler(sender As Object, e As RoutedEventArgs)
        ' Unchecks the button the menu belongs to, so its pressed state follows the menu's
        ' visibility.
        If Not IsNothing(TargetToggleButton) Then
            TargetToggleButton.IsChecked = False
        End If
        ' Cleared so that the next mouse-down opens the menu again.
        mIsPopuped = False

        Dim closedMenu As ContextMenu = TryCast(sender, ContextMenu)
        If closedMenu IsNot Nothing Then
            ' Each mouse-down adds a fresh Closed handler, so removing it on every close keeps one
            ' subscription per opening.
            closedMenu.RemoveHandler(ContextMenu.ClosedEvent, New RoutedEventHandler(AddressOf ToggleButtonMenuClosedHandler))
            System.Threading.Interlocked.Decrement(MenusOpenCount)
        End If
    End Sub

End Class
End Namespace
