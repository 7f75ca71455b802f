Namespace BririVel.ChemProject.SynthesisElements

''' <summary>
''' A material of an operation. Its amount is given in a unit of mass (g, mg, kg), volume (mL, L),
''' moles (mol, mmol) or equivalents (eq, relative to the step's starting material). Molweight is in
''' g/mol, Molarity in mol/L, Density in g/mL and Price per kg.
''' </summary>
Public Class Material
    Inherits ElementBase

    Private Shared ReadOnly MassUnits As New Dictionary(Of String, Single) From {{"g", 1}, {"mg", 0.001}, {"kg", 1000}}
    Private Shared ReadOnly VolumeUnits As New Dictionary(Of String, Single) From {{"mL", 1}, {"L", 1000}}
    Private Shared ReadOnly MoleUnits As New Dictionary(Of String, Single) From {{"mol", 1}, {"mmol", 0.001}}

    Private mName, mSource, mCASNo, mFormula As String
    Private mAmountUnit As String = "g"
    Private mAmount, mMolweight, mMolarity, mDensity, mPrice As Single
    Private mIsPrimaryWaste As Boolean
    Private mWasteCategory As Integer
    Private mWasteParentID As Integer = -1
    Private mTransferFromID As Integer = -1

    Public ReadOnly Property ID As Integer

    Friend Sub New(name As String)
        mName = If(name, "")
        mSource = ""
        mCASNo = ""
        mFormula = ""
    End Sub

    Friend Sub AssignId()
        _ID = Synthesis.NewId()
    End Sub

    Public Property Name As String
        Get
            Return mName
        End Get
        Set(value As String)
            SetField(mName, If(value, ""), NameOf(Name))
        End Set
    End Property

    ''' <summary>Where the material comes from; "->…" marks a transferred volume, "=>Branch" a material made in another branch.</summary>
    Public Property Source As String
        Get
            Return mSource
        End Get
        Set(value As String)
            SetField(mSource, If(value, ""), NameOf(Source))
        End Set
    End Property

    Public Property CASNo As String
        Get
            Return mCASNo
        End Get
        Set(value As String)
            SetField(mCASNo, If(value, ""), NameOf(CASNo))
        End Set
    End Property

    Public Property Formula As String
        Get
            Return mFormula
        End Get
        Set(value As String)
            SetField(mFormula, If(value, ""), NameOf(Formula))
        End Set
    End Property

    Public Property Amount As Single
        Get
            Return mAmount
        End Get
        Set(value As Single)
            SetField(mAmount, value, NameOf(Amount))
            Notify(NameOf(DisplayAmount))
        End Set
    End Property

    Public Property AmountUnit As String
        Get
            Return mAmountUnit
        End Get
        Set(value As String)
            SetField(mAmountUnit, value, NameOf(AmountUnit))
        End Set
    End Property

    Public ReadOnly Property DisplayAmount As String
        Get
            Return mAmount.ToString("0.###")
        End Get
    End Property

    Public Property Molweight As Single
        Get
            Return mMolweight
        End Get
        Set(value As Single)
            SetField(mMolweight, value, NameOf(Molweight))
        End Set
    End Property

    Public Property Molarity As Single
        Get
            Return mMolarity
        End Get
        Set(value As Single)
            SetField(mMolarity, value, NameOf(Molarity))
        End Set
    End Property

    ''' <summary>Density in g/mL; 0 or less means it is missing.</summary>
    Public Property Density As Single
        Get
            Return mDensity
        End Get
        Set(value As Single)
            SetField(mDensity, value, NameOf(Density))
        End Set
    End Property

    Public Property Price As Single
        Get
            Return mPrice
        End Get
        Set(value As Single)
            SetField(mPrice, value, NameOf(Price))
        End Set
    End Property

    Public Property IsPrimaryWaste As Boolean
        Get
            Return mIsPrimaryWaste
        End Get
        Set(value As Boolean)
            SetField(mIsPrimaryWaste, value, NameOf(IsPrimaryWaste))
        End Set
    End Property

    ''' <summary>0 = unspecified, 1 = radioactive, 2 = hazardous, 3 = mixed.</summary>
    Public Property WasteCategory As Integer
        Get
            Return mWasteCategory
        End Get
        Set(value As Integer)
            SetField(mWasteCategory, value, NameOf(WasteCategory))
        End Set
    End Property

    ''' <summary>The ID of the primary material of this material's waste group; -1 for none.</summary>
    Public Property WasteParentID As Integer
        Get
            Return mWasteParentID
        End Get
        Set(value As Integer)
            SetField(mWasteParentID, value, NameOf(WasteParentID))
        End Set
    End Property

    ''' <summary>For a transferred volume, the ID of the material it was made from; -1 otherwise.</summary>
    Friend Property TransferFromID As Integer
        Get
            Return mTransferFromID
        End Get
        Set(value As Integer)
            SetField(mTransferFromID, value, NameOf(TransferFromID))
        End Set
    End Property

    Public ReadOnly Property ParentOperation As Operation
        Get
            Return TryCast(Parent, Operation)
        End Get
    End Property

    ''' <summary>The branch a "=>Branch" (or "➜ Branch") source names, or Nothing.</summary>
    Public ReadOnly Property ImportedFromBranch As Branch
        Get
            Dim syn = Root()
            If syn Is Nothing OrElse Not (mSource.StartsWith("=>") OrElse mSource.StartsWith("➜")) Then Return Nothing
            Dim brName = mSource.TrimStart("="c, ">"c, "➜"c).Trim
            Return syn.Branches.AsObservableCollection.FirstOrDefault(Function(b) b.Name = brName)
        End Get
    End Property

    ''' <summary>A solution or slurry: the material is measured as a volume and can be passed on.</summary>
    Public ReadOnly Property IsTransferTypeVolume As Boolean
        Get
            Return VolumeUnits.ContainsKey(mAmountUnit)
        End Get
    End Property

    ''' <summary>Passes the disposal definition on to the transferred volumes made from this material.</summary>
    Public Sub UpdateDownstreamDisposalDefs(category As Integer, parentID As Integer)
        Dim syn = Root()
        If syn Is Nothing Then Return
        For Each mtl In syn.AllMaterials.Where(Function(m) m.TransferFromID = ID AndAlso m IsNot Me).ToList
            mtl.WasteCategory = category
            mtl.WasteParentID = parentID
            mtl.UpdateDownstreamDisposalDefs(category, parentID)
        Next
    End Sub

    ''' <summary>Mole data is missing: an amount in moles or equivalents without molecular weight or molarity.</summary>
    Friend ReadOnly Property NeedsMolData As Boolean
        Get
            Return (MoleUnits.ContainsKey(mAmountUnit) OrElse mAmountUnit = "eq") AndAlso mMolweight <= 0 AndAlso mMolarity <= 0
        End Get
    End Property

    ''' <summary>A volume amount (or moles of a solution) that needs a density to be weighed and costed.</summary>
    Friend ReadOnly Property NeedsDensity As Boolean
        Get
            Dim isVolume = VolumeUnits.ContainsKey(mAmountUnit) OrElse (Not MassUnits.ContainsKey(mAmountUnit) AndAlso mMolweight <= 0 AndAlso mMolarity > 0)
            Return isVolume AndAlso mDensity <= 0
        End Get
    End Property

    ''' <summary>A mass amount whose volume can't be found without a density.</summary>
    Friend ReadOnly Property LacksVolumeDensity As Boolean
        Get
            Dim volumeKnown = IsTransferTypeVolume OrElse (Not MassUnits.ContainsKey(mAmountUnit) AndAlso mMolarity > 0)
            Return mAmount > 0 AndAlso Not volumeKnown AndAlso mDensity <= 0
        End Get
    End Property

    ''' <summary>Moles of the amount; refMol is the moles that one equivalent stands for.</summary>
    Friend Function Moles(refMol As Single) As Single
        If MoleUnits.ContainsKey(mAmountUnit) Then Return mAmount * MoleUnits(mAmountUnit)
        If mAmountUnit = "eq" Then Return mAmount * refMol
        If MassUnits.ContainsKey(mAmountUnit) Then Return If(mMolweight > 0, mAmount * MassUnits(mAmountUnit) / mMolweight, 0)
        If mMolarity > 0 Then Return mAmount * VolumeUnits(mAmountUnit) / 1000 * mMolarity
        Return If(mMolweight > 0 AndAlso mDensity > 0, mAmount * VolumeUnits(mAmountUnit) * mDensity / mMolweight, 0)
    End Function

    ''' <summary>Mass in g; 0 when it can't be found.</summary>
    Friend Function Mass(refMol As Single) As Single
        If MassUnits.ContainsKey(mAmountUnit) Then Return mAmount * MassUnits(mAmountUnit)
        If VolumeUnits.ContainsKey(mAmountUnit) OrElse (mMolweight <= 0 AndAlso mMolarity > 0) Then Return Volume(refMol) * Math.Max(mDensity, 0)
        Return Moles(refMol) * mMolweight
    End Function

    ''' <summary>Volume in mL; 0 when it can't be found.</summary>
    Friend Function Volume(refMol As Single) As Single
        If VolumeUnits.ContainsKey(mAmountUnit) Then Return mAmount * VolumeUnits(mAmountUnit)
        If Not MassUnits.ContainsKey(mAmountUnit) AndAlso mMolarity > 0 Then Return Moles(refMol) / mMolarity * 1000
        Return If(mDensity > 0, Mass(refMol) / mDensity, 0)
    End Function

    Friend Function ToXml() As XElement
        Return New XElement("Material", New XAttribute("id", ID), New XAttribute("name", mName), New XAttribute("source", mSource),
                            New XAttribute("cas", mCASNo), New XAttribute("formula", mFormula),
                            New XAttribute("amount", mAmount), New XAttribute("unit", mAmountUnit),
                            New XAttribute("mw", mMolweight), New XAttribute("molarity", mMolarity),
                            New XAttribute("density", mDensity), New XAttribute("price", mPrice),
                            New XAttribute("primaryWaste", mIsPrimaryWaste), New XAttribute("wasteCategory", mWasteCategory),
                            New XAttribute("wasteParent", mWasteParentID), New XAttribute("transferFrom", mTransferFromID))
    End Function

    Friend Shared Function FromXml(x As XElement) As Material
        Dim mtl As New Material(x.@name) With {
            ._ID = CInt(Val(x.@id)), .mSource = If(x.@source, ""), .mCASNo = If(x.@cas, ""), .mFormula = If(x.@formula, ""),
            .mAmount = CSng(Val(x.@amount)), .mAmountUnit = If(x.@unit, "g"), .mMolweight = CSng(Val(x.@mw)),
            .mMolarity = CSng(Val(x.@molarity)), .mDensity = CSng(Val(x.@density)), .mPrice = CSng(Val(x.@price)),
            .mIsPrimaryWaste = (x.@primaryWaste = "true"), .mWasteCategory = CInt(Val(x.@wasteCategory)),
            .mWasteParentID = CInt(If(x.@wasteParent, "-1")), .mTransferFromID = CInt(If(x.@transferFrom, "-1"))}
        Synthesis.ReserveId(mtl.ID)
        Return mtl
    End Function
End Class

End Namespace
