' Acts as a one-way WPF binding converter that returns False only for a Material with a positive
' WasteCategory whose WasteParentID differs from the shared material's ID; all other input gives
' True.
Imports System.Windows.Data

Namespace Converters.Waste.Selection
Friend Class WasteSelectionConverter
    Implements IValueConverter

    Public Function Convert(ByVal o As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf o Is BririVel.ChemProject.SynthesisElements.Material Then
            Dim material As BririVel.ChemProject.SynthesisElements.Material = CType(o, BririVel.ChemProject.SynthesisElements.Material)
            ' Both conditions must hold: WasteCategory 2 with WasteParentID 7 against a shared ID
            ' of 5 gives False, while WasteCategory 0 gives True whatever the parent.
            If material.WasteParentID <> Dialogs.WasteGroup.WasteGroupDialog.GetSharedMaterial().ID AndAlso material.WasteCategory > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function

    Public Function ConvertBack(ByVal o As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
