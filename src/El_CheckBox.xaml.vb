' Implements a clickable check box whose selection state is a plain Boolean field, while its
' colors and title are dependency properties. A mouse press on ForMouse toggles IsSelected. The
' IsSelected setter then repaints the indicator CheckView, its symbol CheckViewSymb, the
' background MyBorder and the text Descr from the current brush properties, using short
' animations. Mouse enter and leave handlers repaint MyBorder and fade Descr according to the same
' flag. Only ForegroundOff, BorderOff and Title push new values into the visuals at once; the
' other brushes are read only when the state changes or the pointer enters or leaves.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class El_CheckBox
#Region "ФУНКЦИИ ОБРАБОТКИ ТОЧЕК ПРИВЯЗОК"

#Region "Функции обработки свойств для правой анимации стрелки и мыши"

    'Изменение цвета текста при неактивности блока
    Private Shared Sub ForegroundOffPropertyChange(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' WPF runs this callback only when the value changes, so the registered default never
        ' reaches Descr through this path. A new brush goes straight to Descr.Foreground whatever
        ' the current selection or hover state is.
        Dim MyElement As El_CheckBox = TryCast(sender, El_CheckBox)
        Dim MyValue As Brush = e.NewValue
        MyElement.Descr.Foreground = MyValue
    End Sub

    'Изменение цвета фона при неактивности блока
    Private Shared Sub BorderOffPropertyChange(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' A new BorderOff brush replaces MyBorder.Background immediately, even while the box is
        ' selected, and stays until the next state change or mouse event repaints it.
        Dim MyElement As El_CheckBox = TryCast(sender, El_CheckBox)
        Dim MyValue As Brush = e.NewValue
        MyElement.MyBorder.Background = MyValue
    End Sub

    'Изменение наименования обработки
    Private Shared Sub TitlePropertyChange(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Descr.Text follows Title only from its first change on, because the callback is not run
        ' for the registered default text.
        Dim MyElement As El_CheckBox = TryCast(sender, El_CheckBox)
        Dim MyValue As String = e.NewValue
        MyElement.Descr.Text = MyValue
    End Sub
#End Region

#End Region

#Region "СОЗДАНИЕ ЗАВИСИМОСТЕЙ КОНТРОЛЛЕРА, ОПРЕДЕЛЕНИЕ СВОЙСТВ ЭЛЕМЕНТА"

#Region "СОЗДАНИЕ ЗАВИСИМОСТЕЙ"

    ''' <summary>
    ''' Defaults apply to every instance until a value is set. ForegroundOn, ForegroundOff and
    ''' ForegroundSelected all default to the same gray (220,220,220), so with defaults the text
    ''' color never visibly changes between states.
    ''' </summary>
    Public Shared ReadOnly ForegroundOnProperty As DependencyProperty =
        DependencyProperty.Register("ForegroundOn",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(220, 220, 220))))
    Public Shared ReadOnly ForegroundOffProperty As DependencyProperty =
        DependencyProperty.Register("ForegroundOff",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(220, 220, 220)), AddressOf ForegroundOffPropertyChange))
    Public Shared ReadOnly ForegroundSelectedProperty As DependencyProperty =
        DependencyProperty.Register("ForegroundSelected",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(220, 220, 220))))
    Public Shared ReadOnly BorderOnProperty As DependencyProperty =
        DependencyProperty.Register("BorderOn",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(0, 51, 51))))
    Public Shared ReadOnly BorderOffProperty As DependencyProperty =
        DependencyProperty.Register("BorderOff",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromArgb(127, 50, 50, 50)), AddressOf BorderOffPropertyChange))
    Public Shared ReadOnly BorderSelectedProperty As DependencyProperty =
        DependencyProperty.Register("BorderSelected",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(65, 65, 65))))
    Public Shared ReadOnly CheckViewSelectedProperty As DependencyProperty =
        DependencyProperty.Register("CheckViewSelected",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(177, 115, 0))))
    ''' <summary>
    ''' Brushes.Transparent is a SolidColorBrush, which the color fades in the IsSelected setter
    ''' require.
    ''' </summary>
    Public Shared ReadOnly CheckViewUnselectedProperty As DependencyProperty =
        DependencyProperty.Register("CheckViewUnselected",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(Brushes.Transparent))
    Public Shared ReadOnly CheckViewBorderSelectedProperty As DependencyProperty =
        DependencyProperty.Register("CheckViewBorderSelected",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(177, 115, 0))))
    Public Shared ReadOnly CheckViewBorderUnselectedProperty As DependencyProperty =
        DependencyProperty.Register("CheckViewBorderUnselected",
                                    GetType(Brush), GetType(El_CheckBox), New PropertyMetadata(New SolidColorBrush(Color.FromRgb(150, 150, 150))))
    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register("Title",
                                    GetType(String), GetType(El_CheckBox), New PropertyMetadata("Какой-то текст", AddressOf TitlePropertyChange))
#End Region

#Region "ОПРЕДЕЛЕНИЕ СВОЙСТВ ЭЛЕМЕНТА"

#Region "Функция описания цветов элемента"

    <Category("Настройки цвета"), Description("Цвет текста при отводе указателя мыши"), Bindable(True)>
    Public Property ForegroundOn As Brush
        Get
            ' GetValue returns Object, which is narrowed to Brush on return; SetValue refuses
            ' values that are not Brush, because the property was registered with that type.
            Return GetValue(ForegroundOnProperty)
        End Get
        Set(value As Brush)
            SetValue(ForegroundOnProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет текста при наведении указателя мыши"), Bindable(True)>
    Public Property ForegroundOff As Brush
        Get
            Return GetValue(ForegroundOffProperty)
        End Get
        Set(value As Brush)
            SetValue(ForegroundOffProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет текста при выделении элемента (IsSelected = true)"), Bindable(True)>
    Public Property ForegroundSelected As Brush
        Get
            Return GetValue(ForegroundSelectedProperty)
        End Get
        Set(value As Brush)
            SetValue(ForegroundSelectedProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет фона заголовка при отводе указателя мыши"), Bindable(True)>
    Public Property BorderOn As Brush
        Get
            Return GetValue(BorderOnProperty)
        End Get
        Set(value As Brush)
            SetValue(BorderOnProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет фона заголовка при наведении указателя мыши"), Bindable(True)>
    Public Property BorderOff As Brush
        Get
            Return GetValue(BorderOffProperty)
        End Get
        Set(value As Brush)
            SetValue(BorderOffProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет фона заголовка при выделении элемента (IsSelected = true)"), Bindable(True)>
    Public Property BorderSelected As Brush
        Get
            Return GetValue(BorderSelectedProperty)
        End Get
        Set(value As Brush)
            SetValue(BorderSelectedProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет индикатора выбора при снятии выделения элемента (IsSelected = false)"), Bindable(True)>
    Public Property CheckViewUnselected As Brush
        Get
            Return GetValue(CheckViewUnselectedProperty)
        End Get
        Set(value As Brush)
            SetValue(CheckViewUnselectedProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет индикатора выбора при выделении элемента (IsSelected = true)"), Bindable(True)>
    Public Property CheckViewSelected As Brush
        Get
            Return GetValue(CheckViewSelectedProperty)
        End Get
        Set(value As Brush)
            SetValue(CheckViewSelectedProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет рамки индикатора выбора при снятии выделения элемента (IsSelected = false)"), Bindable(True)>
    Public Property CheckViewBorderUnselected As Brush
        Get
            Return GetValue(CheckViewBorderUnselectedProperty)
        End Get
        Set(value As Brush)
            SetValue(CheckViewBorderUnselectedProperty, value)
        End Set
    End Property

    <Category("Настройки цвета"), Description("Цвет рамки индикатора выбора при выделении элемента (IsSelected = true)"), Bindable(True)>
    Public Property CheckViewBorderSelected As Brush
        Get
            Return GetValue(CheckViewBorderSelectedProperty)
        End Get
        Set(value As Brush)
            SetValue(CheckViewBorderSelectedProperty, value)
        End Set
    End Property

#End Region

#Region "Функция описания наименования элемента"
    <Category("Внешний вид"), Description("Текст заголовка элемента"), Bindable(True)>
    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property
#End Region

#Region "Функция определения состояния элемента"
    'ВЫДЕЛЕНИЕ ЭЛЕМЕНТА
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            ' There is no equality check and no change notification, so assigning the current
            ' value again replays the animations. CheckViewSelected and CheckViewUnselected must
            ' be SolidColorBrush, because TryCast gives Nothing for other brushes and reading
            ' .Color then throws.
            _IsSelected = value
            If _IsSelected Then

                ' Squeezes the indicator. With ActualHeight 20, Height animates from 20 to 17 in
                ' 0.1 s and back to 20 through AutoReverse. FillBehavior.Stop then removes the
                ' animation, so Height reverts to its own value.
                Dim HAnimation As New DoubleAnimation(CheckView.ActualHeight, CheckView.ActualHeight - 3, TimeSpan.FromSeconds(0.1), FillBehavior.Stop) With {.AutoReverse = True}
                ' The 3-pixel guard keeps the target height from going below zero; an indicator
                ' with ActualHeight 0, not yet laid out, gets no squeeze.
                If CheckView.ActualHeight >= 3 Then CheckView.BeginAnimation(HeightProperty, HAnimation)
                CheckView.Background = A_FlashSolidColorBrushUI(TryCast(CheckViewUnselected, SolidColorBrush).Color, TryCast(CheckViewSelected, SolidColorBrush).Color, 0.2)
                CheckView.BorderBrush = CheckViewBorderSelected

                ' The fade starts from the current opacity and is removed when it ends, so the
                ' local value written next is what remains. While the animation runs it overrides
                ' that value, so writing the value afterwards does not cut the fade short.
                CheckViewSymb.BeginAnimation(OpacityProperty, New DoubleAnimation(CheckViewSymb.Opacity, 1, TimeSpan.FromSeconds(0.2), FillBehavior.Stop))
                CheckViewSymb.Opacity = 1

                ' MyBorder takes BorderSelected even when the pointer is over the control, and
                ' keeps it until a mouse enter or leave repaints it.
                MyBorder.Background = BorderSelected
                Descr.Foreground = ForegroundSelected
                Descr.FontWeight = FontWeights.Bold

            Else

                ' Mirrors the selected branch without the height squeeze: the symbol fades to 0
                ' and the indicator color runs from selected back to unselected.
                CheckViewSymb.BeginAnimation(OpacityProperty, New DoubleAnimation(CheckViewSymb.Opacity, 0, TimeSpan.FromSeconds(0.2), FillBehavior.Stop))
                CheckViewSymb.Opacity = 0
                CheckView.Background = A_FlashSolidColorBrushUI(TryCast(CheckViewSelected, SolidColorBrush).Color, TryCast(CheckViewUnselected, SolidColorBrush).Color, 0.2)
                CheckView.BorderBrush = CheckViewBorderUnselected

                ' BorderOn is the same brush MouseEnter applies, so unselecting by a click while
                ' hovering keeps the hover background; ForegroundOn is set here without a fade.
                MyBorder.Background = BorderOn
                Descr.Foreground = ForegroundOn
                Descr.FontWeight = FontWeights.Regular

            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts False; this class applies no state visuals until the first assignment to IsSelected.
    ''' </summary>
    Dim _IsSelected As Boolean
#End Region

#End Region

#End Region

#Region "ОБРАБОТКА СОБЫТИЙ"
    'ОТСЛЕЖИВАНИЕ СОБЫТИЯ НАЖАТИЯ ЛЕВОЙ КНОПКИ МЫШИ
    Private Sub Top_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles ForMouse.MouseDown
        ' Runs for every mouse button, since e.ChangedButton is not inspected.
        IsSelected = Not IsSelected
    End Sub
    'ОТСЛЕЖИВАНИЕ НАВЕДЕНИЯ И ОСВОБОЖДЕНИЯ УКАЗАТЕЛЯ МЫШИ
    Private Sub Top_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles ForMouse.MouseEnter
        MyBorder.Background = BorderOn
        ' MyBorder takes BorderOn in both states. The text fades from its current color only when
        ' unselected, so a selected box keeps ForegroundSelected. Descr.Foreground must be a
        ' SolidColorBrush here.
        If Not IsSelected Then Descr.Foreground = A_FlashSolidColorBrushUI(TryCast(Descr.Foreground, SolidColorBrush).Color, TryCast(ForegroundOn, SolidColorBrush).Color, 0.3)
    End Sub
    Private Sub Top_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles ForMouse.MouseLeave
        ' When selected, only the background is restored. When unselected, MyBorder gets BorderOff
        ' and the text fades to ForegroundOff with the same 0.3 as the entry fade.
        If IsSelected Then
            MyBorder.Background = BorderSelected
        Else
            MyBorder.Background = BorderOff
            Descr.Foreground = A_FlashSolidColorBrushUI(TryCast(Descr.Foreground, SolidColorBrush).Color, TryCast(ForegroundOff, SolidColorBrush).Color, 0.3)
        End If
    End Sub
#End Region

End Class
