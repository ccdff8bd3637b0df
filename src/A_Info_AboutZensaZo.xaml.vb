' Shows the about screen: local client version, the server's version history and the current
' server versions. The constructor scales the text sizes, keeps the server panel hidden and wires
' the Exit and Close actions. init must be called to start LoadVersions on a pool thread, so the
' two network queries do not block the UI. Every control change is marshalled back through
' Dispatcher.Invoke. The server panel becomes visible only after a query has run while the client
' is connected.
Imports System.Threading
Public Class A_Info_AboutZensaZo
    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()

        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)
        tb5.FontSize = getVSize(tb5.FontSize)
        tb6.FontSize = getVSize(tb6.FontSize)
        tb7.FontSize = getVSize(tb7.FontSize)
        tb8.FontSize = getVSize(tb8.FontSize)
        tb9.FontSize = getVSize(tb9.FontSize)
        tb10.FontSize = getVSize(tb10.FontSize)
        tb11.FontSize = getVSize(tb11.FontSize)
        tb12.FontSize = getVSize(tb12.FontSize)
        tb13.FontSize = getVSize(tb13.FontSize)
        tb14.FontSize = getVSize(tb14.FontSize)

        tb15.FontSize = getVSize(tb15.FontSize)
        FilesVersion.FontSize = getVSize(FilesVersion.FontSize)
        FilesVersionServer.FontSize = getVSize(FilesVersionServer.FontSize)
        ' Collapsed with zero opacity so A_ShowUI can later fade it in, and so it stays hidden
        ' when there is no connection.
        FilesVersionServerPanel.Visibility = Visibility.Collapsed
        FilesVersionServerPanel.Opacity = 0


        ActionPanel.initActions({"Exit"}, True)
        ' Exit hides the about view through the main window, while Close removes this control from
        ' the options grid.
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)
        AddHandler ActionPanel("Close").Click, Sub() Close_Click()
    End Sub
    Public Sub init()

        ' Only the queries run off the UI thread; LoadVersions touches controls only inside
        ' Dispatcher.Invoke.
        ThreadPool.QueueUserWorkItem(Sub() LoadVersions())
    End Sub
    Private Sub Close_Click()
        GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
        Dim TopTxt As String = GlobalMainWindow.OptionTop_Path.Text
        ' Cuts the breadcrumb back to its last " >>", e.g. "Options >> About" becomes "Options",
        ' so the text must contain that marker.
        GlobalMainWindow.OptionTop_Path.Text = TopTxt.Remove(TopTxt.LastIndexOf(" >>"))
    End Sub
    Private Sub LoadVersions()
        Dim VersionText As String = $"Клиент:   {My.Application.Info.Version.Major}{My.Application.Info.Version.Minor}{My.Application.Info.Version.Build} {My.Application.Info.Version.Revision}"
        Dispatcher.Invoke(Sub()
                              FilesVersion.Text = VersionText
                          End Sub)

        If UserClient.ConnectStatus Then
            Dim LoadUpdServ = New LoadUpdTCP
            If LoadUpdServ.SendQuery("GetHistVer") Then
                Dim isFirst As Boolean = True
                ' The first history record fills NowVersionDescr and every later one gets its own
                ' Ab_VersionEl in BottomStack.
                For Each el In getBlockFromMessages(LoadUpdServ.InDataHash("Данные"), ChrW(3))
                    If isFirst Then
                        Dim versionName$ = el("Версия").ToString + "      (" + el("Дата").ToString + ")"
                        Dim shortDescr$ = el("Краткое описание").ToString()
                        Dim fullDescr$ = el("Полное описание").ToString()
                        Dispatcher.Invoke(Sub()
                                              NowVersionDescr.init(versionName, shortDescr, fullDescr, False)
                                          End Sub)
                        isFirst = False
                    Else
                        Dim ver As Ab_VersionEl = Nothing
                        ' Ab_VersionEl is built on the dispatcher thread because it is then added
                        ' to BottomStack, which belongs to that thread.
                        Dispatcher.Invoke(Sub()
                                              ver = New Ab_VersionEl()
                                          End Sub)
                        Dim versionName$ = el("Версия").ToString + "      (" + el("Дата").ToString + ")"
                        Dim shortDescr$ = el("Краткое описание").ToString()
                        Dim fullDescr$ = el("Полное описание").ToString()
                        Dispatcher.Invoke(Sub()
                                              ver.init(versionName, shortDescr, fullDescr, False)
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              BottomStack.Children.Add(ver)
                                          End Sub)
                    End If
                    ' The 50 ms pause per record means, e.g., 20 records delay the panel's
                    ' appearance by about one second.
                    Threading.Thread.Sleep(50)
                Next
            Else
                Dispatcher.Invoke(Sub()
                                      ' On a failed query the error text from the reply takes the
                                      ' place of the current version.
                                      NowVersionDescr.init("Ошибка получения", "Данные версий не получены. Причина: " + LoadUpdServ.InDataHash("Ошибка"), "---", False)
                                  End Sub)
            End If
            Dispatcher.Invoke(Sub()
                                  A_ShowUI(FilesVersionServerPanel, 1, -1)
                              End Sub)
        End If

        If UserClient.ConnectStatus Then
            Dim LoadUpd = New LoadUpdTCP
            If LoadUpd.SendQuery("GetActualVersion") Then
                ' VersionText is reused here after FilesVersion already holds the client text, so
                ' that text is unaffected.
                VersionText = LoadUpd.InDataHash("Клиент") + vbCrLf & vbCrLf & "Версия сервера:   " + LoadUpd.InDataHash("Сервер")
                VersionText = VersionText.Replace("Visio", "Клиент")
                ' A reply fragment like "Visio = 2.1" ends up as "Клиент:   2.1".
                VersionText = VersionText.Replace(" =", ":  ")
                Dispatcher.Invoke(Sub()
                                      FilesVersionServer.Text = VersionText
                                  End Sub)
            Else
                Dispatcher.Invoke(Sub()
                                      FilesVersionServer.Text = "Данные не получены. Причина: " + LoadUpd.InDataHash("Ошибка")
                                  End Sub)
            End If
            Dispatcher.Invoke(Sub()
                                  ' Called again after the first query, so the panel is shown
                                  ' whichever query succeeds.
                                  A_ShowUI(FilesVersionServerPanel, 1, -1)
                              End Sub)
        End If
    End Sub
End Class
