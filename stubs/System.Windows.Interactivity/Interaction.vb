' Stand-in for the behaviours package of this namespace (not served here): Behavior(Of T)
' and the attached Interaction.Behaviors collection, so XAML can write
' <i:Interaction.Behaviors><b:SomeBehavior/></i:Interaction.Behaviors>.
Namespace System.Windows.Interactivity

    ''' <summary>Untyped base, so one collection can hold behaviours of any element type.</summary>
    Public MustInherit Class Behavior
        Inherits DependencyObject
        Friend MustOverride Sub Attach(obj As DependencyObject)
    End Class

    ''' <summary>A behaviour attached to one element of type T.</summary>
    Public MustInherit Class Behavior(Of T As DependencyObject)
        Inherits Behavior

        Private mObj As T

        Protected ReadOnly Property AssociatedObject As T
            Get
                Return mObj
            End Get
        End Property

        ''' <summary>Runs once AssociatedObject is set.</summary>
        Protected Overridable Sub OnAttached()
        End Sub

        ''' <summary>Runs when the behaviour is removed; nothing removes one here.</summary>
        Protected Overridable Sub OnDetaching()
        End Sub

        Friend Overrides Sub Attach(obj As DependencyObject)
            mObj = DirectCast(obj, T)
            OnAttached()
        End Sub
    End Class

    ''' <summary>The behaviours of one element; each is attached when added.</summary>
    Public Class BehaviorCollection
        Inherits Collection(Of Behavior)

        Private ReadOnly mOwner As DependencyObject

        Friend Sub New(owner As DependencyObject)
            mOwner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As Behavior)
            MyBase.InsertItem(index, item)
            item.Attach(mOwner)
        End Sub
    End Class

    Public NotInheritable Class Interaction
        ' Registered under another name, so XAML adds to the collection from GetBehaviors
        ' instead of setting the property.
        Private Shared ReadOnly BehaviorsStore As DependencyProperty = DependencyProperty.RegisterAttached(
            "BehaviorsStore", GetType(BehaviorCollection), GetType(Interaction))

        ''' <summary>The element's behaviours, made on first use.</summary>
        Public Shared Function GetBehaviors(obj As DependencyObject) As BehaviorCollection
            Dim c = CType(obj.GetValue(BehaviorsStore), BehaviorCollection)
            If c Is Nothing Then
                c = New BehaviorCollection(obj)
                obj.SetValue(BehaviorsStore, c)
            End If
            Return c
        End Function
    End Class
End Namespace
