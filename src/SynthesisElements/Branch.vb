Namespace BririVel.ChemProject.SynthesisElements

''' <summary>A sequence of reaction steps; the first branch of a synthesis is its main branch.</summary>
Public Class Branch
    Inherits ElementBase

    Private mName As String = ""
    Public ReadOnly Property Steps As New StepCollection(Me)

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            SetField(mName, value, NameOf(Name))
        End Set
    End Property

    Public ReadOnly Property ParentSynthesis As Synthesis
        Get
            Return CType(Parent, Synthesis)
        End Get
    End Property

    Public ReadOnly Property StepCount As Integer
        Get
            Return Steps.Count
        End Get
    End Property

    ''' <summary>Removes the branch from its synthesis; the main branch is never deleted.</summary>
    Public Sub Delete()
        Dim list = ParentSynthesis.Branches.AsObservableCollection
        If list.IndexOf(Me) > 0 Then list.Remove(Me)
    End Sub

    ''' <summary>Puts a copy of this branch on the branch clipboard for BranchCollection.Paste.</summary>
    Public Sub Copy()
        BranchCollection.CopiedBranchXml = ToXml()
    End Sub

    ''' <summary>
    ''' Writes a new synthesis file whose main branch is this branch; this synthesis stays unchanged.
    ''' Throws when the file can't be written.
    ''' </summary>
    Public Sub NewSynthFromBranch(path As String)
        Dim syn As New Synthesis()
        syn.Branches.AddItem(FromXml(ToXml()))
        Try
            If Not syn.Save(path) Then Throw New IO.IOException("The synthesis could not be written to " & path & ".")
        Finally
            syn.RemoveInstanceTempFolder()
        End Try
    End Sub

    ''' <summary>Gives every operation and material a new ID and keeps the links inside the branch.</summary>
    Friend Sub RenewIds()
        Dim map As New Dictionary(Of Integer, Integer)
        Dim mtls As New List(Of Material)
        For Each stp In Steps.AsObservableCollection
            For Each op In stp.Operations.AsObservableCollection
                op.AssignId()
                For Each mtl In op.Materials.AsObservableCollection
                    Dim oldId = mtl.ID
                    mtl.AssignId()
                    map(oldId) = mtl.ID
                    mtls.Add(mtl)
                Next
            Next
        Next
        For Each mtl In mtls
            If map.ContainsKey(mtl.WasteParentID) Then mtl.WasteParentID = map(mtl.WasteParentID)
            If map.ContainsKey(mtl.TransferFromID) Then mtl.TransferFromID = map(mtl.TransferFromID)
        Next
    End Sub

    Friend Function ToXml() As XElement
        Return New XElement("Branch", New XAttribute("name", Name),
                            Steps.AsObservableCollection.Select(Function(s) s.ToXml()))
    End Function

    Friend Shared Function FromXml(x As XElement) As Branch
        Dim br As New Branch With {.Name = CStr(x.@name)}
        For Each xs In x.Elements("Step")
            br.Steps.AddItem(SynStep.FromXml(xs))
        Next
        Return br
    End Function
End Class

End Namespace
