Namespace BririVel.ChemProject.SynthesisElements

''' <summary>A unit operation of a step, holding the materials it consumes.</summary>
Public Class Operation
    Inherits ElementBase

    Private mType As Synthesis.OperationType
    Private mName As String = ""
    Private mDuration, mUpperVolumeLimit As Single
    Private mRunsPerStep As Integer = 1
    Private mIsSelected, mIsSelectedOrFirstDefault As Boolean

    Public ReadOnly Property Materials As New MaterialCollection(Me)
    Public ReadOnly Property OperationID As Integer

    Friend Sub AssignId()
        _OperationID = Synthesis.NewId()
    End Sub

    Public Property Type As Synthesis.OperationType
        Get
            Return mType
        End Get
        Set(value As Synthesis.OperationType)
            SetField(mType, value, NameOf(Type))
            Notify(NameOf(Name))
        End Set
    End Property

    ''' <summary>The operation's own name, or else the name of its type.</summary>
    Public Property Name As String
        Get
            Return If(mName <> "", mName, mType.ToString.Replace("_", " "))
        End Get
        Set(value As String)
            SetField(mName, value, NameOf(Name))
        End Set
    End Property

    ''' <summary>Duration in hours; 0 when not given.</summary>
    Public Property Duration As Single
        Get
            Return mDuration
        End Get
        Set(value As Single)
            SetField(mDuration, value, NameOf(Duration))
        End Set
    End Property

    ''' <summary>The vessel's volume limit in mL; 0 means no limit.</summary>
    Public Property UpperVolumeLimit As Single
        Get
            Return mUpperVolumeLimit
        End Get
        Set(value As Single)
            SetField(mUpperVolumeLimit, value, NameOf(UpperVolumeLimit))
        End Set
    End Property

    Public Property RunsPerStep As Integer
        Get
            Return mRunsPerStep
        End Get
        Set(value As Integer)
            SetField(mRunsPerStep, value, NameOf(RunsPerStep))
        End Set
    End Property

    ''' <summary>Setting it asks the views to select this operation; it is no change to the document.</summary>
    Public Property IsSelected As Boolean
        Get
            Return mIsSelected
        End Get
        Set(value As Boolean)
            mIsSelected = value
            If value AndAlso Root() IsNot Nothing Then Root().SelectedOperation = Me
            Notify(NameOf(IsSelected))
        End Set
    End Property

    ''' <summary>Marks the operation shown for its step; the caller keeps it to one per step.</summary>
    Public Property IsSelectedOrFirstDefault As Boolean
        Get
            Return mIsSelectedOrFirstDefault
        End Get
        Set(value As Boolean)
            mIsSelectedOrFirstDefault = value
            If value AndAlso Root() IsNot Nothing Then Root().SelectedOperation = Me
            Notify(NameOf(IsSelectedOrFirstDefault))
        End Set
    End Property

    Public ReadOnly Property ParentStep As SynStep
        Get
            Return CType(Parent, SynStep)
        End Get
    End Property

    Public ReadOnly Property IsMaterialsConsuming As Boolean
        Get
            Return mType <= Synthesis.OperationType.NC_ND_Esterification_AcidCl
        End Get
    End Property

    ''' <summary>The sum of the materials' volumes in mL.</summary>
    Public ReadOnly Property EffectiveVolume As Single
        Get
            Dim refMol = If(ParentStep Is Nothing, 0, ParentStep.ReferenceMoles)
            Return Materials.AsObservableCollection.Sum(Function(m) m.Volume(refMol))
        End Get
    End Property

    ''' <summary>Removes the material rows that have no name.</summary>
    Public Sub RemoveEmptyRows()
        For Each mtl In Materials.AsObservableCollection.Where(Function(m) m.Name.Trim = "").ToList
            Materials.Remove(mtl)
        Next
    End Sub

    ''' <summary>Removes the operation from its step; a step keeps at least one operation.</summary>
    Public Sub Delete()
        Dim list = ParentStep.Operations.AsObservableCollection
        If list.Count < 2 Then Return
        If ParentStep.VolumeLimitingOp Is Me Then ParentStep.VolumeLimitingOp = Nothing
        list.Remove(Me)
    End Sub

    Friend Function ToXml() As XElement
        Return New XElement("Operation", New XAttribute("id", OperationID), New XAttribute("type", mType.ToString),
                            New XAttribute("name", mName), New XAttribute("duration", Duration),
                            New XAttribute("limit", UpperVolumeLimit), New XAttribute("runs", RunsPerStep),
                            Materials.AsObservableCollection.Select(Function(m) m.ToXml()))
    End Function

    Friend Shared Function FromXml(x As XElement) As Operation
        Dim op As New Operation With {
            ._OperationID = CInt(Val(x.@id)),
            .mType = CType([Enum].Parse(GetType(Synthesis.OperationType), x.@type), Synthesis.OperationType),
            .mName = CStr(x.@name), .mDuration = CSng(Val(x.@duration)),
            .mUpperVolumeLimit = CSng(Val(x.@limit)), .mRunsPerStep = CInt(Val(x.@runs))}
        Synthesis.ReserveId(op.OperationID)
        For Each xm In x.Elements("Material")
            op.Materials.AddItem(Material.FromXml(xm))
        Next
        Return op
    End Function
End Class

End Namespace
