' Supplies the shared base for the editor controls: a Border that owns a display TextBlock and an
' error TextBlock, which subclasses place into their own visual tree. The style properties here
' forward to the display block, so a subclass that binds its editor to that block restyles both
' views at once.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Common_EditEl
    Inherits Border
    Public VisibleData As TextBlock
    Public ErrorsData As TextBlock
    Public _DefaultText As String
    ''' <summary>
    ''' Subclasses read this to decide whether Text goes to the editor or to the display block.
    ''' </summary>
    Public EditStatus As Boolean = False
    Sub New()
        VisibleData = New TextBlock() With {.VerticalAlignment = VerticalAlignment.Center, .TextWrapping = TextWrapping.Wrap}
        ' The error block starts hidden; only a subclass shows it or fills it.
        ErrorsData = New TextBlock() With {.VerticalAlignment = VerticalAlignment.Center, .TextWrapping = TextWrapping.Wrap, .Foreground = New SolidColorBrush(Color.FromRgb(240, 128, 128)), .Visibility = Visibility.Hidden}
    End Sub
    Public Property Foreground As Brush
        Get
            Return VisibleData.Foreground
        End Get
        Set(value As Brush)
            VisibleData.Foreground = value
        End Set
    End Property
    Public Property FontFamily As FontFamily
        Get
            Return VisibleData.FontFamily
        End Get
        Set(value As FontFamily)
            VisibleData.FontFamily = value
        End Set
    End Property
    Public Property FontSize As Double
        Get
            Return VisibleData.FontSize
        End Get
        Set(value As Double)
            ' The size passes through ModFS.getVSize first, so the getter returns the converted
            ' size rather than the raw assigned value.
            VisibleData.FontSize = ModFS.getVSize(value)
        End Set
    End Property
    Public Property DefaultText As String
        Get
            Return _DefaultText
        End Get
        Set(value As String)
            _DefaultText = value
            ' The display block shows the placeholder until real text is assigned.
            VisibleData.Text = value
        End Set
    End Property
    Public Property OldText As String
End Class
