' Shows a numeric field as blank when its value is zero and as its text otherwise, and passes
' edited text back through DecimalSeparatorConv's ConvertBack.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports BririVel.ChemProject.CustomControls

Namespace ChemProject.FieldConverters
Class ZeroToBlankConverter : Implements IValueConverter
    Public Function Convert(o As Object, t As Type, p As Object, c As CultureInfo) As Object Implements IValueConverter.Convert
        ' Val reads only a leading number, so text that does not begin with digits also counts as
        ' zero and shows blank.
        If Val(o) = 0 Then Return ""
        Return o.ToString
    End Function
    Public Function ConvertBack(o As Object, st As Type, p As Object, c As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return (New DecimalSeparatorConv).ConvertBack(o, Nothing, Nothing, Nothing)
    End Function

End Class
End Namespace
