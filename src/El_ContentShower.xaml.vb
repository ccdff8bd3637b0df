' A collapsible panel: clicking its header toggles a content area that slides open with a height
' animation or collapses at once, while hover and an active flag recolor the header background and
' arrow. Colors, title, maximum content height and the hosted ContentControl are dependency
' properties whose change callbacks copy each new value onto a named element of the markup. IsOpen
' and IsActive are plain fields whose setters drive the visuals directly, so they are neither
' bindable nor styled. The hover handlers read IsOpen and IsActive to choose which brush to
' restore when the pointer leaves.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Public Class El_ContentShower

    ''' <summary>
    ''' Both flags start False without running either setter, so the initial look comes from the
    ''' markup alone.
    ''' </summary>
    Private _isOpen As Boolean, _isActive As Boolean

    ''' <summary>
    ''' No change callback is registered, so ForegroundOn is read only when the pointer enters the
    ''' header; changing it shows no effect until then.
    ''' </summary>
    Public Shared ReadOnly ForegroundOnProperty As DependencyProperty = DependencyProperty.Register("ForegroundOn", GetType(Brush), GetType(El_ContentShower),
                                                                           New PropertyMetadata(New SolidColorBrush(Color.FromRgb(&HF3, &HAB, &H49))))

    ''' <summary>
    ''' Default metadata values never fire the callback, so the arrow keeps the markup's color until
    ''' ForegroundOff is actually assigned.
    ''' </summary>
    Public Shared ReadOnly ForegroundOffProperty As DependencyProperty = DependencyProperty.Register("ForegroundOff", GetType(Brush), GetType(El_ContentShower),
                                                                        New PropertyMetadata(New SolidColorBrush(Color.FromRgb(&HC8, &HC8, &HC8)), AddressOf ForegroundOffPropertyChange))

    Public Shared ReadOnly ForegroundActiveProperty As DependencyProperty = DependencyProperty.Register("ForegroundActive", GetType(Brush), GetType(El_ContentShower),
                                                                       New PropertyMetadata(New SolidColorBrush(Color.FromRgb(&HF3, &HAB, &H49))))

    ''' <summary>
    ''' BorderOn and BorderOpen have no callback and are read only by the hover handlers and the
    ''' IsOpen setter, whereas BorderOff also repaints MyBorder immediately through its callback.
    ''' </summary>
    Public Shared ReadOnly BorderOnProperty As DependencyProperty = DependencyProperty.Register("BorderOn", GetType(Brush), GetType(El_ContentShower),
                                                                New PropertyMetadata(New SolidColorBrush(Color.FromRgb(&H0, &H33, &H33))))

    Public Shared ReadOnly BorderOffProperty As DependencyProperty = DependencyProperty.Register("BorderOff", GetType(Brush), GetType(El_ContentShower),
                                                                        New PropertyMetadata(New SolidColorBrush(Color.FromArgb(&H7F, &H32, &H32, &H32)), AddressOf BorderOffPropertyChange))

    Public Shared ReadOnly BorderOpenProperty As DependencyProperty = DependencyProperty.Register("BorderOpen", GetType(Brush), GetType(El_ContentShower),
                                                                 New PropertyMetadata(New SolidColorBrush(Color.FromRgb(&H41, &H41, &H41))))


    ''' <summary>
    ''' The callback reads the brush as a SolidColorBrush, since its color is copied onto the
    ''' content shadow.
    ''' </summary>
    Public Shared ReadOnly ContentBackgroundProperty As DependencyProperty = DependencyProperty.Register("ContentBackground", GetType(Brush), GetType(El_ContentShower),
                                                                        New PropertyMetadata(New SolidColorBrush(Color.FromRgb(&H32, &H32, &H32)), AddressOf ContentBackgroundPropertyChange))

    ''' <summary>
    ''' PositiveInfinity leaves the scroll area unbounded; a finite value caps the height that the
    ''' IsOpen setter measures and animates to.
    ''' </summary>
    Public Shared ReadOnly MaxHeightContentProperty As DependencyProperty = DependencyProperty.Register("MaxHeightContent", GetType(Double), GetType(El_ContentShower),
                                                                         New PropertyMetadata(Double.PositiveInfinity, AddressOf MaxHeightContentPropertyChange))


    ''' <summary>
    ''' Registered under the name Content; the hosted element is placed inside MyContentControl, and
    ''' Nothing empties it.
    ''' </summary>
    Public Shared ReadOnly contentProperty As DependencyProperty = DependencyProperty.Register("Content", GetType(ContentControl), GetType(El_ContentShower),
                                                                      New PropertyMetadata(Nothing, AddressOf ContentPropertyChange))

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register("Title", GetType(String), GetType(El_ContentShower),
                                                                        New PropertyMetadata("Заголовок элемента", AddressOf TitlePropertyChange))

    ''' <summary>
    ''' Each callback casts the sender back to this control and copies the new value onto one named
    ''' element; the properties are registered with this type as owner, so the sender is an instance
    ''' of it.
    ''' </summary>
    Private Shared Sub ForegroundOffPropertyChange(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c_sender = TryCast(sender, El_ContentShower)
        Dim newValue As Brush = e.NewValue
        c_sender.Arrow.Foreground = newValue
    End Sub

    Private Shared Sub BorderOffPropertyChange(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c_sender = TryCast(sender, El_ContentShower)
        Dim newValue As Brush = e.NewValue
        c_sender.MyBorder.Background = newValue
    End Sub

    ''' <summary>
    ''' The same brush fills the scroll area and supplies the shadow color, so the shadow matches
    ''' the content fill.
    ''' </summary>
    Private Shared Sub ContentBackgroundPropertyChange(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c_sender = TryCast(sender, El_ContentShower)
        Dim newValue As Brush = e.NewValue
        c_sender.ContentScroll.Background = TryCast(newValue, SolidColorBrush)
        c_sender.ContentShadow.Color = TryCast(newValue, SolidColorBrush).Color
    End Sub

    Private Shared Sub MaxHeightContentPropertyChange(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c_sender = TryCast(sender, El_ContentShower)
        Dim newValue As Double = e.NewValue
        c_sender.ContentScroll.MaxHeight = newValue
    End Sub

    Private Shared Sub ContentPropertyChange(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c_sender = TryCast(sender, El_ContentShower)
        Dim newValue As ContentControl = e.NewValue
        c_sender.MyContentControl.Content = newValue
    End Sub

    Private Shared Sub TitlePropertyChange(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim c_sender = TryCast(sender, El_ContentShower)
        Dim newValue As String = e.NewValue
        c_sender.Descr.Text = newValue
    End Sub


    ''' <summary>
    ''' These attributes only affect how designers and property grids list the properties; the
    ''' values live in the dependency properties above.
    ''' </summary>
    <Category("Настройки цвета")>
    <Description("Цвет текста при отводе указателя мыши")>
    <Bindable(True)>
    Public Property ForegroundOn As Brush
        Get
            Return GetValue(ForegroundOnProperty)
        End Get
        Set(value As Brush)
            SetValue(ForegroundOnProperty, value)
        End Set
    End Property

    <Category("Настройки цвета")>
    <Description("Цвет текста при наведении указателя мыши")>
    <Bindable(True)>
    Public Property ForegroundOff As Brush
        Get
            Return GetValue(ForegroundOffProperty)
        End Get
        Set(value As Brush)
            SetValue(ForegroundOffProperty, value)
        End Set
    End Property

    <Category("Настройки цвета")>
    <Description("Цвет текста в активном состоянии (при изменении IsActive)")>
    <Bindable(True)>
    Public Property ForegroundActive As Brush
        Get
            Return GetValue(ForegroundActiveProperty)
        End Get
        Set(value As Brush)
            SetValue(ForegroundActiveProperty, value)
        End Set
    End Property

    <Category("Настройки цвета")>
    <Description("Цвет фона заголовка при отводе указателя мыши")>
    <Bindable(True)>
    Public Property BorderOn As Brush
        Get
            Return GetValue(BorderOnProperty)
        End Get
        Set(value As Brush)
            SetValue(BorderOnProperty, value)
        End Set
    End Property

    <Category("Настройки цвета")>
    <Description("Цвет фона заголовка при наведении указателя мыши")>
    <Bindable(True)>
    Public Property BorderOff As Brush
        Get
            Return GetValue(BorderOffProperty)
        End Get
        Set(value As Brush)
            SetValue(BorderOffProperty, value)
        End Set
    End Property

    <Category("Настройки цвета")>
    <Description("Цвет фона заголовка при открытии контента")>
    <Bindable(True)>
    Public Property BorderOpen As Brush
        Get
            Return GetValue(BorderOpenProperty)
        End Get
        Set(value As Brush)
            SetValue(BorderOpenProperty, value)
        End Set
    End Property

    <Category("Настройки цвета")>
    <Description("Цвет фона контента")>
    <Bindable(True)>
    Public Property ContentBackground As Brush
        Get
            Return GetValue(ContentBackgroundProperty)
        End Get
        Set(value As Brush)
            SetValue(ContentBackgroundProperty, value)
        End Set
    End Property

    <Category("Остальные настройки")>
    <Description("Максимальная высота контента при открытии")>
    <Bindable(True)>
    Public Property MaxHeightContent As Double
        Get
            Return GetValue(MaxHeightContentProperty)
        End Get
        Set(value As Double)
            SetValue(MaxHeightContentProperty, value)
        End Set
    End Property

    <Category("Внешний вид")>
    <Description("Текст заголовка элемента")>
    <Bindable(True)>
    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property Content As ContentControl
        Get
            Return GetValue(contentProperty)
        End Get
        Set(value As ContentControl)
            SetValue(contentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The setter reruns its branch even when the value is unchanged, so assigning True again
    ''' replays the opening animation.
    ''' </summary>
    Public Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
        Set(value As Boolean)
            _isOpen = value

            If _isOpen Then

                ' Making the stack visible and clearing any fixed Height lets Measure with
                ' infinite space report the full natural height; a collapsed element measures as
                ' zero, and a Height left from a previous opening would be reported instead.
                ContentStack.Visibility = Visibility.Visible
                ContentStack.ClearValue(HeightProperty)
                ContentStack.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))

                ' Animates Height from 0 to the measured height over 0.3 s with a cubic ease-out;
                ' content measuring 120 grows from 0 to 120. FillBehavior.Stop discards the
                ' animated value at the end, which is why the next line sets the same height
                ' locally.
                ContentStack.BeginAnimation(HeightProperty, New DoubleAnimation(0, ContentStack.DesiredSize.Height, TimeSpan.FromSeconds(0.3), FillBehavior.Stop) With {.EasingFunction = New CubicEase With {.EasingMode = EasingMode.EaseOut}})

                ' The running animation overrides this local value; once it stops, Height stays
                ' fixed at the measured value, so later content changes do not resize the open
                ' panel.
                ContentStack.Height = ContentStack.DesiredSize.Height

                Descr.FontWeight = FontWeights.Bold
                ' The arrow text switches between the open and closed glyphs; only opening sets
                ' the header background, here to BorderOpen.
                Arrow.Text = "k"
                MyBorder.Background = BorderOpen

            Else
                ' Closing collapses instantly without animation and leaves the header background
                ' as it is; the next mouse-leave sets it to BorderOff.
                ContentStack.Visibility = Visibility.Collapsed

                Descr.FontWeight = FontWeights.Regular
                Arrow.Text = "j"
            End If
        End Set
    End Property

    ''' <summary>
    ''' Setting passes the arrow's current color and the ForegroundActive or ForegroundOff color to
    ''' A_FlashSolidColorBrushUI with 0.3 and assigns the returned brush; both brushes are read as
    ''' SolidColorBrush.
    ''' </summary>
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value

            If _isActive Then
                Arrow.Foreground = A_FlashSolidColorBrushUI(TryCast(Arrow.Foreground, SolidColorBrush).Color, TryCast(ForegroundActive, SolidColorBrush).Color, 0.3)
            Else
                Arrow.Foreground = A_FlashSolidColorBrushUI(TryCast(Arrow.Foreground, SolidColorBrush).Color, TryCast(ForegroundOff, SolidColorBrush).Color, 0.3)
            End If
        End Set
    End Property


    ''' <summary>
    ''' Any mouse button pressed on the header toggles the panel.
    ''' </summary>
    Private Sub Top_MouseDown(sender As Object, e As MouseButtonEventArgs)
        IsOpen = Not IsOpen
    End Sub

    Private Sub Top_MouseEnter(sender As Object, e As MouseEventArgs)
        MyBorder.Background = BorderOn
        ' While active, hover leaves the arrow alone, so the active color persists until IsActive
        ' is cleared.
        If Not IsActive Then Arrow.Foreground = A_FlashSolidColorBrushUI(TryCast(Arrow.Foreground, SolidColorBrush).Color, TryCast(ForegroundOn, SolidColorBrush).Color, 0.3)
    End Sub

    ''' <summary>
    ''' An open panel returns to BorderOpen and a closed one to BorderOff, so the open color
    ''' survives hovering.
    ''' </summary>
    Private Sub Top_MouseLeave(sender As Object, e As MouseEventArgs)
        If IsOpen Then
            MyBorder.Background = BorderOpen
        Else
            MyBorder.Background = BorderOff
        End If
        If Not IsActive Then Arrow.Foreground = A_FlashSolidColorBrushUI(TryCast(Arrow.Foreground, SolidColorBrush).Color, TryCast(ForegroundOff, SolidColorBrush).Color, 0.3)
    End Sub
End Class
