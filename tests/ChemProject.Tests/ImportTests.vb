Imports System.Collections.ObjectModel
Imports System.IO
Imports BririVel.ChemProject.CustomControls
Imports BririVel.ChemProject.CustomControls.ExperimentImport
Imports BririVel.ChemProject.PriceLists

Public Class ImportTests
    Implements IDisposable

    ''' <summary>
    ''' SynthesisTests is reused as a helper. It supplies a temporary folder for the price and
    ''' experiment files and removes the temp folders of the syntheses it creates. Dispose hands
    ''' both clean-ups to it.
    ''' </summary>
    Private ReadOnly mSyn As New SynthesisTests()

    Public Sub Dispose() Implements IDisposable.Dispose
        mSyn.Dispose()
    End Sub

    ''' <summary>
    ''' Writes a minimal price-list XML file into the test folder and returns its path for the
    ''' PriceList constructor.
    ''' </summary>
    Private Function PriceFile(name As String, ParamArray entries As String()) As String
        Dim path = mSyn.FilePath(name)
        File.WriteAllText(path, "<PriceList>" & String.Join("", entries) & "</PriceList>")
        Return path
    End Function

    ''' <summary>
    ''' These fixtures drive the price assertions. Toluene is only in the primary list (price 20,
    ''' density 0.87). NaCl is in both the primary list (5) and the secondary list (6), and the
    ''' draft list is empty.
    ''' </summary>
    Private Function Prices() As PriceInterface
        Return New PriceInterface With {
            .PrimaryPrices = New PriceList(PriceFile("p.prc", "<Entry name='Toluene' cas='108-88-3' density='0.87' price='20'/>",
                                                     "<Entry name='NaCl' cas='' density='2.2' price='5'/>"), PriceList.PriceDBRole.Primary),
            .SecondaryPrices = New PriceList(PriceFile("s.prc", "<Entry name='NaCl' cas='' density='2.2' price='6'/>"), PriceList.PriceDBRole.Secondary),
            .DraftPrices = New PriceList()}
    End Function

    Private Function Experiment(ParamArray ops As String()) As String
        ' A fresh GUID file name lets one test write several experiment files without overwriting
        ' one another.
        Dim path = mSyn.FilePath(Guid.NewGuid().ToString("N") & ".xml")
        ' The Sketch text "rxn" is what ParseExperimentFile later returns as RxnSketch.
        File.WriteAllText(path, "<Experiment><Sketch>rxn</Sketch>" & String.Join("", ops) & "</Experiment>")
        Return path
    End Function

    ''' <summary>
    ''' The first operation consumes A (MW 100) and Toluene, which is matched by CAS in the price
    ''' list, and produces P. The second operation is an operation-only reduction with no materials.
    ''' </summary>
    Private ReadOnly mGoodOps As String() = {
        "<Operation type='ConsumingDHP' duration='2'><Material name='A' amount='10' unit='g' mw='100'/>" &
        "<Material name='Toluene' cas='108-88-3' amount='50' unit='mL'/><Material name='P' amount='8' unit='g' mw='120' role='product'/></Operation>",
        "<Operation type='OpOnly_Reduction'/>"}

    Private Function Parse(file As String) As ObservableCollection(Of UnitOpInfo)
        Return ParseExperimentFile(file, ImportFileType.CheMat).Operations
    End Function

    <Fact>
    Public Sub PriceListIsOpenedChangedAndSaved()
        Dim list = Prices().PrimaryPrices
        Assert.False(list.HasChanges)
        ' The entry is found by CAS number even though the name "x" does not match. In the next
        ' line, "nacl" matches by name without regard to case when the CAS is empty.
        Assert.Equal("Toluene", list.FindEntry("x", "108-88-3").Name)
        Assert.Equal(5.0F, list.FindEntry("nacl", "").Price)
        Assert.Null(list.FindEntry("Water", ""))
        list.FindEntry("NaCl", "").Price = 7
        Assert.True(list.HasChanges)
        ' Saving clears HasChanges. Reopening the same file then shows the new price, 7.
        list.Save()
        Assert.False(list.HasChanges)
        Assert.Equal(7.0F, New PriceList(list.FilePath, PriceList.PriceDBRole.Primary).FindEntry("NaCl", "").Price)
        ' Malformed XML makes the constructor throw instead of returning an empty list.
        Assert.Throws(Of Xml.XmlException)(Function() New PriceList(PriceFile("bad.prc", "<"), PriceList.PriceDBRole.Draft))
    End Sub

    <Fact>
    Public Sub MaterialIsAddedToTheChosenList()
        Dim prc = Prices()
        Dim chosen As PriceList = prc.SecondaryPrices
        ' The handler answers the list-selection request through its ByRef argument. Setting
        ' chosen to Nothing later simulates a cancelled choice.
        AddHandler prc.RequestPriceListSel, Sub(sender As Object, ByRef selList As PriceList) selList = chosen
        Dim mtl = mSyn.NewSyn().Branches(1).Steps(1).Operations(1).Materials.Add("Water")
        mtl.Density = 1 : mtl.Price = 0.5F
        prc.AddMaterialToPriceList(mtl)
        Assert.Equal(0.5F, prc.SecondaryPrices.FindEntry("Water", "").Price)
        Assert.True(prc.SecondaryPrices.HasChanges)
        mtl.Price = 0.7F
        ' Adding the same material again updates its price (0.5 to 0.7) rather than adding an
        ' entry. The count therefore stays 2: NaCl plus Water.
        prc.AddMaterialToPriceList(mtl)
        Assert.Equal(0.7F, prc.SecondaryPrices.FindEntry("Water", "").Price)
        Assert.Equal(2, prc.SecondaryPrices.Entries.Count)
        chosen = Nothing                    ' cancelled
        ' With no list chosen, nothing is written. The test checks that Water has not landed in
        ' the primary list.
        prc.AddMaterialToPriceList(mtl)
        Assert.Null(prc.PrimaryPrices.FindEntry("Water", ""))
    End Sub

    <Fact>
    Public Sub ProjectPricesAreSynchronisedWithTheLists()
        Dim prc = Prices()
        prc.CurrentProject = mSyn.NewSyn()
        Dim op = prc.CurrentProject.Branches(1).Steps(1).Operations(1)
        Dim salt = op.Materials.Add("NaCl") : salt.Price = 1
        Dim tol = op.Materials.Add("Toluene") : tol.CASNo = "108-88-3" : tol.Price = 20
        Dim water = op.Materials.Add("Water") : water.Price = 3
        ' Only materials whose project price differs from a list price are offered. Toluene
        ' already costs 20 in both the project and the list, and Water is in no list, so only NaCl
        ' (1 against 5) remains.
        Dim entries = prc.GetSynchronizeList()
        Assert.Equal({"NaCl"}, entries.Select(Function(e) e.MaterialName))
        Assert.Equal({1.0F, 5.0F}, {entries(0).CurrentPrice, entries(0).ListPrice})
        ' "Main" is the name reported for the primary list.
        Assert.Equal("Main", entries(0).ListName)
        entries(0).IsSelected = False
        ' With nothing selected, SynchronizeProject returns False and leaves the salt price at 1.
        Assert.False(prc.SynchronizeProject(entries))
        Assert.Equal(1.0F, salt.Price)
        entries(0).IsSelected = True
        Assert.True(prc.SynchronizeProject(entries))
        Assert.Equal(5.0F, salt.Price)
        ' After NaCl is synchronised to 5, nothing differs any more, so a new synchronisation list
        ' is empty.
        Assert.Empty(prc.GetSynchronizeList())
    End Sub

    <Fact>
    Public Sub ExperimentIsImportedAsNewSynthesis()
        Dim info = ParseExperimentFile(Experiment(mGoodOps), ImportFileType.CheMat)
        Assert.Equal("rxn", info.RxnSketch)
        Assert.True(CheckValidity(Nothing, AdditionType.NewSynthesis, info.Operations))
        Dim syn As Synthesis = Nothing
        ' syn starts as Nothing, and for NewSynthesis the call fills it with a new synthesis whose
        ' first step is the returned step.
        Dim stp = ImportFirstStep(syn, info.Operations, AdditionType.NewSynthesis, "Main Branch", False, Prices())
        Assert.NotNull(syn)
        Assert.Same(stp, syn.Branches(1).Steps(1))
        ' The step is named after its product P, and its starting material is A, the first
        ' consumed material.
        Assert.Equal({"Main Branch", "P", "A", "P"}, {syn.Branches(1).Name, stp.Name, stp.StartingMaterial.Name, stp.Product.Name})
        Assert.Equal(2, stp.Operations.Count)
        Assert.Equal({"A", "Toluene"}, stp.Operations(1).Materials.AsObservableCollection.Select(Function(m) m.Name))
        ' Toluene had no price in the file and takes 20 from the primary list. The duration of 2
        ' comes from the operation's duration attribute.
        Assert.Equal(20.0F, stp.Operations(1).Materials(2).Price)    ' looked up in the lists
        Assert.Equal(2.0F, stp.Operations(1).Duration)
        ' This synthesis was not created through mSyn, so its temp folder has to be removed here.
        syn.RemoveInstanceTempFolder()
    End Sub

    <Fact>
    Public Sub ExperimentIsImportedAsBranchOrStep()
        Dim syn = mSyn.NewSyn()
        ' The arguments include the step name "X1", starting material Q and product R.
        Dim side = syn.Branches.Add("Side", "X1", "Q", 10, "R", 20, 50, 1)
        Dim branchStep = ImportFirstStep(syn, Parse(Experiment(mGoodOps)), AdditionType.NewBranch, "New", False, Prices())
        Assert.Equal("New", branchStep.ParentBranch.Name)
        ' The new branch is appended after Main and Side, so it becomes branch 3.
        Assert.Same(branchStep.ParentBranch, syn.Branches(3))

        ' Inserting into branch "Side" puts the step before X1, so it becomes side.Steps(1).
        Dim inserted = ImportFirstStep(syn, Parse(Experiment(mGoodOps)), AdditionType.InsertStep, "Side", False, Prices())
        Assert.Same(inserted, side.Steps(1))
        Assert.Equal("Q", inserted.Product.Name)      ' the next step's reactant
        ' An unknown branch name yields Nothing instead of a step.
        Assert.Null(ImportFirstStep(syn, Parse(Experiment(mGoodOps)), AdditionType.InsertStep, "None", False, Prices()))

        ' Selecting an operation in Side is what tells ImportNextStep which branch to append to.
        side.Steps(1).Operations(1).IsSelected = True
        Dim appended = ImportNextStep(syn, Parse(Experiment("<Operation type='ConsumingHT'><Material name='Toluene' cas='108-88-3' " &
            "amount='5' unit='g' role='reactant'/><Material name='NaCl' amount='1' unit='g'/></Operation>")), AdditionType.AppendStep, Prices())
        Assert.Same(appended, side.Steps(side.Steps.Count))
        ' Side now holds the inserted step, X1 and the appended step. The reactant-role material,
        ' Toluene, becomes the appended step's starting material.
        Assert.Equal(3, side.StepCount)
        Assert.Equal("Toluene", appended.StartingMaterial.Name)
        ' the reactant is the previous step's product, made and not bought; the others take the first list price
        Assert.Equal({0.0F, 5.0F}, appended.Operations(1).Materials.AsObservableCollection.Select(Function(m) m.Price))
    End Sub

    <Fact>
    Public Sub InvalidExperimentsAreRejected()
        ' A missing file and an unknown operation type both make the parser return Nothing rather
        ' than throw.
        Assert.Null(ParseExperimentFile(mSyn.FilePath("none.xml"), ImportFileType.CheMat))
        Assert.Null(ParseExperimentFile(Experiment("<Operation type='NoSuchType'/>"), ImportFileType.CheMat))
        ' Each of these cases fails validity: a material with zero amount, an operation-only step
        ' that carries a material, and an operation whose only material is the product.
        Dim noAmount = Parse(Experiment("<Operation type='ConsumingHT'><Material name='A' amount='0' unit='g'/></Operation>"))
        Assert.False(CheckValidity(Nothing, AdditionType.NewSynthesis, noAmount))
        Dim opOnlyWithMaterial = Parse(Experiment("<Operation type='OpOnly_Addition'><Material name='A' amount='1' unit='g'/></Operation>"))
        Assert.False(CheckValidity(Nothing, AdditionType.NewSynthesis, opOnlyWithMaterial))
        Dim onlyProduct = Parse(Experiment("<Operation type='ConsumingHT'><Material name='P' amount='1' unit='g' role='product'/></Operation>"))
        Assert.False(CheckValidity(Nothing, AdditionType.NewSynthesis, onlyProduct))
        ' The good operations that pass for NewSynthesis at 239 fail for NewBranch when no
        ' synthesis is given.
        Assert.False(CheckValidity(Nothing, AdditionType.NewBranch, Parse(Experiment(mGoodOps))))
    End Sub

    <Fact>
    Public Sub OnlyUniqueListPricesAreAssigned()
        Dim ops = Parse(Experiment("<Operation type='ConsumingHT'><Material name='Toluene' amount='1' unit='mL'/>" &
                                   "<Material name='NaCl' amount='1' unit='g'/><Material name='X' amount='1' unit='g' price='9'/></Operation>"))
        ' Toluene is unique to the primary list, so it gets 20 and the list density 0.87. NaCl
        ' appears in two lists, so it stays 0. X keeps the price 9 from the file.
        AssignUniquePrices(ops, Prices(), True)
        Dim mats = ops(0).Materials
        Assert.Equal({20.0F, 0, 9.0F}, mats.Select(Function(m) m.Price))   ' NaCl is in two lists
        Assert.Equal(0.87F, mats(0).Density)
        ClearPrices(ops)
        ' ClearPrices zeroed X as well, and the False flag leaves Toluene unpriced. The result is
        ' three zeros.
        AssignUniquePrices(ops, Prices(), False)                           ' the reactant comes from the previous step
        Assert.Equal({0.0F, 0, 0}, mats.Select(Function(m) m.Price))
    End Sub

    <Fact>
    Public Sub EmptyConsumingOperationsAreStripped()
        Dim ops = Parse(Experiment("<Operation type='ConsumingHT'/>", "<Operation type='OpOnly_Addition'/>",
                                   "<Operation type='ConsumingID'><Material name='A' amount='1' unit='g'/></Operation>"))
        ' Only a consuming operation with no materials is removed. An empty operation-only step
        ' stays, and a consuming one with a material stays too.
        StripEmptyOperations(ops)
        Assert.Equal({"OpOnly_Addition", "ConsumingID"}, ops.Select(Function(o) o.UnitOpType.ToString))
    End Sub
End Class
