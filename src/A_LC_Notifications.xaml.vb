Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
''' <summary>
''' Логика взаимодействия для A_LC_Notifications.xaml
''' </summary>
Public Class A_LC_Notifications
    ''' <summary>
    ''' Scales each caption's font through ModFS.getVSize and hides the filter panel until init has
    ''' checked authorization. It then sets up the action bar: the "Exit" action hides the about
    ''' view, and the "Close" action removes this control from the options grid and trims the
    ''' breadcrumb path.
    ''' </summary>
    Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        SubTitle.FontSize = ModFS.getVSize(SubTitle.FontSize)

        AllNotifB.FontSize = ModFS.getVSize(AllNotifB.FontSize)

        MyNotifB.FontSize = ModFS.getVSize(MyNotifB.FontSize)
        ModNotifB.FontSize = ModFS.getVSize(ModNotifB.FontSize)
        AdminNotifB.FontSize = ModFS.getVSize(AdminNotifB.FontSize)
        TypeNotifPanel.Visibility = Visibility.Collapsed
        ActionPanel.initActions({"Exit"}, True)
        ' The "Close" action is looked up below even though only "Exit" is passed here, so
        ' initActions with True is relied on to supply it.
        AddHandler ActionPanel("Exit").Click, Sub()
                                                  ModFS.GlobalMainWindow.SetVisibleAbout(False)
                                              End Sub
        AddHandler ActionPanel("Close").Click, Sub()
                                                   ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                   Dim CurrentPath As String = ModFS.GlobalMainWindow.OptionTop_Path.Text
                                                   ' Cuts the breadcrumb at its last " >>", dropping
                                                   ' this page's segment; for example "Settings >>
                                                   ' Notifications" becomes "Settings".
                                                   ModFS.GlobalMainWindow.OptionTop_Path.Text = CurrentPath.Remove(CurrentPath.LastIndexOf(" >>"))
                                               End Sub

    End Sub
    ''' <summary>
    ''' Holds the current filter code: -1 all, 0 non-personal, 10 personal, 30 moderator, 50
    ''' administrator. It is sent to the server as "Тип" and also picks the subtitle wording.
    ''' </summary>
    Dim TypeShowNotif As Integer = -1
    ''' <summary>
    ''' Each UI change goes through Dispatcher.Invoke, so init can be called from a worker thread as
    ''' well as from the button handlers. It shows a loading message keyed "Notifications", which
    ''' every finishing path removes by the same key.
    ''' </summary>
    Sub init(Optional TypeShow As Integer = -1)
        Dispatcher.Invoke(Sub()
                              ModFS.GlobalDownMessageEl.SetMessage("Notifications", "Загрузка...", 10, 235, 255, 240)
                          End Sub)
        ' Stored before the authorization check, so even an unauthorized call changes the
        ' remembered filter.
        TypeShowNotif = TypeShow
        ' Without authorization nothing is requested: the subtitle explains why and the filter
        ' buttons stay hidden.
        If Not UserClient.AutorizationStatus Then
            Dispatcher.Invoke(Sub()
                                  SubTitle.Text = "Для просмотра событий и уведомлений необходимо соединение с сервером и авторизация!"
                                  ModFS.GlobalDownMessageEl.RemoveMessage("Notifications")
                                  TypeNotifPanel.Visibility = Visibility.Collapsed
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  TypeNotifPanel.Visibility = Visibility.Visible
                              End Sub)
            ' Privilege 30 shows only the moderator button, 50 shows both moderator and admin, and
            ' any other value hides both. This only changes what is visible; the filter codes
            ' themselves are not checked against privilege.
            Select Case UserClient.myPrivilegies
                Case 30 'Модератор
                    Dispatcher.Invoke(Sub()
                                          ModNotifB.Visibility = Visibility.Visible
                                      End Sub)
                    Dispatcher.Invoke(Sub()
                                          AdminNotifB.Visibility = Visibility.Collapsed
                                      End Sub)
                Case 50 ' Администратор
                    Dispatcher.Invoke(Sub()
                                          ModNotifB.Visibility = Visibility.Visible
                                      End Sub)
                    Dispatcher.Invoke(Sub()
                                          AdminNotifB.Visibility = Visibility.Visible
                                      End Sub)
                Case Else
                    Dispatcher.Invoke(Sub()
                                          ModNotifB.Visibility = Visibility.Collapsed
                                      End Sub)
                    Dispatcher.Invoke(Sub()
                                          AdminNotifB.Visibility = Visibility.Collapsed
                                      End Sub)
            End Select
            ' Disables the button of the active filter so it reads as the selected one. A code
            ' outside these five cases leaves every button's enabled state as it was.
            Select Case TypeShowNotif
                Case -1 'Все уведомления
                    Dispatcher.Invoke(Sub()
                                          AllNotifB.IsEnabled = False
                                          SystemNotifB.IsEnabled = True
                                          MyNotifB.IsEnabled = True
                                          ModNotifB.IsEnabled = True
                                          AdminNotifB.IsEnabled = True
                                      End Sub)
                Case 0 ' Только не персональные
                    Dispatcher.Invoke(Sub()
                                          AllNotifB.IsEnabled = True
                                          SystemNotifB.IsEnabled = False
                                          MyNotifB.IsEnabled = True
                                          ModNotifB.IsEnabled = True
                                          AdminNotifB.IsEnabled = True
                                      End Sub)
                Case 10 ' только личные
                    Dispatcher.Invoke(Sub()
                                          AllNotifB.IsEnabled = True
                                          SystemNotifB.IsEnabled = True
                                          MyNotifB.IsEnabled = False
                                          ModNotifB.IsEnabled = True
                                          AdminNotifB.IsEnabled = True
                                      End Sub)
                Case 30 ' только модераторские
                    Dispatcher.Invoke(Sub()
                                          AllNotifB.IsEnabled = True
                                          SystemNotifB.IsEnabled = True
                                          MyNotifB.IsEnabled = True
                                          ModNotifB.IsEnabled = False
                                          AdminNotifB.IsEnabled = True
                                      End Sub)
                Case 50 'Только адм
                    Dispatcher.Invoke(Sub()
                                          AllNotifB.IsEnabled = True
                                          SystemNotifB.IsEnabled = True
                                          MyNotifB.IsEnabled = True
                                          ModNotifB.IsEnabled = True
                                          AdminNotifB.IsEnabled = False
                                      End Sub)
            End Select

            ' Resets the pager to empty before the first page arrives, so LoadNotif's success path
            ' takes the Init branch rather than UpdateItem whenever the pager is hidden.
            Dispatcher.Invoke(Sub()
                                  PageSelecter.Init(0, 0, False)
                              End Sub)
            LoadNotif(1)
        End If
    End Sub

    ''' <summary>
    ''' Generation counter for page loads. Every LoadNotif call bumps it, and a worker whose
    ''' captured value no longer matches stops touching the list. For example, pages 2 and 3 clicked
    ''' quickly get generations 5 and 6, and worker 5 stops adding items once it reads 6.
    ''' </summary>
    Private LoadGeneration As Integer = 0

    ''' <summary>
    ''' Fetches one page of notifications on a thread-pool thread and marshals every UI update back
    ''' through the Dispatcher. The filter comes from TypeShowNotif and the page size from the
    ''' "ab_notifcount" parameter.
    ''' </summary>
    Private Sub LoadNotif(Page As Integer)
        ' Interlocked makes the increment atomic, so two quick calls never share a generation.
        Dim myGen As Integer = System.Threading.Interlocked.Increment(LoadGeneration)
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   Dispatcher.Invoke(Sub()
                                                                         ' Only the newest load clears the list; an older
                                                                         ' worker must not wipe items that a later load has
                                                                         ' already added.
                                                                         If System.Threading.Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Clear()
                                                                     End Sub)

                                                   Dim Result As New LoadUpdTCP
                                                   ' The request carries filter type, page size and
                                                   ' 1-based page number; init always starts at page 1.
                                                   Result.DataQuery.TryAdd("Тип", TypeShowNotif.ToString)
                                                   Result.DataQuery.TryAdd("Количество", ModFS.Parameters("ab_notifcount").Value.ToString)
                                                   Result.DataQuery.TryAdd("Страница", Page.ToString)
                                                   If Not Result.SendQuery("getNotifFromPage") Then
                                                       Dispatcher.Invoke(Sub()
                                                                             ' Shows the server's "Ошибка" value to the user and
                                                                             ' removes the loading message, leaving the list
                                                                             ' already cleared.
                                                                             SubTitle.Text = "Ошибка получения уведомленй: " & Result.InDataHash("Ошибка")
                                                                         End Sub)
                                                       Dispatcher.Invoke(Sub()
                                                                             ModFS.GlobalDownMessageEl.RemoveMessage("Notifications")
                                                                         End Sub)
                                                       Exit Sub
                                                   Else
                                                       ' An empty "Данные" means this filter has no
                                                       ' notifications, so the subtitle gets the zero-count
                                                       ' wording.
                                                       If String.IsNullOrEmpty(Result.InDataHash("Данные")) Then ' Если нет уведомлений
                                                           Dispatcher.Invoke(Sub()
                                                                                 SubTitle.Text = SetDescrSubtitle(0)
                                                                             End Sub)
                                                           Dispatcher.Invoke(Sub()
                                                                                 ModFS.GlobalDownMessageEl.RemoveMessage("Notifications")
                                                                             End Sub)
                                                           Exit Sub
                                                       Else
                                                           Dispatcher.Invoke(Sub()
                                                                                 ' "Количество" in the reply is treated as the total
                                                                                 ' across all pages, with the configured page size. A
                                                                                 ' visible pager is updated in place so its current
                                                                                 ' page is kept; otherwise it is initialised from
                                                                                 ' scratch.
                                                                                 If PageSelecter.IsVisible Then
                                                                                     PageSelecter.UpdateItem(CInt(Result.InDataHash("Количество")), ModFS.Parameters("ab_notifcount").Value)
                                                                                 Else
                                                                                     PageSelecter.Init(CInt(Result.InDataHash("Количество")), ModFS.Parameters("ab_notifcount").Value, False)
                                                                                 End If
                                                                             End Sub)
                                                           Dispatcher.Invoke(Sub()
                                                                                 ModFS.GlobalDownMessageEl.SetMessage("Notifications", "Отображение уведомлений..", 10, 235, 255, 240)
                                                                             End Sub)
                                                           ' getBlockFromMessages splits the payload on
                                                           ' character 3 into one dictionary per notification,
                                                           ' read by the keys "Тип", "Текст", "Путь" and
                                                           ' "Дата".
                                                           For Each Tr As Concurrent.ConcurrentDictionary(Of String, String) In ModUserClient.getBlockFromMessages(Result.InDataHash("Данные"), ChrW(3))
                                                               Dim Notif As Ab_NotifiEl = Nothing
                                                               ' The element is a WPF control, so it is built on
                                                               ' the dispatcher thread; the worker only holds the
                                                               ' reference between the two Invokes.
                                                               Dispatcher.Invoke(Sub()
                                                                                     Notif = New Ab_NotifiEl
                                                                                     Notif.TypeNotification = CByte(Tr("Тип"))
                                                                                     Notif.TextNotification = Tr("Текст")
                                                                                     Notif.LinkNotification = Tr("Путь")
                                                                                     ' The date is a number parsed with ICult, so the
                                                                                     ' decimal separator does not depend on the user's
                                                                                     ' locale.
                                                                                     Notif.DataNotification = Double.Parse(Tr("Дата"), ICult)
                                                                                 End Sub)
                                                               Dispatcher.Invoke(Sub()
                                                                                     If System.Threading.Thread.VolatileRead(LoadGeneration) = myGen Then ContentPanel.Children.Add(Notif)
                                                                                 End Sub)
                                                               ' Leaves the loop as soon as a newer load has
                                                               ' started, skipping the remaining items and the
                                                               ' final subtitle and badge updates.
                                                               If System.Threading.Thread.VolatileRead(LoadGeneration) <> myGen Then Exit Sub
                                                           Next

                                                           Dispatcher.Invoke(Sub()
                                                                                 ' The subtitle reports the server's total, not the
                                                                                 ' number of items shown on this page.
                                                                                 SubTitle.Text = SetDescrSubtitle(CInt(Result.InDataHash("Количество")))
                                                                             End Sub)
                                                           Dispatcher.Invoke(Sub()
                                                                                 ModFS.GlobalDownMessageEl.RemoveMessage("Notifications")
                                                                             End Sub)
                                                           Dispatcher.Invoke(Sub()
                                                                                 ' Resets the main window's notification badge to
                                                                                 ' zero after a page is displayed.
                                                                                 ModFS.GlobalMainWindow.Top_NotifCount.CountNotifications = 0
                                                                             End Sub)
                                                           Exit Sub
                                                       End If
                                                   End If
                                               End Sub)

    End Sub


    ''' <summary>
    ''' Each filter button re-runs init in full, re-checking authorization and privileges and
    ''' starting again from page 1.
    ''' </summary>
    Private Sub AllNotifB_Click(sender As Object, e As RoutedEventArgs) Handles AllNotifB.Click
        init()
    End Sub

    Private Sub SystemNotifB_Click(sender As Object, e As RoutedEventArgs) Handles SystemNotifB.Click
        init(0)
    End Sub

    Private Sub MyNotifB_Click(sender As Object, e As RoutedEventArgs) Handles MyNotifB.Click
        init(10)
    End Sub

    Private Sub ModNotifB_Click(sender As Object, e As RoutedEventArgs) Handles ModNotifB.Click
        init(30)
    End Sub

    Private Sub AdminNotifB_Click(sender As Object, e As RoutedEventArgs) Handles AdminNotifB.Click
        init(50)
    End Sub

    ''' <summary>
    ''' Raised by the pager with the chosen page number. It reloads under the current filter without
    ''' resetting the pager, which keeps its page state.
    ''' </summary>
    Private Sub PageSelecter_PageCheck(Number As Integer) Handles PageSelecter.PageCheck
        LoadNotif(Number)
    End Sub

    ''' <summary>
    ''' Builds the subtitle from TypeShowNotif and a count. Zero gives a "none" message for that
    ''' filter; otherwise the filter's label has the count appended. For example, filter 10 with
    ''' count 7 gives "Личные уведомления и события (7)". Unknown codes fall to the generic Case
    ''' Else texts.
    ''' </summary>
    Private Function SetDescrSubtitle(Count As Integer) As String
        If Count = 0 Then
            Select Case TypeShowNotif
                Case -1
                    Return "Нет уведомлений и событий."
                Case 0
                    Return "Нет системных уведомлений и событий"
                Case 10
                    Return "Нет личных уведомлений и событий"
                Case 30
                    Return "Нет уведомлений и событий для модераторов"
                Case 50
                    Return "Нет уведомлений и событий для администраторов"
                Case Else
                    Return "Нет уведомлений и событий"
            End Select
        Else
            Select Case TypeShowNotif
                Case -1
                    Return "Все уведомления и события (" & Count & ")"
                Case 0
                    Return "Системные уведомления и события (" & Count & ")"
                Case 10
                    Return "Личные уведомления и события (" & Count & ")"
                Case 30
                    Return "Уведомления и события для модераторов (" & Count & ")"
                Case 50
                    Return "Уведомления и события для администраторов (" & Count & ")"
                Case Else
                    Return "Уведомления и события (" & Count & ")"
            End Select
        End If

    End Function

End Class
