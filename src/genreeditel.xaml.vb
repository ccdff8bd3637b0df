Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media

''' <summary>
''' Вспомогательный элемент для редактирования списка жанров - тематики полученных/полученных через web медиаресурсов.
''' </summary>
Public Class GenreEditEl
    Inherits UserControl

    ''' <summary>
    ''' Raised only from clicks on the label, rectangle or ellipse. Selection state is not changed
    ''' here; the subscriber sets IsSelect.
    ''' </summary>
    Public Event OnSelect(sender As GenreEditEl) 'Событие выбрасывается при щелчке по элементу
    ''' <summary>
    ''' Writing this field directly skips the label update that NameMenu performs.
    ''' </summary>
    Public _NameMenu As String 'Техническое имя элемента (соотвествует имени жанра)
    Private _SingleSelectMenu As Boolean 'Зависимая переменная для свойства SingleSelectMenu
    Private _IsSelect As Boolean 'Зависимая переменная для свойства IsSelect
    Public Property IsExclusive As Boolean 'Работа только с этим жанром 
    Public Property IsParent As Boolean 'Элемент родительского списка
    Public Property Link As String 'Идентификатор связи с элементами родительского списка

    'Свойство - Основное назначение алерта-элемента пользовательского интерфейса
    Public Property NameMenu As String
        Set(value As String)
            _NameMenu = value
            'Записываем в одноименный ярлык 
            DescrMenu.Text = value
        End Set
        Get
            Return _NameMenu
        End Get
    End Property

    'Свойство - вид индикатора: круг при одиночном выборе, квадрат в остальных случаях
    Public Property SingleSelectMenu As Boolean
        Set(value As Boolean)
            _SingleSelectMenu = value
            'Определяем характер отображения
            If value = True Then
                IndRect.Visibility = Visibility.Collapsed
                IndEll.Visibility = Visibility.Visible
            Else
                IndRect.Visibility = Visibility.Visible
                IndEll.Visibility = Visibility.Collapsed
            End If
        End Set
        Get
            Return _SingleSelectMenu
        End Get
    End Property

    Public Property IsSelect As Boolean
        Set(value As Boolean)
            _IsSelect = value
            If value = True Then
                IndRect.Fill = System.Windows.Media.Brushes.OrangeRed
            Else
                IndRect.Fill = System.Windows.Media.Brushes.White
            End If
        End Set
        Get
            Return _IsSelect
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Sizes set in XAML exist only after InitializeComponent, then pass through
        ' ModFS.getVSize.
        IndRect.Width = ModFS.getVSize(IndRect.Width)
        IndRect.Height = ModFS.getVSize(IndRect.Height)
        DescrMenu.FontSize = ModFS.getVSize(DescrMenu.FontSize)
    End Sub

    Public Sub Init(mData As Concurrent.ConcurrentDictionary(Of String, String))
        ' A Nothing or empty dictionary leaves the element unchanged. Otherwise all four keys are
        ' required (a missing one throws), and the two flag values must be convertible by CBool.
        If mData Is Nothing Then Exit Sub
        If mData.Count = 0 Then Exit Sub
        NameMenu = mData("Тематика")
        IsParent = CBool(mData("Родитель"))
        Link = mData("Связь")
        IsExclusive = CBool(mData("Уникальное"))
        ' These rest colours equal the To colours of the MouseLeave fade, so the text settles back
        ' on them.
        If IsExclusive Then
            DescrMenu.Foreground = New SolidColorBrush(Color.FromRgb(150, 200, 255))
            DescrMenu.FontWeight = System.Windows.FontWeights.Bold
        Else
            DescrMenu.Foreground = New SolidColorBrush(Color.FromRgb(233, 255, 255))
        End If
    End Sub
    ''' <summary>
    ''' Обработчик события входения курсором в зону алерта-элемента
    ''' </summary>
    Private Sub Me_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        ' (0,185,185) is also the From of the non-exclusive fade. Exclusive items instead start
        ' fading from (120,80,190).
        DescrMenu.Foreground = New SolidColorBrush(Color.FromRgb(0, 185, 185))
        IndRect.Stroke = New SolidColorBrush(Color.FromRgb(255, 160, 0))
    End Sub

    ''' <summary>
    ''' Обработчик события выхода курсора из зоны алерта-элемента
    ''' </summary>
    Public Sub Me_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        ' Resets the stroke to Black rather than to any XAML value.
        IndRect.Stroke = Brushes.Black
        Dim colorAnim As ColorAnimation = New ColorAnimation()
        colorAnim.Duration = TimeSpan.FromSeconds(0.5)
        If IsExclusive Then
            colorAnim.To = Color.FromRgb(150, 200, 255)
            colorAnim.From = Color.FromRgb(120, 80, 190)
        Else
            colorAnim.To = Color.FromRgb(233, 255, 255)
            colorAnim.From = Color.FromRgb(0, 185, 185)
        End If
        ' A new brush is needed because shared brushes such as Brushes.White are frozen and cannot
        ' be animated.
        Dim brush = New SolidColorBrush()
        brush.BeginAnimation(SolidColorBrush.ColorProperty, colorAnim)
        DescrMenu.Foreground = brush
    End Sub

    ''' <summary>
    ''' Обработчик события щелчка по алерту-элементу на пользовательском интерфейсе
    ''' </summary>
    Private Sub DescrMenu_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles DescrMenu.MouseLeftButtonDown, IndRect.MouseLeftButtonDown, IndEll.MouseLeftButtonDown
        RaiseEvent OnSelect(Me)
    End Sub

End Class
