' Returns True when the bound value compares greater than zero; the Object is compared late-bound,
' and parameter and culture are ignored.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
    Friend Class LargerThanConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value > 0
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Converting back is refused, so the binding can only run one way.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
