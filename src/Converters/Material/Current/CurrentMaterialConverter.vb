' Reports, as a one-way WPF binding converter, whether the bound object is the very Material
' instance returned by WasteGroupDialog.GetSharedMaterial; any other input gives False.
Imports System.Windows.Data

Namespace Converters.Material.Current
Friend Class CurrentMaterialConverter
    Implements IValueConverter

    Public Function Convert(ByVal o As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf o Is BririVel.ChemProject.SynthesisElements.Material Then
            ' The comparison uses Is, so only the same reference counts and an equal but distinct
            ' Material yields False.
            Return o Is Dialogs.WasteGroup.WasteGroupDialog.GetSharedMaterial()
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal o As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
