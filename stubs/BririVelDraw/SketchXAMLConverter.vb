' Stand-in for the reaction drawing editor's sketch view: shows "reactant → product" as text.
Namespace BririVel.BririVelDraw
    Public Class SketchXAMLConverter
        Implements IValueConverter

        ''' <summary>A TextBlock "reactant → product" for the sketch XML in value, or Nothing for an empty sketch.</summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Dim sketch = DrawingEditor.GetSketchInfo(TryCast(value, String))
            If sketch Is Nothing Then Return Nothing
            Return New TextBlock With {.Text = sketch.Reactants.First.Name & " → " & sketch.Products.First.Name,
                                       .VerticalAlignment = VerticalAlignment.Center, .HorizontalAlignment = HorizontalAlignment.Center}
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException
        End Function
    End Class
End Namespace
