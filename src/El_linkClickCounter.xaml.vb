' Wraps the counter label and icon, so that inline XAML content sets the label's text through the
' Text property.
Imports System.Windows.Markup

''' <summary>
''' Логика взаимодействия для El_linkClickCounter.xaml
''' </summary>
<ContentProperty("Text")>
Partial Public Class El_LinkClickCounter
    Public Property Text As String
        Set(value As String)
            DataCount.Text = value
        End Set
        Get
            Return DataCount.Text
        End Get
    End Property
    Public Property FontSize As Double
        Set(value As Double)
            DataCount.FontSize = getVSize(value)
            ' The icon takes value plus 10 before conversion, so setting 12 yields getVSize(22).
            MyIcon.FontSize = getVSize(value + 10)
        End Set
        Get
            ' Returns the converted label size, not necessarily the assigned value.
            Return DataCount.FontSize
        End Get
    End Property
End Class
