Namespace BririVel.ChemProject.SynthesisElements

''' <summary>
''' Base of the synthesis elements and price entries: it knows its parent, raises PropertyChanged and marks the
''' owning synthesis (if any) as changed.
''' </summary>
Public MustInherit Class ElementBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Friend Parent As ElementBase

    Friend Function Root() As Synthesis
        Dim e As ElementBase = Me
        While e IsNot Nothing AndAlso TypeOf e IsNot Synthesis
            e = e.Parent
        End While
        Return CType(e, Synthesis)
    End Function

    Friend Sub MarkChanged()
        Dim syn = Root()
        If syn IsNot Nothing Then syn.HasChanges = True
    End Sub

    ''' <summary>Raises PropertyChanged only; selection state is no change to the document.</summary>
    Protected Sub Notify(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Protected Sub SetField(Of T)(ByRef field As T, value As T, name As String)
        If Equals(field, value) Then Return
        field = value
        Notify(name)
        MarkChanged()
    End Sub
End Class

''' <summary>
''' A list of elements: Item is 1-based, AsObservableCollection is the 0-based list the views bind to.
''' Adding an element makes the collection's owner its parent.
''' </summary>
Public Class ElementCollection(Of T As ElementBase)
    Private ReadOnly mItems As New ObservableCollection(Of T)
    Private ReadOnly mOwner As ElementBase

    Friend Sub New(owner As ElementBase)
        mOwner = owner
        AddHandler mItems.CollectionChanged, Sub() mOwner.MarkChanged()
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As T
        Get
            Return mItems(index - 1)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return mItems.Count
        End Get
    End Property

    Public ReadOnly Property AsObservableCollection As ObservableCollection(Of T)
        Get
            Return mItems
        End Get
    End Property

    Friend Function InsertItem(index0 As Integer, element As T) As T
        element.Parent = mOwner
        mItems.Insert(Math.Max(0, Math.Min(index0, mItems.Count)), element)
        Return element
    End Function

    Friend Function AddItem(element As T) As T
        Return InsertItem(mItems.Count, element)
    End Function
End Class

Public Class StepCollection
    Inherits ElementCollection(Of SynStep)
    Friend Sub New(owner As Branch)
        MyBase.New(owner)
    End Sub
End Class

Public Class OperationCollection
    Inherits ElementCollection(Of Operation)
    Friend Sub New(owner As SynStep)
        MyBase.New(owner)
    End Sub

    Public Function Add(type As Synthesis.OperationType, duration As Single, upperVolumeLimit As Single) As Operation
        Return Insert(Count, type, duration, upperVolumeLimit)
    End Function

    ''' <summary>Inserts a new operation at the 0-based position index.</summary>
    Public Function Insert(index As Integer, type As Synthesis.OperationType, duration As Single, upperVolumeLimit As Single) As Operation
        Dim op = InsertItem(index, New Operation With {.Type = type, .Duration = duration, .UpperVolumeLimit = upperVolumeLimit})
        op.AssignId()
        Return op
    End Function
End Class

Public Class MaterialCollection
    Inherits ElementCollection(Of Material)
    Friend Sub New(owner As Operation)
        MyBase.New(owner)
    End Sub

    ''' <summary>Appends a new material row.</summary>
    Public Function Add(name As String) As Material
        Dim mtl = AddItem(New Material(name))
        mtl.AssignId()
        Return mtl
    End Function

    Public Sub Remove(mtl As Material)
        AsObservableCollection.Remove(mtl)
    End Sub
End Class

Public Class BranchCollection
    Inherits ElementCollection(Of Branch)
    ''' <summary>XML of the branch last copied with Branch.Copy, shared by all open syntheses.</summary>
    Friend Shared CopiedBranchXml As XElement

    Friend Sub New(owner As Synthesis)
        MyBase.New(owner)
    End Sub

    Public Function Add(branchName As String, stepName As String, reactantName As String, reactantMW As Single,
                        productName As String, productMW As Single, yield As Single, n As Integer) As Branch
        Dim br = AddItem(New Branch With {.Name = branchName})
        br.Steps.AddItem(SynStep.Create(stepName, reactantName, reactantMW, productName, productMW, yield, n))
        br.Root().RaiseEquivOnlyStepCreated()
        Return br
    End Function

    Public ReadOnly Property CanPaste As Boolean
        Get
            Return CopiedBranchXml IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Inserts a copy of the copied branch at the 0-based position index; renameCopy marks its name
    ''' as a copy. Returns Nothing when no branch was copied.
    ''' </summary>
    Public Function Paste(index As Integer, renameCopy As Boolean) As Branch
        If CopiedBranchXml Is Nothing Then Return Nothing
        Dim br = InsertItem(index, Branch.FromXml(CopiedBranchXml))
        br.RenewIds()
        If renameCopy Then br.Name &= " (copy)"
        Return br
    End Function
End Class

End Namespace
