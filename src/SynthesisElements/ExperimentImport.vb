Imports BririVel.ChemProject.PriceLists
Imports BririVel.ChemProject.SynthesisElements

Namespace BririVel.ChemProject.CustomControls

''' <summary>
''' Imports an experiment exported from an electronic lab notebook (ELN) as a new synthesis, a new
''' branch, or a step inserted before or appended after a branch. The export is plain XML:
''' <code>
''' &lt;Experiment&gt;
'''   &lt;Sketch&gt;reaction sketch XML (optional)&lt;/Sketch&gt;
'''   &lt;Operation type="ConsumingDHP" duration="2"&gt;
'''     &lt;Material name="" cas="" amount="10" unit="g" mw="" density="" price="" role="reactant|product"/&gt;
'''   &lt;/Operation&gt;
''' &lt;/Experiment&gt;
''' </code>
''' type is a Synthesis.OperationType name, unit one of g, mg, kg, mL, L, mol, mmol, eq. The
''' reactant is the material marked role="reactant" (else the first material); the material marked
''' role="product" becomes the step's product and is not consumed.
''' </summary>
Public NotInheritable Class ExperimentImport

    Public Enum AdditionType
        NewSynthesis
        NewBranch
        InsertStep
        AppendStep
    End Enum

    Public Enum ImportFileType
        CheMat
    End Enum

    Public Class StepInfo
        Public Property Operations As New ObservableCollection(Of UnitOpInfo)
        Public Property RxnSketch As String = ""
    End Class

    Public Class UnitOpInfo
        Public Property UnitOpType As Synthesis.OperationType
        Public Property Duration As Single
        Public Property Materials As New ObservableCollection(Of MaterialInfo)
    End Class

    Public Class MaterialInfo
        Public Property Name As String = ""
        Public Property CASNo As String = ""
        Public Property Amount As Single
        Public Property AmountUnit As String = "g"
        Public Property Molweight As Single
        Public Property Density As Single
        Public Property Role As String = ""
        Public Property Price As Single
    End Class

    Private Shared ReadOnly Units As String() = {"g", "mg", "kg", "mL", "L", "mol", "mmol", "eq"}

    ''' <summary>Reads an export file; Nothing when it can't be read.</summary>
    Public Shared Function ParseExperimentFile(path As String, type As ImportFileType) As StepInfo
        Try
            Dim root = XDocument.Load(path).Root
            Dim info As New StepInfo With {.RxnSketch = If(root.<Sketch>.Value, "")}
            For Each xo In root.Elements("Operation")
                Dim op As New UnitOpInfo With {
                    .UnitOpType = CType([Enum].Parse(GetType(Synthesis.OperationType), xo.@type), Synthesis.OperationType),
                    .Duration = CSng(Val(xo.@duration))}
                For Each xm In xo.Elements("Material")
                    op.Materials.Add(New MaterialInfo With {
                        .Name = If(xm.@name, ""), .CASNo = If(xm.@cas, ""), .Amount = CSng(Val(xm.@amount)),
                        .AmountUnit = If(xm.@unit, "g"), .Molweight = CSng(Val(xm.@mw)), .Density = CSng(Val(xm.@density)),
                        .Price = CSng(Val(xm.@price)), .Role = If(xm.@role, "")})
                Next
                info.Operations.Add(op)
            Next
            Return info
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is Xml.XmlException OrElse
                                   TypeOf ex Is ArgumentException OrElse TypeOf ex Is NullReferenceException OrElse
                                   TypeOf ex Is UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' True when the operations can be added: each material has a name, an amount above 0 and a known
    ''' unit, only consuming operations hold materials, there is a reactant, and a synthesis is there unless a new one is made.
    ''' </summary>
    Public Shared Function CheckValidity(syn As Synthesis, mode As AdditionType, ops As ObservableCollection(Of UnitOpInfo)) As Boolean
        If (mode <> AdditionType.NewSynthesis AndAlso syn Is Nothing) OrElse FindReactant(ops) Is Nothing Then Return False
        For Each op In ops
            Dim consuming = op.UnitOpType <= Synthesis.OperationType.NC_ND_Esterification_AcidCl
            If Not consuming AndAlso op.Materials.Count > 0 Then Return False
            If op.Materials.Any(Function(m) m.Name.Trim = "" OrElse m.Amount <= 0 OrElse Not Units.Contains(m.AmountUnit)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gives each unpriced material the price (and missing density) of the one list entry that
    ''' matches it; a material with several matches stays unpriced. An appended step's reactant is the
    ''' previous step's product and is not priced (isMain False).
    ''' </summary>
    Public Shared Sub AssignUniquePrices(ops As ObservableCollection(Of UnitOpInfo), prices As PriceInterface, isMain As Boolean)
        Dim reactant = FindReactant(ops)
        For Each m In ops.SelectMany(Function(o) o.Materials)
            If m.Price > 0 OrElse m.Role = "product" OrElse (Not isMain AndAlso m Is reactant) Then Continue For
            Dim found = prices.FindPrices(m.Name, m.CASNo)
            If found.Count <> 1 Then Continue For
            m.Price = found(0).Entry.Price
            If m.Density <= 0 Then m.Density = found(0).Entry.Density
        Next
    End Sub

    ''' <summary>Removes the consuming operations that hold no material.</summary>
    Public Shared Sub StripEmptyOperations(ops As ObservableCollection(Of UnitOpInfo))
        For Each op In ops.Where(Function(o) o.UnitOpType <= Synthesis.OperationType.NC_ND_Esterification_AcidCl AndAlso o.Materials.Count = 0).ToList
            ops.Remove(op)
        Next
    End Sub

    Public Shared Sub ClearPrices(ops As ObservableCollection(Of UnitOpInfo))
        For Each m In ops.SelectMany(Function(o) o.Materials)
            m.Price = 0
        Next
    End Sub

    ''' <summary>
    ''' Adds the operations as a new synthesis (syn is replaced), a new branch named branchName, or a
    ''' step inserted before the first step of the branch named branchName. Unpriced materials take
    ''' the first list price unless skipPriceLookup. Returns the new step, or Nothing.
    ''' </summary>
    Public Shared Function ImportFirstStep(ByRef syn As Synthesis, ops As ObservableCollection(Of UnitOpInfo), mode As AdditionType,
                                           branchName As String, skipPriceLookup As Boolean, prices As PriceInterface) As SynStep
        Dim r = FindReactant(ops)
        Dim p = ops.SelectMany(Function(o) o.Materials).FirstOrDefault(Function(m) m.Role = "product")
        Dim stepName = If(p Is Nothing, "Imported step", p.Name)
        Dim stp As SynStep = Nothing
        Select Case mode
            Case AdditionType.NewSynthesis
                syn = New Synthesis(branchName, stepName, r.Name, r.Molweight, If(p?.Name, ""), If(p?.Molweight, 0), 100, 1)
                stp = syn.Branches(1).Steps(1)
            Case AdditionType.NewBranch
                stp = syn.Branches.Add(branchName, stepName, r.Name, r.Molweight, If(p?.Name, ""), If(p?.Molweight, 0), 100, 1).Steps(1)
            Case AdditionType.InsertStep
                Dim br = syn.Branches.AsObservableCollection.FirstOrDefault(Function(b) b.Name = branchName)
                If br Is Nothing Then Return Nothing
                stp = br.Steps(1).InsertNewBefore(stepName, r.Name, r.Molweight, 100)
        End Select
        FillStep(stp, ops, If(skipPriceLookup, Nothing, prices))
        Return stp
    End Function

    ''' <summary>Appends the operations as a new last step of the branch of the selected operation (else the main branch).</summary>
    Public Shared Function ImportNextStep(syn As Synthesis, ops As ObservableCollection(Of UnitOpInfo), mode As AdditionType, prices As PriceInterface) As SynStep
        If syn Is Nothing Then Return Nothing
        Dim br = If(syn.SelectedOperation?.ParentStep?.ParentBranch, syn.Branches(1))
        Dim p = ops.SelectMany(Function(o) o.Materials).FirstOrDefault(Function(m) m.Role = "product")
        Dim stp = br.Steps(br.Steps.Count).AppendNew(If(p Is Nothing, "Imported step", p.Name), If(p?.Name, ""), If(p?.Molweight, 0), 100)
        FillStep(stp, ops, prices, False)
        Return stp
    End Function

    Private Shared Function FindReactant(ops As ObservableCollection(Of UnitOpInfo)) As MaterialInfo
        Dim all = ops.SelectMany(Function(o) o.Materials).Where(Function(m) m.Role <> "product").ToList
        Return If(all.FirstOrDefault(Function(m) m.Role = "reactant"), all.FirstOrDefault())
    End Function

    ''' <summary>
    ''' Replaces the new step's default operation with the imported ones. An appended step's reactant
    ''' (priceReactant False) keeps only the export's price.
    ''' </summary>
    Private Shared Sub FillStep(stp As SynStep, ops As ObservableCollection(Of UnitOpInfo), prices As PriceInterface,
                                Optional priceReactant As Boolean = True)
        Dim reactant = FindReactant(ops)
        Dim defaultOp = stp.Operations(1)
        For Each info In ops
            Dim op = stp.Operations.Add(info.UnitOpType, info.Duration, 0)
            For Each m In info.Materials.Where(Function(x) x.Role <> "product")
                Dim mtl = op.Materials.Add(m.Name)
                mtl.CASNo = m.CASNo
                mtl.Amount = m.Amount
                mtl.AmountUnit = m.AmountUnit
                mtl.Molweight = m.Molweight
                mtl.Density = m.Density
                mtl.Price = m.Price
                mtl.Source = "ELN import"
                If m.Price <= 0 AndAlso prices IsNot Nothing AndAlso (priceReactant OrElse m IsNot reactant) Then
                    Dim found = prices.FindPrices(m.Name, m.CASNo)
                    If found.Count > 0 Then mtl.Price = found(0).Entry.Price
                End If
                If m Is reactant Then stp.SetStartingMaterial(mtl)
            Next
        Next
        If stp.Operations.Count > 1 Then stp.Operations.AsObservableCollection.Remove(defaultOp)
    End Sub
End Class

End Namespace
