' Code-behind for a WPF panel of icon buttons whose visibility, glyph, colours, tooltip and Tag
' are driven by string action IDs. initActions is the main entry: it can first hide everything,
' then maps each ID to a fixed button or to one of the generic slots ButtonAction1 to
' ButtonAction4. Several IDs share a slot, so the last ID in the list that targets a slot decides
' its look and Tag. Clicks on most buttons go through Buttons_Click into the ButtonClick event,
' which carries the button's Tag; for slots that Tag is the lowercased ID. The default property
' looks up a slot by ID, and the other properties adjust border opacity and button padding, while
' DisplayAction is a one-ID shortcut into initActions.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' Partial with the XAML markup; the Button* fields used below are created there and assigned by
''' InitializeComponent.
''' </summary>
Public Class ActionPanel
    ''' <summary>
    ''' Carries the clicked button's Tag as text; for the action slots this is the lowercased ID
    ''' that initActions stored.
    ''' </summary>
    Event ButtonClick(Name As String)

    ''' <summary>
    ''' InitializeComponent must run first because it assigns the button fields; touching them
    ''' before it would dereference Nothing.
    ''' </summary>
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        ButtonBack.FontSize = getVSize(ButtonBack.FontSize)
        ButtonClose.FontSize = getVSize(ButtonClose.FontSize)
        ButtonAction1.FontSize = getVSize(ButtonAction1.FontSize)
        ButtonAction2.FontSize = getVSize(ButtonAction2.FontSize)
        ButtonAction3.FontSize = getVSize(ButtonAction3.FontSize)
        ButtonAction4.FontSize = getVSize(ButtonAction4.FontSize)
        ButtonAction5.FontSize = getVSize(ButtonAction5.FontSize)

        ' Starts with every listed button hidden; ButtonMore is not collapsed here, only by
        ' initActions when HideAll is True.
        ButtonBack.Visibility = Visibility.Collapsed
        ButtonClose.Visibility = Visibility.Collapsed
        ButtonFavorite.Visibility = Visibility.Collapsed
        ButtonPanel.Visibility = Visibility.Collapsed
        ButtonLoyal.Visibility = Visibility.Collapsed
        ButtonAction1.Visibility = Visibility.Collapsed
        ButtonAction2.Visibility = Visibility.Collapsed
        ButtonAction3.Visibility = Visibility.Collapsed
        ButtonAction4.Visibility = Visibility.Collapsed
        ButtonAction5.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' ID_Actions must not be Nothing and must hold no Nothing element, since For Each and ToLower
    ''' would throw on them; an empty array just performs the optional hiding.
    ''' </summary>
    Public Sub initActions(ID_Actions As String(), Optional HideAll As Boolean = True)
        ' With HideAll False the earlier state is kept, so calls can layer:
        ' initActions({"update"}) then initActions({"delete"}, False) leaves both ButtonAction1
        ' and ButtonAction4 visible.
        If HideAll Then
            ButtonBack.Visibility = Visibility.Collapsed
            ButtonClose.Visibility = Visibility.Collapsed
            ButtonFavorite.Visibility = Visibility.Collapsed
            ButtonPanel.Visibility = Visibility.Collapsed
            ButtonLoyal.Visibility = Visibility.Collapsed
            ButtonMore.Visibility = Visibility.Collapsed
            ButtonAction1.Visibility = Visibility.Collapsed
            ButtonAction2.Visibility = Visibility.Collapsed
            ButtonAction3.Visibility = Visibility.Collapsed
            ButtonAction4.Visibility = Visibility.Collapsed
            ButtonAction5.Visibility = Visibility.Collapsed
        End If

        ' IDs are applied in array order, so shared slots are overwritten: {"edit",
        ' "getfriendsaccept"} leaves ButtonAction2 showing "W" with Tag "getfriendsaccept".
        For Each ID_Action In ID_Actions
            ' Matching is case-insensitive; an ID with no Case is silently ignored. No case here
            ' shows ButtonMore or ButtonAction5.
            Select Case ID_Action.ToLower
                Case "exit"
                    ButtonBack.Visibility = Visibility.Visible
                Case "close"
                    ButtonClose.Visibility = Visibility.Visible
                Case "panel"
                    ButtonPanel.Visibility = Visibility.Visible 'Панель инструментов
                Case "loyalty"
                    ButtonLoyal.Visibility = Visibility.Visible 'Доп. 4 кнопки
                Case "favorite"
                    ButtonFavorite.Visibility = Visibility.Visible

                Case "update"
                    ' Each slot case sets a rest brush plus ForegroundEnter and ForegroundPressed
                    ' for hover and press, then stores the lowercased ID in Tag so a later click
                    ' reports which action occupies the slot.
                    ButtonAction1.Content = "Q"
                    ButtonAction1.Foreground = New SolidColorBrush(Color.FromRgb(52, 165, 226))
                    ButtonAction1.ForegroundEnter = New SolidColorBrush(Color.FromRgb(108, 203, 255))
                    ButtonAction1.ForegroundPressed = New SolidColorBrush(Color.FromRgb(1, 150, 232))

                    ButtonAction1.ToolTip = "Обновить"
                    ButtonAction1.Tag = ID_Action.ToLower
                    ButtonAction1.Visibility = Visibility.Visible

                Case "edit"
                    ButtonAction2.Content = "R"
                    ButtonAction2.Foreground = New SolidColorBrush(Color.FromRgb(226, 165, 52))
                    ButtonAction2.ForegroundEnter = New SolidColorBrush(Color.FromRgb(255, 214, 138))
                    ButtonAction2.ForegroundPressed = New SolidColorBrush(Color.FromRgb(249, 165, 41))

                    ButtonAction2.ToolTip = "Редактировать"
                    ButtonAction2.Tag = ID_Action.ToLower
                    ButtonAction2.Visibility = Visibility.Visible


                ' This case reuses the colours and tooltip of edit, with its own Content and Tag.
                Case "editmoder"
                    ButtonAction2.Content = "RR"
                    ButtonAction2.Foreground = New SolidColorBrush(Color.FromRgb(226, 165, 52))
                    ButtonAction2.ForegroundEnter = New SolidColorBrush(Color.FromRgb(255, 214, 138))
                    ButtonAction2.ForegroundPressed = New SolidColorBrush(Color.FromRgb(249, 165, 41))

                    ButtonAction2.ToolTip = "Редактировать"
                    ButtonAction2.Tag = ID_Action.ToLower
                    ButtonAction2.Visibility = Visibility.Visible
                Case "delete"
                    ButtonAction4.Content = "S"
                    ButtonAction4.Foreground = New SolidColorBrush(Color.FromRgb(226, 52, 52))
                    ButtonAction4.ForegroundEnter = New SolidColorBrush(Color.FromRgb(255, 125, 125))
                    ButtonAction4.ForegroundPressed = New SolidColorBrush(Color.FromRgb(210, 61, 61))

                    ButtonAction4.ToolTip = "Удалить"
                    ButtonAction4.Tag = ID_Action.ToLower
                    ButtonAction4.Visibility = Visibility.Visible

                ' Uses the same ButtonAction1 slot as "update", so passing both keeps only the
                ' later one's glyph, colours and Tag.
                Case "myfriends"
                    ButtonAction1.Content = "V"
                    ButtonAction1.Foreground = New SolidColorBrush(Color.FromRgb(11, 255, 144))
                    ButtonAction1.ForegroundEnter = New SolidColorBrush(Color.FromRgb(80, 255, 220))
                    ButtonAction1.ForegroundPressed = New SolidColorBrush(Color.FromRgb(40, 180, 120))

                    ButtonAction1.ToolTip = "Мои друзья"
                    ButtonAction1.Tag = ID_Action.ToLower
                    ButtonAction1.Visibility = Visibility.Visible
                Case "getfriendsaccept"
                    ButtonAction2.Content = "W"
                    ButtonAction2.Foreground = New SolidColorBrush(Color.FromRgb(100, 255, 200))
                    ButtonAction2.ForegroundEnter = New SolidColorBrush(Color.FromRgb(215, 240, 255))
                    ButtonAction2.ForegroundPressed = New SolidColorBrush(Color.FromRgb(120, 255, 220))

                    ButtonAction2.ToolTip = "Заявки в друзья"
                    ButtonAction2.Tag = ID_Action.ToLower
                    ButtonAction2.Visibility = Visibility.Visible
                Case "getfriendsmyaccept"
                    ButtonAction3.Content = "X"
                    ButtonAction3.Foreground = New SolidColorBrush(Color.FromRgb(200, 255, 230))
                    ButtonAction3.ForegroundEnter = New SolidColorBrush(Color.FromRgb(255, 255, 255))
                    ButtonAction3.ForegroundPressed = New SolidColorBrush(Color.FromRgb(220, 240, 255))

                    ButtonAction3.ToolTip = "Исходящие заявки"
                    ButtonAction3.Tag = ID_Action.ToLower
                    ButtonAction3.Visibility = Visibility.Visible
                Case "addfriends"
                    ButtonAction4.Content = "Y"
                    ButtonAction4.Foreground = New SolidColorBrush(Color.FromRgb(11, 211, 255))
                    ButtonAction4.ForegroundEnter = New SolidColorBrush(Color.FromRgb(90, 200, 230))
                    ButtonAction4.ForegroundPressed = New SolidColorBrush(Color.FromRgb(50, 150, 190))

                    ButtonAction4.ToolTip = "Поиск друзей"
                    ButtonAction4.Tag = ID_Action.ToLower
                    ButtonAction4.Visibility = Visibility.Visible

                ' The material and dialogue cases set only Content, Foreground, Tag and Visibility.
                ' The slot keeps the ToolTip and hover colours from whatever action used it
                ' before.
                Case "materialadd"
                    ' Content here is a text label rather than the single-letter Content of the
                    ' icon cases.
                    ButtonAction1.Content = "Добавить материал"
                    ButtonAction1.Foreground = New SolidColorBrush(Color.FromRgb(255, 100, 120))
                    ButtonAction1.Tag = ID_Action.ToLower
                    ButtonAction1.Visibility = Visibility.Visible
                Case "materialedit"
                    ButtonAction2.Content = "Редактирование"
                    ButtonAction2.Foreground = New SolidColorBrush(Color.FromRgb(70, 200, 255))
                    ButtonAction2.Tag = ID_Action.ToLower
                    ButtonAction2.Visibility = Visibility.Visible
                Case "materialuser"
                    ButtonAction3.Content = "Материалы пользователей"
                    ButtonAction3.Foreground = New SolidColorBrush(Color.FromRgb(100, 255, 255))
                    ButtonAction3.Tag = ID_Action.ToLower
                    ButtonAction3.Visibility = Visibility.Visible
                Case "newdialogue"
                    ButtonAction3.Content = "Новый диалог"
                    ButtonAction3.Foreground = New SolidColorBrush(Color.FromRgb(90, 255, 120))
                    ButtonAction3.Tag = ID_Action.ToLower
                    ButtonAction3.Visibility = Visibility.Visible
                Case "mydialogues"
                    ButtonAction1.Content = "Мои диалоги"
                    ButtonAction1.Foreground = New SolidColorBrush(Color.FromRgb(110, 255, 255))
                    ButtonAction1.Tag = ID_Action.ToLower
                    ButtonAction1.Visibility = Visibility.Visible
            End Select
        Next
    End Sub
    ''' <summary>
    ''' ButtonFavorite and ButtonMore are not in this Handles list, so their clicks never raise
    ''' ButtonClick. initActions never sets Tag on ButtonBack, ButtonClose, ButtonPanel or
    ''' ButtonLoyal, so for them the event reports whatever Tag they already carry.
    ''' </summary>
    Private Sub Buttons_Click(sender As Object, e As RoutedEventArgs) Handles ButtonClose.Click, ButtonPanel.Click, ButtonLoyal.Click, ButtonBack.Click, ButtonAction1.Click, ButtonAction2.Click, ButtonAction3.Click, ButtonAction4.Click, ButtonAction5.Click
        RaiseEvent ButtonClick(CType(sender, Button).Tag.ToString)
    End Sub
    ''' <summary>
    ''' Returns the slot initActions would use for the ID, not whether that slot currently shows it;
    ''' IDs without their own case, such as "myfriends", "materialadd" and "mydialogues", and any
    ''' unknown name fall to ButtonAction1. Name must not be Nothing.
    ''' </summary>
    Default Public Property getActionButton(Name As String) As Button_Icons
        Get
            Select Case Name.ToLower
                Case "exit"
                    Return ButtonBack
                Case "close"
                    Return ButtonClose
                Case "panel"
                    Return ButtonPanel 'Панель инструментов
                Case "loyalty"
                    Return ButtonLoyal 'Доп. 4 кнопки
                Case "update"
                    Return ButtonAction1
                Case "edit"
                    Return ButtonAction2
                Case "editmoder"
                    Return ButtonAction2
                Case "delete"
                    Return ButtonAction4
                Case "getfriendsaccept"
                    Return ButtonAction2
                Case "getfriendsmyaccept"
                    Return ButtonAction3
                Case "addfriends"
                    Return ButtonAction4
                Case "materialedit"
                    Return ButtonAction2
                Case "materialuser"
                    Return ButtonAction3
                Case "newdialogue"
                    Return ButtonAction3
                Case Else
                    Return ButtonAction1
            End Select
        End Get
        Set(value As Button_Icons)
            ' The Handles clause makes these WithEvents fields, so assigning a new button moves
            ' the Click handler to it, while the element already in the panel stays where it is.
            Select Case Name.ToLower
                Case "exit"
                    ButtonBack = value
                Case "close"
                    ButtonClose = value
                Case "panel"
                    ButtonPanel = value 'Панель инструментов
                Case "loyalty"
                    ButtonLoyal = value 'Доп. 4 кнопки
                Case "update"
                    ButtonAction1 = value
                Case "edit"
                    ButtonAction2 = value
                Case "editmoder"
                    ButtonAction2 = value
                Case "delete"
                    ButtonAction4 = value
                Case "getfriendsaccept"
                    ButtonAction2 = value
                Case "getfriendsmyaccept"
                    ButtonAction3 = value
                Case "addfriends"
                    ButtonAction4 = value
                Case "materialedit"
                    ButtonAction2 = value
                Case "materialuser"
                    ButtonAction3 = value
                Case "newdialogue"
                    ButtonAction3 = value
                Case Else
                    ButtonAction1 = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Height for the designer only (d:DesignHeight without its prefix); no effect at run time.
    ''' </summary>
    Public Property DesignHeight As Double
    ''' <summary>
    ''' Action shown from the start, as if passed to initActions.
    ''' </summary>
    Public Property DisplayAction As String
        Get
            Return _DisplayAction
        End Get
        Set(value As String)
            ' The value is stored before the call, so the getter reflects it even though
            ' initActions changes only the buttons.
            _DisplayAction = value
            ' Runs with HideAll at its default True, so setting one action collapses every other
            ' button.
            initActions({value})
        End Set
    End Property
    Private _DisplayAction As String
    ''' <summary>
    ''' Opacity of the border brush (black when none is set); BorderThickness gives its width.
    ''' </summary>
    Public Property IsBorderOpacity As Double
        Get
            ' With no border brush the opacity is reported as 1.
            Return If(BorderBrush Is Nothing, 1, BorderBrush.Opacity)
        End Get
        Set(value As Double)
            ' Works on a copy because a shared brush may be frozen (Brushes.Black is), and
            ' changing Opacity on it would throw or affect every other user of that brush.
            Dim B As Brush = If(BorderBrush, Brushes.Black).Clone
            B.Opacity = value
            BorderBrush = B
        End Set
    End Property
    ''' <summary>
    ''' False takes the inner padding off every button of the panel.
    ''' </summary>
    Public Property IsPaddingActiveElement As Boolean
        Get
            ' Only ButtonBack is inspected; any non-zero padding on it counts as True.
            Return ButtonBack.Padding <> New Thickness(0)
        End Get
        Set(value As Boolean)
            ' Expects ButtonBack's parent to be a StackPanel whose children are all Controls;
            ' otherwise the casts throw InvalidCastException.
            For Each B As Control In CType(ButtonBack.Parent, StackPanel).Children
                ' ClearValue drops the local value so the padding from style or default comes
                ' back, instead of writing a fixed number.
                If value Then B.ClearValue(PaddingProperty) Else B.Padding = New Thickness(0)
            Next
        End Set
    End Property

    Public Sub CheckMaterialActions(Razdel As Byte, Podrazdel As Byte, MaterialID As Integer)


    End Sub

End Class
