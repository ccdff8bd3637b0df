' Shows the link list of one material, fetched from a server, and lets an authorized user add a
' new link. LoadLinks clears the PLink container and calls Links_GetAllData, which sends one query
' through LoadUpdTCP. It then builds one LinkEl per returned record. InitEmpty only switches the
' visibility of the panel and its add button. MDClass is read by the click handler and the server
' query, so InitEmpty or LoadLinks must set it first. Element changes go through Dispatcher.Invoke
' so these methods can run off the UI thread. DopLink chooses which query is sent and is copied
' into every LinkEl.
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Media

Public Class LinkPanelEl
    Public MDClass As MaterialDirector
    ''' <summary>
    ''' Backing value for ColorLink. The starting value 0 matches no case in its setter, so the XAML
    ''' colors stay until the property is set.
    ''' </summary>
    Private myColorLink As Byte = 0
    Public Property DopLink As Boolean
    Public Sub New()
        InitializeComponent()
        ' Font sizes are scaled with getVSize only after InitializeComponent, because the named
        ' elements do not exist before that call.
        LinkText.FontSize = getVSize(LinkText.FontSize)
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        HideBlock.FontSize = getVSize(HideBlock.FontSize)
    End Sub
    Public Sub InitEmpty(MaterialD As MaterialDirector) 'Пустой проект
        MDClass = MaterialD
        ' MaterialID is tested as a Boolean, so a zero ID counts as a material that has not been
        ' saved.
        If MDClass.MaterialID Then
            ' The getter reads IsVisible, which is also False while the whole panel is collapsed.
            ' So this branch shows the panel again even when the button's own Visibility is still
            ' Visible.
            If AddLinkButtonVisible = False Then
                Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Visible)
                If UserClient.AutorizationStatus Then
                    Me.Dispatcher.Invoke(Sub() AddLinkButtonVisible = True)
                End If
            End If
        Else
            If AddLinkButtonVisible Then
                Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Collapsed)
                Me.Dispatcher.Invoke(Sub() AddLinkButtonVisible = False)
            End If
        End If
    End Sub
    Public Sub LoadLinks(MaterialD As MaterialDirector)
        MDClass = MaterialD
        Me.Dispatcher.Invoke(Sub() PLink.Children.Clear())
        Dim ID As Integer = 1
        ' The network query runs on the calling thread, outside the dispatcher, so the UI thread
        ' is not blocked by it.
        Dim A = Links_GetAllData(DopLink)
        ' With no links, the panel stays visible only for an authorized user, who can still add
        ' one; everyone else sees it collapsed.
        If A.Count = 0 Then
            If UserClient.AutorizationStatus = False Then
                Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Visible)
            End If
        Else
            Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Visible)
        End If
        For Each El As ConcurrentDictionary(Of String, String) In A
            Dim NewLink As LinkEl = Nothing
            ' The LinkEl is created inside Invoke so that it belongs to the UI thread; the lambda
            ' assigns the outer NewLink variable.
            Me.Dispatcher.Invoke(Sub() NewLink = New LinkEl With {.DopLink = DopLink, .NameFile = MDClass.Data("Название"), .Margin = New Thickness(5, 1, 5, 1)})
            Me.Dispatcher.Invoke(Sub() PLink.Children.Add(NewLink))
            ' Links are numbered by position starting from 1, so three records get "1", "2" and
            ' "3". CInt throws if the record lacks the adder key or holds a non-numeric value.
            NewLink.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, CInt(El("Код добавившего")), ID.ToString, El, False)
            ID += 1
        Next
        If UserClient.AutorizationStatus Then
            Me.Dispatcher.Invoke(Sub() AddLinkButtonVisible = True)
        Else
            Me.Dispatcher.Invoke(Sub() AddLinkButtonVisible = False)
        End If
    End Sub
    Private Sub ButtonAddLink_Click(sender As Object, e As RoutedEventArgs) Handles ButtonAddLink.Click
        If MDClass.MaterialID Then
            Dim NewLink As LinkEl = Nothing
            Me.Dispatcher.Invoke(Sub() NewLink = New LinkEl With {.DopLink = Me.DopLink, .NameFile = MDClass.Data("Название"), .Margin = New Thickness(5, 1, 5, 1)})
            Me.Dispatcher.Invoke(Sub() PLink.Children.Add(NewLink))
            ' A new link gets the current user as adder, an empty number and a Nothing record,
            ' unlike the links built by LoadLinks.
            NewLink.Init(MDClass.Razdel, MDClass.Podrazdel, MDClass.MaterialID, UserClient.myID, "", Nothing, False)
        Else
            GlobalMessageEl.ShowMessage("Невозможно добавить ссылку не сохраненному материалу." & vbNewLine & "Сохраните материал для добавления ссылки.", "Редактор ссылки", 2, 0, "", 0)
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty set when there is no connection or the query fails. ConcurrentDictionary
    ''' uses reference equality, so records with equal contents are not merged.
    ''' </summary>
    Public Function Links_GetAllData(Type As Boolean) As HashSet(Of ConcurrentDictionary(Of String, String)) 'Получить все данные для показываемых материалов на сервере за одно подключение
        Dim Result As New HashSet(Of ConcurrentDictionary(Of String, String))
        If UserClient.ConnectStatus = False Then Return Result
        Dim LUTCP As New LoadUpdTCP
        Dim Q As String
        ' True selects the additional-links query; False selects the ordinary one.
        If Type Then
            Q = "GetDopLinkData"
        Else
            Q = "GetLinkData"
        End If
        LUTCP.DataQuery.TryAdd("Раздел", MDClass.Razdel.ToString)
        LUTCP.DataQuery.TryAdd("Подраздел", MDClass.Podrazdel.ToString)
        LUTCP.DataQuery.TryAdd("Материал", MDClass.MaterialID.ToString)
        If LUTCP.SendQuery(Q) = False Then
            ' Server error text from ErrData is shown through the dispatcher, since this function
            ' may run on a background thread.
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка загрузки ссылок. Сервер прислал: " & LUTCP.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
            Return Result
        Else
            ' The "Данные" field is split at ChrW(3) by getBlockFromMessages, and each block
            ' becomes one record dictionary.
            For Each AA In getBlockFromMessages(LUTCP.InDataHash("Данные"), ChrW(3))
                Result.Add(AA)
            Next
            Return Result
        End If
    End Function
    Public Property ColorLink As Byte
        Get
            Return myColorLink
        End Get
        Set(value As Byte)
            myColorLink = value
            ' Values 1, 3, 4, 5 and 6 recolor the heading. Any other value, 2 included, keeps the
            ' previous colors. Stops 1 and 3 get the same color and stop 2 gets the middle one, so
            ' LinkText.Background must be a LinearGradientBrush with at least four stops.
            Select Case value
                Case 1
                    tb1.Foreground = New SolidColorBrush(Color.FromRgb(255, 167, 167))
                    LinkText.Foreground = New SolidColorBrush(Color.FromRgb(255, 130, 120))
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(35, 6, 25)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(35, 6, 25)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(25, 6, 10)
                Case 2
                Case 3
                    tb1.Foreground = New SolidColorBrush(Color.FromRgb(187, 241, 187))
                    LinkText.Foreground = New SolidColorBrush(Color.FromRgb(67, 216, 121))
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(6, 35, 27)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(6, 35, 27)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(6, 25, 15)
                Case 4
                    tb1.Foreground = New SolidColorBrush(Color.FromRgb(167, 241, 255))
                    LinkText.Foreground = New SolidColorBrush(Color.FromRgb(0, 216, 255))
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(6, 35, 35)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(6, 35, 35)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(6, 15, 27)
                Case 5
                    tb1.Foreground = New SolidColorBrush(Color.FromRgb(255, 218, 193))
                    LinkText.Foreground = New SolidColorBrush(Color.FromRgb(255, 185, 137))
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(35, 19, 6)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(35, 19, 6)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(20, 6, 6)
                Case 6
                    tb1.Foreground = New SolidColorBrush(Color.FromRgb(228, 228, 228))
                    LinkText.Foreground = New SolidColorBrush(Color.FromRgb(175, 175, 175))
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(35, 35, 35)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(3).Color = Color.FromRgb(35, 35, 35)
                    DirectCast(LinkText.Background, LinearGradientBrush).GradientStops(2).Color = Color.FromRgb(21, 21, 21)
            End Select
            ' The heading text is chosen separately from the colors: 5 and 6 have their own text,
            ' and every other value falls back to the default heading.
            Select Case value
                Case 5
                    LinkText.Text = "Дополнительные ссылки"
                Case 6
                    LinkText.Text = "Ссылки других пользователей"
                Case Else
                    LinkText.Text = "Ссылки на скачивание"
            End Select
        End Set
    End Property
    Public Property AddLinkButtonVisible As Boolean
        Get
            ' Reflects the rendered IsVisible state rather than the Visibility property that the
            ' setter writes.
            Return ButtonAddLink.IsVisible
        End Get
        Set(value As Boolean)
            If value Then
                ButtonAddLink.Visibility = Visibility.Visible
            Else
                ButtonAddLink.Visibility = Visibility.Collapsed
            End If
    End Set
    End Property
    Public ReadOnly Property CountLink As Integer
        Get
            Dim Q As Integer
            ' The count is read through the dispatcher, so the property can be queried from any
            ' thread.
            Me.Dispatcher.Invoke(Sub() Q = PLink.Children.Count)
            Return Q
        End Get
    End Property
End Class
