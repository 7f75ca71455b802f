' Stand-in for the reaction drawing editor's sketch results. A sketch here is plain reaction XML:
'   <Reaction><Reactant name="Benzaldehyde" mw="106.12"/><Product name="Benzyl alcohol" mw="108.14"/></Reaction>
' with one Reactant and one Product; mw is the molecular weight in g/mol, written with '.' (invariant culture).
Namespace BririVel.BririVelDraw

    ''' <summary>A molecule of a sketch.</summary>
    Public Class SketchMolecule
        Public Property Name As String = ""
        Public Property Molweight As Single
    End Class

    Public Class SketchResults
        Private ReadOnly mReactant As SketchMolecule
        Private ReadOnly mProduct As SketchMolecule

        Friend Sub New(reactant As SketchMolecule, product As SketchMolecule)
            mReactant = reactant
            mProduct = product
        End Sub

        Public ReadOnly Property NativeReactionXML As String
            Get
                Return ToXml(mReactant, mProduct)
            End Get
        End Property

        Public ReadOnly Property Reactants As IEnumerable(Of SketchMolecule)
            Get
                Return {mReactant}
            End Get
        End Property

        Public ReadOnly Property Products As IEnumerable(Of SketchMolecule)
            Get
                Return {mProduct}
            End Get
        End Property

        ''' <summary>Seed sketch of the step before: its product is this reactant.</summary>
        Public Function CreatePreviousStepRxnXML() As String
            Return ToXml(New SketchMolecule, mReactant)
        End Function

        ''' <summary>Seed sketch of the step after: its reactant is this product.</summary>
        Public Function CreateNextStepRxnXML() As String
            Return ToXml(mProduct, New SketchMolecule)
        End Function

        ''' <summary>True when this sketch's product is the other sketch's reactant.</summary>
        Public Shared Function IsNextStepInSync(thisXml As String, otherXml As String) As Boolean
            Dim a = Parse(thisXml), b = Parse(otherXml)
            Return a IsNot Nothing AndAlso b IsNot Nothing AndAlso Same(a.mProduct, b.mReactant)
        End Function

        ''' <summary>True when this sketch's reactant is the other sketch's product.</summary>
        Public Shared Function IsPreviousStepInSync(thisXml As String, otherXml As String) As Boolean
            Dim a = Parse(thisXml), b = Parse(otherXml)
            Return a IsNot Nothing AndAlso b IsNot Nothing AndAlso Same(a.mReactant, b.mProduct)
        End Function

        Private Shared Function Same(a As SketchMolecule, b As SketchMolecule) As Boolean
            Return String.Equals(a.Name.Trim, b.Name.Trim, StringComparison.OrdinalIgnoreCase) AndAlso
                   Math.Abs(a.Molweight - b.Molweight) < 0.005
        End Function

        Friend Shared Function ToXml(reactant As SketchMolecule, product As SketchMolecule) As String
            Return New XElement("Reaction",
                                New XElement("Reactant", New XAttribute("name", reactant.Name), New XAttribute("mw", reactant.Molweight)),
                                New XElement("Product", New XAttribute("name", product.Name), New XAttribute("mw", product.Molweight))).ToString
        End Function

        ''' <summary>The sketch in xml, or Nothing for an empty or invalid one.</summary>
        Friend Shared Function Parse(xml As String) As SketchResults
            If String.IsNullOrWhiteSpace(xml) Then Return Nothing
            Try
                Dim r = XElement.Parse(xml)
                Return New SketchResults(Molecule(r.Element("Reactant")), Molecule(r.Element("Product")))
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function Molecule(e As XElement) As SketchMolecule
            Return New SketchMolecule With {.Name = e.Attribute("name").Value,
                                            .Molweight = Single.Parse(CStr(e.Attribute("mw")), CultureInfo.InvariantCulture)}
        End Function
    End Class
End Namespace
