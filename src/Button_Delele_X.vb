' Two red cross buttons that differ only in the glyph they show. Each constructor sets font, glyph
' and colour as local values and then applies the shared application style "Button_01".
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Button_Delele_X
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "✗"
        Foreground = New SolidColorBrush(Color.FromRgb(255, 11, 11))
        ' FindResource throws if "Button_01" is missing from application resources. The local
        ' values set above outrank any setters in that style.
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Delele_X2
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "🗙"
        Foreground = New SolidColorBrush(Color.FromRgb(255, 11, 11))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class
