Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports TalmeLin.ModFS

Partial Public Class MainWindow

#Region "Новый интерфейс"

    ''' <summary>
    ''' Opens the interface settings page in the multi-center content area. Each Dispatcher.Invoke
    ''' call is synchronous, so the steps run in the order written even when called from another
    ''' thread.
    ''' </summary>
    Private Sub R8_Settings_Interface()
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        ' The path shows the current subsection in brackets and then its menu item. Both come from
        ' ModFS globals, which must be set before this runs.
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As Interface_Settings = Nothing
        ' Invoke returns only after the lambda has run, so se is already assigned when Init is
        ' called below. The control is created on the window's dispatcher thread because a WPF
        ' element belongs to the thread that creates it.
        Me.Dispatcher.Invoke(Sub() se = New Interface_Settings())
        se.Init()
        Dispatcher.Invoke(Sub()
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se)
                          End Sub)
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        ' Reports the visit with section code "8" and the same subsection and menu values as the
        ' path and the log line.
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        ' The "AboutLoad" notice is removed only after the page has been added, logged and
        ' reported, so it stays visible for the whole load.
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region

#Region "Настройки загрузок"

    ''' <summary>
    ''' Same sequence as R8_Settings_Interface, with the download settings page.
    ''' </summary>
    Private Sub R8_Settings_Load()
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As Settings_Downloads_Interface = Nothing
        Me.Dispatcher.Invoke(Sub() se = New Settings_Downloads_Interface())
        se.Init()
        Dispatcher.Invoke(Sub()
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se)
                          End Sub)
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region

#Region "Настройки отладки"

    ''' <summary>
    ''' Same sequence as R8_Settings_Interface, with the debug settings page.
    ''' </summary>
    Private Sub R8_Settings_Debug()
        Dispatcher.Invoke(Sub() OptionRazdel_MultiCenterContent.Type = 2)
        Dispatcher.Invoke(Sub() OptionTop_Path.Text = "Раздел ABOUT >> подраздел [" & ModFS.GlobalOptionPodrazdel & "] >> " & ModFS.GlobalOptionPodrazdelMenu)
        Dim se As Settings_Debug_Interface = Nothing
        Dispatcher.Invoke(Sub() se = New Settings_Debug_Interface())
        se.Init()
        Dispatcher.Invoke(Sub()
                              OptionRazdel_MultiCenterContent.FirstLoadContent.Children.Add(se)
                          End Sub)
        ModFS.Console.WriteConsole("Переход в раздел 'About', подраздел '" & GlobalOptionPodrazdel & "', меню '" & ModFS.GlobalOptionPodrazdelMenu & "'", 0, 0)
        statiscticSend_Go("8", GlobalOptionPodrazdel, GlobalOptionPodrazdelMenu, "")
        Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("AboutLoad"))
    End Sub

#End Region

    ''' <summary>
    ''' A click on the notification counter opens the personal account's notifications page.
    ''' </summary>
    Private Sub Top_NotifCount_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        BeginLoadOptionPR("Личный кабинет", "Уведомления", "")
    End Sub
End Class
