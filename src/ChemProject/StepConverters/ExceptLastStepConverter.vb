' Gives a bound grid a new collection holding every step of the source list except the last one,
' leaving the source collection unchanged.
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports BririVel.ChemProject

Namespace ChemProject.StepConverters
Class ExceptLastStepConverter : Implements IValueConverter
    '' MAKE RUNS SYNSTEP COLLECTION REFLECT 1 LESS THAN THE CURRENT COLLECTION.  THE EXCLUDED ITEM SHOULD BE THE LAST STEP.
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim locInputs As ObservableCollection(Of SynthesisElements.SynStep) = value
        Dim locOutputs As New ObjectModel.ObservableCollection(Of SynthesisElements.SynStep)
        ' Stopping at Count - 2 drops the final step; a list with zero or one step gives an empty
        ' collection. Since the result is a separate collection, steps added to the source later
        ' do not appear in it.
        For locIdx = 0 To locInputs.Count - 2
            locOutputs.Add(locInputs(locIdx))
        Next
        Return locOutputs
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
End Namespace
