Imports System.Windows.Data
Imports BririVel.ChemProject.CustomControls
Imports BririVel.ChemProject.SynthesisElements


Namespace ChemProject.LabelConverters
Friend Class StepLabelConverter : Implements IValueConverter
    ''' <summary>
    ''' Label is "StepNumber: Name". ConvertBack returns Nothing and the column is read-only.
    ''' </summary>
    Public Function Convert(o As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The bound value is expected to be a non-null SynStep; another type fails the implicit
        ' conversion, and Nothing fails when StepNumber is read.
        Dim locStep As SynStep = o

        ' For example, StepNumber 3 with Name "Filtration" gives "3: Filtration".
        Return (locStep.StepNumber).ToString + ": " + locStep.Name
    End Function
    Public Function ConvertBack(o As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
End Namespace

Namespace ChemProject.OperationConverters
''' <summary>
''' Turns an Operation into a numbered label for display, and an Operation back into its
''' operationID.
''' </summary>
Friend Class OperationLabelConverter : Implements IValueConverter

    Public Function Convert(o As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim locOp As Operation = o

        If IsNothing(locOp) Then
            ' Prompt shown while a step has no limiting operation.
            Return "  select"
        Else
            ' One-based position within the parent step, matching the context menu numbering.
            Dim locIdx As Integer = locOp.ParentStep.Operations.AsObservableCollection.IndexOf(locOp) + 1
            ' For example, the second operation "Reflux" gives "2: Reflux"; an operation missing
            ' from its parent's collection gets IndexOf -1 and shows "0:".
            Return locIdx.ToString & ": " & locOp.Name
        End If
    End Function
    Public Function ConvertBack(o As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' No selection goes back as DBNull.Value rather than Nothing, so a data-backed field
        ' receives a database null.
        If IsNothing(CType(o, Operation)) Then
            Return DBNull.Value
        Else
            ' Late-bound member access on the Object parameter; the selected operation is stored
            ' by its ID.
            Return o.operationID
        End If
    End Function
End Class
End Namespace
