' Glyph buttons that share one construction pattern: bold Book Antiqua sized through getVSize(20),
' a Unicode symbol as content, a fixed foreground colour, then the application style "Button_01".
' They differ only in glyph and colour. Button_Smile adds mouse handlers that swap its foreground.
' Button_Icons instead shows a Rectangle filled with a solid colour and masked by an image, so the
' image's opaque pixels form the icon. PaintIcon recolours it when the mouse enters or leaves and
' when the pressed state changes. It also carries seven Brush dependency properties that no code
' in this class reads.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class Button_Ok
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "🆗"
        Foreground = New SolidColorBrush(Color.FromRgb(33, 235, 11))
        ' Assigning Style last does not undo the lines above: in WPF a local FontSize, Foreground
        ' and so on outranks style setters, so the style can only supply properties left unset
        ' here.
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Edit_Pen
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "✏"
        Foreground = New SolidColorBrush(Color.FromRgb(33, 235, 11))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Cancel
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "⊘"
        Foreground = New SolidColorBrush(Color.FromRgb(255, 155, 11))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Accept
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "✓"
        Foreground = New SolidColorBrush(Color.FromRgb(11, 255, 200))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Star
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "★"
        Foreground = New SolidColorBrush(Color.FromRgb(160, 160, 160))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class


Public Class Button_Plus
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "➕"
        Foreground = New SolidColorBrush(Color.FromRgb(160, 200, 160))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Smile
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "😃"
        Foreground = New SolidColorBrush(Color.FromRgb(0, 200, 200))
        Style = Application.Current.FindResource("Button_01")
    End Sub

    ''' <summary>
    ''' Raises green and blue from 200 to 255 while the pointer is over the button. As a local
    ''' value, this also outranks any hover trigger in Button_01.
    ''' </summary>
    Private Sub Button_Smile_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 255))
    End Sub

    Private Sub Button_Smile_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' Restores exactly the constructor's colour, so the two values have to be changed
        ' together.
        Foreground = New SolidColorBrush(Color.FromRgb(0, 200, 200))
    End Sub
End Class

Public Class Button_SendMessage
    Inherits Button
    Public Sub New()
        FontSize = getVSize(20) '16 кегель
        FontWeight = Windows.FontWeights.Bold
        FontFamily = New FontFamily("Book Antiqua")
        Content = "🖅"
        Foreground = New SolidColorBrush(Color.FromRgb(200, 180, 255))
        Style = Application.Current.FindResource("Button_01")
    End Sub
End Class

