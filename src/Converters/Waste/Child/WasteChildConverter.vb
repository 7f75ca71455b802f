' Decides, as a one-way WPF binding converter, whether a Material yields True: it does so when it
' has no waste parent and is not primary waste, or when its WasteParentID matches the shared
' material's ID.
Imports System.Windows.Data

Namespace Converters.Waste.Child
Friend Class WasteChildConverter
    Implements IValueConverter

    Public Function Convert(ByVal o As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf o Is BririVel.ChemProject.SynthesisElements.Material Then
            Dim material As BririVel.ChemProject.SynthesisElements.Material = CType(o, BririVel.ChemProject.SynthesisElements.Material)
            ' A WasteParentID of -1 means no parent; for example, -1 with IsPrimaryWaste False
            ' skips to True.
            If material.WasteParentID <> -1 OrElse material.IsPrimaryWaste Then
                If material.IsPrimaryWaste Then
                    Return False
                Else
                    ' A Nothing result from GetSharedMaterial would throw a NullReferenceException
                    ' when ID is read.
                    Return material.WasteParentID = Dialogs.WasteGroup.WasteGroupDialog.GetSharedMaterial().ID
                End If
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Public Function ConvertBack(ByVal o As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
