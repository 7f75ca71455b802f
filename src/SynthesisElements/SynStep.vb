Namespace BririVel.ChemProject.SynthesisElements

''' <summary>
''' One reaction step: its starting material (a material of its first operation) turns into its
''' product (a material outside the operations) with the given yield.
''' </summary>
Public Class SynStep
    Inherits ElementBase

    Private mName As String = ""
    Private mYield As Single
    Private mRxnSketchXML As String = ""
    Private mVolumeLimitingOp As Operation
    Private mStartingMaterial As Material
    Private mProduct As Material

    Public ReadOnly Property Operations As New OperationCollection(Me)
    ''' <summary>Totals in g, mL and currency, filled by Synthesis.CalculateTotals.</summary>
    Public ReadOnly Property TotalMass As Single
    Public ReadOnly Property TotalVolume As Single
    Public ReadOnly Property TotalCost As Single

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            SetField(mName, value, NameOf(Name))
        End Set
    End Property

    Public Property Yield As Single
        Get
            Return mYield
        End Get
        Set(value As Single)
            SetField(mYield, value, NameOf(Yield))
        End Set
    End Property

    ''' <summary>The reaction sketch; "" for a step defined by hand.</summary>
    Public Property RxnSketchXML As String
        Get
            Return mRxnSketchXML
        End Get
        Set(value As String)
            SetField(mRxnSketchXML, If(value, ""), NameOf(RxnSketchXML))
        End Set
    End Property

    Public Property VolumeLimitingOp As Operation
        Get
            Return mVolumeLimitingOp
        End Get
        Set(value As Operation)
            SetField(mVolumeLimitingOp, value, NameOf(VolumeLimitingOp))
        End Set
    End Property

    Public ReadOnly Property StartingMaterial As Material
        Get
            Return mStartingMaterial
        End Get
    End Property

    Public ReadOnly Property Product As Material
        Get
            Return mProduct
        End Get
    End Property

    Public ReadOnly Property ParentBranch As Branch
        Get
            Return CType(Parent, Branch)
        End Get
    End Property

    Private ReadOnly Property Siblings As ObservableCollection(Of SynStep)
        Get
            Return ParentBranch.Steps.AsObservableCollection
        End Get
    End Property

    Public ReadOnly Property StepNumber As Integer
        Get
            Return Siblings.IndexOf(Me) + 1
        End Get
    End Property

    Public ReadOnly Property NextStep As SynStep
        Get
            Return If(StepNumber < Siblings.Count, Siblings(StepNumber), Nothing)
        End Get
    End Property

    Public ReadOnly Property PreviousStep As SynStep
        Get
            Return If(StepNumber > 1, Siblings(StepNumber - 2), Nothing)
        End Get
    End Property

    ''' <summary>Deletes the first or the last step of a branch that has more than one step.</summary>
    Public Sub Delete()
        If Siblings.Count > 1 AndAlso (NextStep Is Nothing OrElse PreviousStep Is Nothing) Then Siblings.Remove(Me)
    End Sub

    ''' <summary>Adds a new step after this one; its reactant is this step's product.</summary>
    Public Function AppendNew(stepName As String, productName As String, productMW As Single, yield As Single) As SynStep
        Dim stp = ParentBranch.Steps.InsertItem(StepNumber, Create(stepName, Product.Name, Product.Molweight, productName, productMW, yield, 1))
        stp.Root().RaiseEquivOnlyStepCreated()
        Return stp
    End Function

    ''' <summary>Adds a new step before this one; its product is this step's reactant.</summary>
    Public Function InsertNewBefore(stepName As String, reactantName As String, reactantMW As Single, yield As Single) As SynStep
        Dim stp = ParentBranch.Steps.InsertItem(StepNumber - 1, Create(stepName, reactantName, reactantMW, StartingMaterial.Name, StartingMaterial.Molweight, yield, 1))
        stp.Root().RaiseEquivOnlyStepCreated()
        Return stp
    End Function

    ''' <summary>
    ''' A new step whose first operation holds the starting material in n equivalents, so the step
    ''' has equivalents only until amounts are entered.
    ''' </summary>
    Friend Shared Function Create(stepName As String, reactantName As String, reactantMW As Single,
                                  productName As String, productMW As Single, yield As Single, n As Integer) As SynStep
        Dim stp As New SynStep With {.Name = stepName, .Yield = yield}
        Dim op = stp.Operations.Add(Synthesis.OperationType.ConsumingDHP, 0, 0)
        stp.SetStartingMaterial(op.Materials.Add(reactantName))
        With stp.StartingMaterial
            .Molweight = reactantMW
            .Amount = n
            .AmountUnit = "eq"
            .Source = "starting material"
        End With
        stp.mProduct = New Material(productName) With {.Molweight = productMW, .Parent = stp}
        Return stp
    End Function

    ''' <summary>The starting material's moles: what one equivalent stands for.</summary>
    Friend ReadOnly Property ReferenceMoles As Single
        Get
            Return If(StartingMaterial Is Nothing, 0, StartingMaterial.Moles(0))
        End Get
    End Property

    Friend Sub SetStartingMaterial(mtl As Material)
        mStartingMaterial = mtl
    End Sub

    ''' <summary>Sums the step's materials; a material whose mass or volume can't be found counts as 0.</summary>
    Friend Sub CalculateTotals()
        Dim refMol = ReferenceMoles
        Dim mass, vol, cost As Single
        For Each op In Operations.AsObservableCollection
            For Each mtl In op.Materials.AsObservableCollection
                Dim m = mtl.Mass(refMol)
                mass += m
                vol += mtl.Volume(refMol)
                cost += m / 1000 * mtl.Price
            Next
        Next
        _TotalMass = mass
        _TotalVolume = vol
        _TotalCost = cost
        Notify(NameOf(TotalMass))
        Notify(NameOf(TotalVolume))
        Notify(NameOf(TotalCost))
    End Sub

    Friend Function ToXml() As XElement
        Return New XElement("Step", New XAttribute("name", Name), New XAttribute("yield", Yield),
                            New XAttribute("start", If(StartingMaterial Is Nothing, -1, StartingMaterial.ID)),
                            New XAttribute("limitingOp", If(VolumeLimitingOp Is Nothing, -1, VolumeLimitingOp.OperationID)),
                            New XElement("Sketch", RxnSketchXML),
                            New XElement("Product", New XAttribute("name", Product.Name), New XAttribute("mw", Product.Molweight)),
                            Operations.AsObservableCollection.Select(Function(o) o.ToXml()))
    End Function

    Friend Shared Function FromXml(x As XElement) As SynStep
        Dim stp As New SynStep With {.Name = CStr(x.@name), .Yield = CSng(Val(x.@yield)), .RxnSketchXML = CStr(x.<Sketch>.Value)}
        stp.mProduct = New Material(CStr(x.<Product>.@name)) With {.Molweight = CSng(Val(x.<Product>.@mw)), .Parent = stp}
        For Each xo In x.Elements("Operation")
            stp.Operations.AddItem(Operation.FromXml(xo))
        Next
        For Each op In stp.Operations.AsObservableCollection
            If op.OperationID = CInt(Val(x.@limitingOp)) Then stp.mVolumeLimitingOp = op
            For Each mtl In op.Materials.AsObservableCollection
                If mtl.ID = CInt(Val(x.@start)) Then stp.mStartingMaterial = mtl
            Next
        Next
        Return stp
    End Function
End Class

End Namespace