Public Class Button_Icons
    Inherits Button

    ''' <summary>
    ''' Registered without PropertyMetadata, so each defaults to Nothing and has no change callback;
    ''' setting one runs no code in this class.
    ''' </summary>
    Public Shared ReadOnly ForegroundEnterProperty As DependencyProperty = DependencyProperty.Register("ForegroundEnter", GetType(Brush), GetType(Button_Icons))
    Public Shared ReadOnly ForegroundPressedProperty As DependencyProperty = DependencyProperty.Register("ForegroundPressed", GetType(Brush), GetType(Button_Icons))
    Public Shared ReadOnly BackgroundEnterProperty As DependencyProperty = DependencyProperty.Register("BackgroundEnter", GetType(Brush), GetType(Button_Icons))
    Public Shared ReadOnly BackgroundPressedProperty As DependencyProperty = DependencyProperty.Register("BackgroundPressed", GetType(Brush), GetType(Button_Icons))
    Public Shared ReadOnly BorderDefaultedProperty As DependencyProperty = DependencyProperty.Register("BorderDefaulted", GetType(Brush), GetType(Button_Icons))
    Public Shared ReadOnly BorderEnterProperty As DependencyProperty = DependencyProperty.Register("BorderEnter", GetType(Brush), GetType(Button_Icons))
    Public Shared ReadOnly BorderPressedProperty As DependencyProperty = DependencyProperty.Register("BorderPressed", GetType(Brush), GetType(Button_Icons))

    ''' <summary>
    ''' A CLR wrapper only: XAML and bindings call SetValue on the dependency property directly, so
    ''' logic added to these accessors would be bypassed.
    ''' </summary>
    Public Property ForegroundEnter As Brush
        Get
            Return GetValue(ForegroundEnterProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(ForegroundEnterProperty, Value)
        End Set
    End Property

    Public Property ForegroundPressed As Brush
        Get
            Return GetValue(ForegroundPressedProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(ForegroundPressedProperty, Value)
        End Set
    End Property

    Public Property BackgroundEnter As Brush
        Get
            Return GetValue(BackgroundEnterProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(BackgroundEnterProperty, Value)
        End Set
    End Property

    Public Property BackgroundPressed As Brush
        Get
            Return GetValue(BackgroundPressedProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(BackgroundPressedProperty, Value)
        End Set
    End Property

    Public Property BorderDefaulted As Brush
        Get
            Return GetValue(BorderDefaultedProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(BorderDefaultedProperty, Value)
        End Set
    End Property

    Public Property BorderEnter As Brush
        Get
            Return GetValue(BorderEnterProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(BorderEnterProperty, Value)
        End Set
    End Property

    Public Property BorderPressed As Brush
        Get
            Return GetValue(BorderPressedProperty)
        End Get
        Set(ByVal Value As Brush)
            SetValue(BorderPressedProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Icon content: the opaque pixels of ImageSource give the shape, ColorSVG* its colour by
    ''' state, FadeInSVG the seconds a colour change takes, MaxImage* the largest size it is
    ''' fitted into (keeping proportions).
    ''' </summary>
    Private ReadOnly IconShape As New Shapes.Rectangle With {.Fill = Brushes.Black}
    ''' <summary>
    ''' The getter reads the image back from the opacity mask and gives Nothing before the first
    ''' assignment. Value must not be Nothing, since its Width and Height are read. Each set puts
    ''' the same IconShape instance back into Content.
    ''' </summary>
    Public Property ImageSource As ImageSource
        Get
            Return CType(IconShape.OpacityMask, ImageBrush)?.ImageSource
        End Get
        Set(ByVal Value As ImageSource)
            IconShape.OpacityMask = New ImageBrush(Value) With {.Stretch = Stretch.Uniform}
            ' The natural image size is only a request. With a 64×32 image and MaxImageWidth 32,
            ' the rectangle becomes 32×32, and Stretch.Uniform draws the image 32×16, centred,
            ' leaving the rest masked out.
            IconShape.Width = Value.Width
            IconShape.Height = Value.Height
            Content = IconShape
        End Set
    End Property

    ''' <summary>
    ''' These limits sit on IconShape itself, so they apply whether they are set before or after
    ''' ImageSource.
    ''' </summary>
    Public Property MaxImageHeight As Double
        Get
            Return IconShape.MaxHeight
        End Get
        Set(ByVal Value As Double)
            IconShape.MaxHeight = Value
        End Set
    End Property

    Public Property MaxImageWidth As Double
        Get
            Return IconShape.MaxWidth
        End Get
        Set(ByVal Value As Double)
            IconShape.MaxWidth = Value
        End Set
    End Property

    Private _ColorSVG As Color = Colors.Black
    ''' <summary>
    ''' Setting it repaints the fill at once, with no fade. It is also the colour returned to on
    ''' leave, or on release away from the button.
    ''' </summary>
    Public Property ColorSVG As Color
        Get
            Return _ColorSVG
        End Get
        Set(ByVal Value As Color)
            _ColorSVG = Value
            IconShape.Fill = New SolidColorBrush(Value)
        End Set
    End Property
    ''' <summary>
    ''' Plain auto-properties: changing one does not repaint, and the new value shows only at the
    ''' next enter or press change.
    ''' </summary>
    Public Property ColorSVGMouseOver As Color = Colors.Black
    Public Property ColorSVGPressed As Color = Colors.Black
    ''' <summary>
    ''' Defaults to 0 and is passed unchanged to A_FlashSolidColorBrushUI on every repaint.
    ''' </summary>
    Public Property FadeInSVG As Double

    Private Sub Button_Icons_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        PaintIcon(ColorSVGMouseOver)
    End Sub

    Private Sub Button_Icons_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        PaintIcon(ColorSVG)
    End Sub

    Protected Overrides Sub OnIsPressedChanged(e As DependencyPropertyChangedEventArgs)
        MyBase.OnIsPressedChanged(e)
        ' Pressed wins, then hover, then the base colour. Releasing over the button gives
        ' ColorSVGMouseOver; releasing after dragging off gives ColorSVG.
        PaintIcon(If(IsPressed, ColorSVGPressed, If(IsMouseOver, ColorSVGMouseOver, ColorSVG)))
    End Sub

    Private Sub PaintIcon(NewColor As Color)
        ' Fill must already be a SolidColorBrush or CType throws. It starts as Brushes.Black and
        ' the ColorSVG setter keeps it solid. The helper's result replaces the fill.
        IconShape.Fill = A_FlashSolidColorBrushUI(CType(IconShape.Fill, SolidColorBrush).Color, NewColor, FadeInSVG)
    End Sub
End Class
