Imports System.Globalization

''' <summary>
''' Colour of a brush, for bindings that need a Color (El_ContentShower's shadow). A brush that is
''' not a solid colour gives Transparent.
''' </summary>
Public Class ConvCol_BrushToColor
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim brush = TryCast(values(0), SolidColorBrush)
        Return If(brush Is Nothing, Colors.Transparent, brush.Color)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Colour of a brush (values(0)) faded by a ratio (values(1), 0 to 1): at ratio 0 the colour is
''' as it is, at 1 it is fully transparent.
''' </summary>
Public Class ConvCol_ColorToRatio
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim brush = TryCast(values(0), SolidColorBrush)
        If brush Is Nothing OrElse Not TypeOf values(1) Is Double Then Return Colors.Transparent
        Dim ratio = CDbl(values(1))
        Dim c = brush.Color
        Return Color.FromArgb(CByte(c.A * (1 - ratio)), c.R, c.G, c.B)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
