Imports System.IO
Imports BririVel.ChemProject.DocumentStorage

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class SynthesisTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder, which Dispose deletes recursively.
    ''' </summary>
    Private ReadOnly mDir As String = Path.Combine(Path.GetTempPath(), "cpt_" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Every synthesis made through NewSyn or Open is recorded here, so Dispose can remove its temp
    ''' folder even when an assertion fails.
    ''' </summary>
    Private ReadOnly mOpen As New List(Of Synthesis)

    Public Sub New()
        Directory.CreateDirectory(mDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mOpen.ForEach(Sub(s) s.RemoveInstanceTempFolder())
        Directory.Delete(mDir, True)
    End Sub

    Friend Function NewSyn() As Synthesis
        ' The arguments are branch Main and step S1, with starting material A of MW 100 and
        ' product B of MW 150. The later mass and volume figures rely on that MW of 100.
        Dim syn As New Synthesis("Main", "S1", "A", 100, "B", 150, 80, 1)
        mOpen.Add(syn)
        Return syn
    End Function

    Friend Function Open(file As String) As Synthesis
        Dim syn As New Synthesis(file)
        mOpen.Add(syn)
        Return syn
    End Function

    Friend Function FilePath(name As String) As String
        Return Path.Combine(mDir, name)
    End Function

    <Fact>
    Public Sub SaveAndOpenKeepTheSynthesis()
        Dim syn = NewSyn()
        Dim op = syn.Branches(1).Steps(1).Operations(1)
        Dim mtl = op.Materials.Add("Toluene")
        mtl.Amount = 50 : mtl.AmountUnit = "mL" : mtl.Density = 0.87F : mtl.WasteParentID = 7
        syn.Branches(1).Steps(1).VolumeLimitingOp = op
        syn.Branches(1).Steps(1).RxnSketchXML = "<Reaction/>"
        ' A new synthesis is named "untitled" and starts with unsaved changes. A successful save
        ' returns True, clears HasChanges and takes its name from the file name without the
        ' extension.
        Assert.Equal("untitled", syn.Name)
        Assert.True(syn.HasChanges)

        Assert.True(syn.Save(FilePath("a.synt")))
        Assert.False(syn.HasChanges)
        Assert.Equal("a", syn.Name)

        Dim back = Open(FilePath("a.synt"))
        Dim stp = back.Branches(1).Steps(1)
        Assert.Equal({"Main", "S1", "A", "B"}, {back.Branches(1).Name, stp.Name, stp.StartingMaterial.Name, stp.Product.Name})
        Assert.Equal(150.0F, stp.Product.Molweight)
        Assert.Equal("<Reaction/>", stp.RxnSketchXML)
        ' After reopening, the volume-limiting operation is the same object as the loaded
        ' operation, not a separate copy.
        Assert.Same(stp.Operations(1), stp.VolumeLimitingOp)
        ' Materials(2) is used because Materials(1) is the step's starting material A. Indexes
        ' start at 1.
        Dim m2 = stp.Operations(1).Materials(2)
        Assert.Equal({"Toluene", "mL"}, {m2.Name, m2.AmountUnit})
        Assert.Equal({50.0F, 0.87F}, {m2.Amount, m2.Density})
        Assert.Equal(7, m2.WasteParentID)
        ' Material IDs and the waste-parent link survive the save and open round trip.
        Assert.Equal(mtl.ID, m2.ID)
        Assert.Same(stp.Operations(1), m2.ParentOperation)
        Assert.False(back.HasChanges)
        Assert.Equal(FilePath("a.synt"), back.FilePath)
    End Sub

    <Fact>
    Public Sub UnreadableFileThrowsAndLeavesNoTempFolder()
        ' The content is not a zip archive, so opening it is expected to throw
        ' InvalidDataException.
        File.WriteAllText(FilePath("bad.synt"), "not a zip")
        ' The folder is created first so GetDirectories can count it even on a first run. The
        ' equal count afterwards shows that the failed open left no temp folder behind. This count
        ' relies on no other test running at the same time, which the assembly attribute ensures.
        Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ChemProjectV4"))
        Dim before = Directory.GetDirectories(Path.Combine(Path.GetTempPath(), "ChemProjectV4")).Length
        Assert.Throws(Of InvalidDataException)(Sub() Open(FilePath("bad.synt")))
        Assert.Equal(before, Directory.GetDirectories(Path.Combine(Path.GetTempPath(), "ChemProjectV4")).Length)
    End Sub

    <Fact>
    Public Sub TempFoldersAreRemovedAndCheckedForArchiving()
        Dim syn = NewSyn()
        Assert.True(New Compression().CanSaveArchiveFiles(syn.TempFolderPath))
        ' Clean-up spares the folder of a synthesis that is still open but removes other folders
        ' under ChemProjectV4, such as the stale one made below.
        Synthesis.CleanUpV4TempFolders()
        Assert.True(Directory.Exists(syn.TempFolderPath))   ' this run's folder stays
        Dim stale = Path.Combine(Path.GetTempPath(), "ChemProjectV4", "999999999_old")
        Directory.CreateDirectory(stale)
        Synthesis.CleanUpV4TempFolders()
        Assert.False(Directory.Exists(stale))
        syn.RemoveInstanceTempFolder()
        Assert.False(Directory.Exists(syn.TempFolderPath))
        ' Once the temp folder is gone, CanSaveArchiveFiles reports False.
        Assert.False(New Compression().CanSaveArchiveFiles(syn.TempFolderPath))
    End Sub

    <Fact>
    Public Sub BranchesAndStepsAreAddedAndDeleted()
        Dim syn = NewSyn()
        Dim created = 0
        ' The counter ends at 3 after three step creations: an appended step, an inserted step and
        ' the new branch's first step.
        AddHandler syn.EquivOnlyStepCreated, Sub(isCreated) created += 1
        Dim main = syn.Branches(1)
        ' An appended step starts from the previous product B. An inserted step instead ends in
        ' the next step's starting material A.
        Dim s2 = main.Steps(1).AppendNew("S2", "C", 200, 90)
        Assert.Equal({"B", "C"}, {s2.StartingMaterial.Name, s2.Product.Name})
        Dim s0 = main.Steps(1).InsertNewBefore("S0", "Z", 50, 70)
        Assert.Equal({"S0", "S1", "S2"}, main.Steps.AsObservableCollection.Select(Function(s) s.Name))
        Assert.Equal({"Z", "A"}, {s0.StartingMaterial.Name, s0.Product.Name})
        Assert.Equal(3, main.StepCount)
        Assert.Equal(2, main.Steps(2).StepNumber)
        Assert.Same(s2, main.Steps(2).NextStep)
        Assert.Same(s0, main.Steps(2).PreviousStep)

        ' Deleting a middle step is refused, so the count stays 3. The end steps can be deleted,
        ' but the last remaining step cannot.
        main.Steps(2).Delete()            ' a middle step stays
        Assert.Equal(3, main.StepCount)
        s0.Delete() : s2.Delete()
        Assert.Equal({"S1"}, main.Steps.AsObservableCollection.Select(Function(s) s.Name))
        main.Steps(1).Delete()            ' the only step stays
        Assert.Equal(1, main.StepCount)

        Dim side = syn.Branches.Add("Side", "X1", "P", 10, "Q", 20, 50, 1)
        Assert.Same(side, syn.Branches(2))
        Assert.Equal("Q", side.Steps(1).Product.Name)
        Assert.Equal(3, created)
        ' The main branch cannot be deleted, but the side branch can, which leaves one branch.
        main.Delete()                     ' the main branch stays
        side.Delete()
        Assert.Equal(1, syn.Branches.Count)
    End Sub

    <Fact>
    Public Sub CopiedBranchIsPastedAfterAnotherWithNewIds()
        Dim syn = NewSyn()
        Dim side = syn.Branches.Add("Side", "X1", "P", 10, "Q", 20, 50, 1)
        Dim op = side.Steps(1).Operations(1)
        Dim primary = op.Materials.Add("Waste")
        ' Material 1, the starting material P, is linked as waste to the added material. This link
        ' must follow the pasted copy.
        op.Materials(1).WasteParentID = primary.ID
        side.Copy()
        Assert.True(syn.Branches.CanPaste)

        ' AsObservableCollection.IndexOf is zero-based, so index 0 + 1 places the copy at
        ' Branches(2), right after the main branch.
        Dim pasted = syn.Branches.Paste(syn.Branches.AsObservableCollection.IndexOf(syn.Branches(1)) + 1, True)
        Assert.Same(pasted, syn.Branches(2))
        Assert.Equal("Side (copy)", pasted.Name)
        Dim pOp = pasted.Steps(1).Operations(1)
        ' The pasted copy gets new operation and material IDs. Its waste link is remapped to the
        ' new ID instead of pointing at the original material.
        Assert.NotEqual(op.OperationID, pOp.OperationID)
        Assert.NotEqual(primary.ID, pOp.Materials(2).ID)
        Assert.Equal(pOp.Materials(2).ID, pOp.Materials(1).WasteParentID)
        Assert.Same(pOp.Materials(1), pasted.Steps(1).StartingMaterial)
    End Sub

    <Fact>
    Public Sub BranchIsSavedAsNewSynthesis()
        Dim syn = NewSyn()
        Dim side = syn.Branches.Add("Side", "X1", "P", 10, "Q", 20, 50, 1)
        ' HasChanges is cleared first so the test can show that exporting a branch does not mark
        ' the source synthesis as changed.
        syn.HasChanges = False
        side.NewSynthFromBranch(FilePath("side.synt"))
        Assert.False(syn.HasChanges)
        Assert.Equal(2, syn.Branches.Count)
        Dim other = Open(FilePath("side.synt"))
        Assert.Equal(1, other.Branches.Count)
        Assert.Equal("X1", other.Branches(1).Steps(1).Name)
        ' Exporting into a folder that does not exist throws IOException.
        Assert.Throws(Of IOException)(Sub() side.NewSynthFromBranch(FilePath(Path.Combine("none", "x.synt"))))   ' no such folder
    End Sub

    <Fact>
    Public Sub OperationsAreAddedInsertedAndDeleted()
        Dim stp = NewSyn().Branches(1).Steps(1)
        ' Add appends the operation. Insert takes a zero-based position, so position 0 becomes
        ' Operations(1), and the step's original operation moves to 2.
        Dim last = stp.Operations.Add(Synthesis.OperationType.OpOnly_Reduction, 2, 0)
        Dim first = stp.Operations.Insert(0, Synthesis.OperationType.ConsumingHT, 0, 0)
        Assert.Same(first, stp.Operations(1))
        Assert.Same(last, stp.Operations(3))
        Assert.True(first.IsMaterialsConsuming)
        Assert.False(last.IsMaterialsConsuming)
        ' The displayed name replaces the underscore of the type name with a space.
        Assert.Equal("OpOnly Reduction", last.Name)
        stp.VolumeLimitingOp = last
        ' Deleting the volume-limiting operation clears the step's reference to it.
        last.Delete()
        Assert.Null(stp.VolumeLimitingOp)
        first.Delete()
        stp.Operations(1).Delete()        ' a step keeps one operation
        Assert.Equal(1, stp.Operations.Count)
        ' A material whose name is only a space counts as an empty row. RemoveEmptyRows drops it
        ' and leaves the starting material.
        stp.Operations(1).Materials.Add(" ")
        stp.Operations(1).RemoveEmptyRows()
        Assert.Equal(1, stp.Operations(1).Materials.Count)
    End Sub

    <Fact>
    Public Sub EffectiveVolumeSumsTheMaterialVolumes()
        Dim op = NewSyn().Branches(1).Steps(1).Operations(1)
        ' 0.5 mol of A at MW 100 is 50 g, and at density 2 that is 25 mL.
        op.Materials(1).Amount = 0.5F : op.Materials(1).AmountUnit = "mol"   ' 50 g of A (MW 100)
        op.Materials(1).Density = 2                                            ' 25 mL
        Dim solvent = op.Materials.Add("Water") : solvent.Amount = 0.1F : solvent.AmountUnit = "L"
        Dim solid = op.Materials.Add("Salt") : solid.Amount = 5 : solid.AmountUnit = "g"   ' no density: 0 mL
        Dim sol = op.Materials.Add("HCl") : sol.Amount = 2 : sol.AmountUnit = "eq" : sol.Molarity = 4   ' 1 mol in 250 mL
        ' The total is 25 mL for A, 100 mL for 0.1 L of water, 0 mL for the salt with no density,
        ' and 250 mL for the HCl. The HCl is 2 eq of the 0.5 mol reference, which is 1 mol, and at
        ' 4 M that is 250 mL. In all, 25 + 100 + 0 + 250 = 375 mL.
        Assert.Equal(375.0F, op.EffectiveVolume, 3)
    End Sub

    <Fact>
    Public Sub MissingDensitiesAndOpTimesAreListedAndAssigned()
        Dim syn = NewSyn()
        Dim op = syn.Branches(1).Steps(1).Operations(1)
        ' Salt has an amount but no density and no volume unit, so it is listed. Water is given in
        ' mL, and A has no amount, so neither is listed.
        op.Materials(1).Amount = 0     ' no amount: not listed
        Dim solid = op.Materials.Add("Salt") : solid.Amount = 5
        Dim liquid = op.Materials.Add("Water") : liquid.Amount = 5 : liquid.AmountUnit = "mL"
        Dim missing = syn.MissingDensityVolumeMaterials()
        Assert.Equal({"Salt"}, missing.Select(Function(m) m.Name))
        Assert.Equal("S1", missing(0).StepName)
        missing(0).Density = 2.2F
        ' The density entered on the listed item is written back to the material itself, after
        ' which nothing is missing.
        syn.AssignMatDensities(missing)
        Assert.Equal(2.2F, solid.Density)
        Assert.Empty(syn.MissingDensityVolumeMaterials())

        ' The operation is listed until it has a duration.
        Assert.Equal({op}, syn.MissingOpTimes())
        op.Duration = 1.5F
        Assert.Empty(syn.MissingOpTimes())
    End Sub

    <Fact>
    Public Sub TotalsAskForMoleDataAndDensities()
        Dim syn = NewSyn()
        Dim stp = syn.Branches(1).Steps(1)
        Dim op = stp.Operations(1)
        op.Materials(1).Amount = 0.1F : op.Materials(1).AmountUnit = "mol"     ' 10 g of A
        op.Materials(1).Price = 100
        Dim base = op.Materials.Add("Base") : base.Amount = 2 : base.AmountUnit = "eq"
        Dim solvent = op.Materials.Add("THF") : solvent.Amount = 20 : solvent.AmountUnit = "mL" : solvent.Price = 10
        Dim asked As New List(Of String), done = False
        ' Both handlers fill in data through the ByRef material. Base is given in eq and needs a
        ' molecular weight. THF has a volume and a price and needs a density. A already has an MW
        ' of 100, so it is not asked about.
        AddHandler syn.MolDataRequired, Sub(sender As Object, ByRef mtl As Material)
                                            asked.Add("mol " & mtl.Name)
                                            mtl.Molweight = 40
                                        End Sub
        AddHandler syn.DensityPriceRequired, Sub(sender As Object, ByRef mtl As Material)
                                                 asked.Add("density " & mtl.Name)
                                                 mtl.Density = 0.9F
                                             End Sub
        AddHandler syn.TotalsCompleted, Sub() done = True
        syn.CalculateTotals()
        Assert.Equal({"mol Base", "density THF"}, asked)
        Assert.True(done)
        ' A gives 0.1 mol × 100 = 10 g. Base is 2 eq of that 0.1 mol, which is 0.2 mol × 40 = 8 g.
        ' THF is 20 mL × 0.9 = 18 g, for 36 g in all.
        Assert.Equal(10 + 8 + 18.0F, stp.TotalMass, 3)         ' 0.2 mol Base x 40 g/mol
        Assert.Equal(20.0F, stp.TotalVolume, 3)                ' A, Base have no density
        ' The cost matches a price per 1000 g. A costs 10 g × 100 / 1000 = 1, and THF costs 18 g ×
        ' 10 / 1000 = 0.18.
        Assert.Equal(1 + 0.18F, stp.TotalCost, 3)
        asked.Clear()
        ' The handlers stored the missing data on the materials, so a second run asks for nothing.
        syn.CalculateTotals()
        Assert.Empty(asked)
    End Sub

    <Fact>
    Public Sub WasteDefinitionPassesToTransferredVolumes()
        Dim syn = NewSyn()
        Dim stp = syn.Branches(1).Steps(1)
        Dim solution = stp.Operations(1).Materials.Add("Extract") : solution.AmountUnit = "mL"
        Dim op2 = stp.Operations.Add(Synthesis.OperationType.ConsumingHT, 0, 0)
        Dim moved = op2.Materials.Add("Extract") : moved.Source = "->Op1" : moved.TransferFromID = solution.ID
        Dim further = op2.Materials.Add("Filtrate") : further.TransferFromID = moved.ID
        Dim other = op2.Materials.Add("Other")
        ' A material given in mL counts as a volume transfer. A material with no unit set does
        ' not.
        Assert.True(solution.IsTransferTypeVolume)
        Assert.False(other.IsTransferTypeVolume)

        ' The waste values pass along the transfer chain from solution to moved to further. The
        ' unrelated material keeps its defaults of 0 and -1.
        solution.UpdateDownstreamDisposalDefs(2, 99)
        Assert.Equal({2, 2, 0}, {moved.WasteCategory, further.WasteCategory, other.WasteCategory})
        Assert.Equal({99, 99, -1}, {moved.WasteParentID, further.WasteParentID, other.WasteParentID})
    End Sub

    <Fact>
    Public Sub MaterialFromAnotherBranchNamesIt()
        Dim syn = NewSyn()
        Dim side = syn.Branches.Add("Wittig Salt", "W1", "P", 10, "Q", 20, 50, 1)
        Dim mtl = syn.Branches(1).Steps(1).Operations(1).Materials.Add("Q")
        Assert.Null(mtl.ImportedFromBranch)
        ' A source written as "=>" followed by a branch name links the material to that branch,
        ' and ImportedFromBranch then returns it.
        mtl.Source = "=>Wittig Salt"
        Assert.Same(side, mtl.ImportedFromBranch)
    End Sub
End Class
