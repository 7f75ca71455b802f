Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports BririVel.ChemProject

Namespace ChemProject.RunsConverters
''' <summary>
''' The limit is bound on its own as well as through the operation so the result refreshes when the
''' limit changes. The formula must stay equal to the one used on OK.
''' </summary>
Class RunsPerStepConverter : Implements IMultiValueConverter
    '' DISPLAYS THE NECESSARY RUNS PER STEP TO ACHIEVE THE UVL
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        Dim locVolume As Single
        Dim locOp As SynthesisElements.Operation
        Dim locRunsPerStep As Double

        Try
            ' A value that will not convert to Single leaves the cell blank.
            locVolume = values(0)
        Catch
            Return Nothing
        End Try

        locOp = values(1)

        If Not IsNothing(locOp) AndAlso locVolume > 0 Then
            ' For example, effective volume 250 and limit 100 gives 3.
            locRunsPerStep = Math.Max(1, Math.Ceiling(locOp.EffectiveVolume / locVolume))
            Return locRunsPerStep.ToString
        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
End Namespace

Namespace ChemProject.UsageConverters
''' <summary>
''' Shows how full the vessel is on each run as a percentage of the upper volume limit.
''' </summary>
Class UsagePercentConverter : Implements IMultiValueConverter
    '' DISPLAYS THE AMOUNT OF VOLUME AT A STEP IN TERMS OF THE UPPER VOLUME LIMIT
    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

        Dim locVolumeLimit As Single
        Dim locOp As SynthesisElements.Operation
        Dim locRunsPerStep As Double
        Dim locVolumePerStep As Double

        Try
            locVolumeLimit = values(0)
        Catch
            Return Nothing
        End Try

        locOp = values(1)

        If Not IsNothing(locOp) AndAlso locVolumeLimit > 0 Then
            locRunsPerStep = Math.Max(1, Math.Ceiling(locOp.EffectiveVolume / locVolumeLimit))
            locVolumePerStep = locOp.EffectiveVolume / locRunsPerStep
            ' For example, 250 over 3 runs is 83.3 per run, shown as "83". The result stays at or
            ' below 100 because the run count is never less than volume/limit.
            Return Format(100 * locVolumePerStep / locVolumeLimit, "0")

        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
End Namespace
