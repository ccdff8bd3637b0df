''' <summary>
''' Scales the help panel's text and manual width through ModFS.getVSize and wires its action
''' buttons. Init must be called separately to initialise the manual and buttons. Close detaches the
''' panel and shortens the breadcrumb path.
''' </summary>
Public Class A_Setting_Help
    Public Sub New()
        InitializeComponent()

        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
        tb2.FontSize = ModFS.getVSize(tb2.FontSize)
        tb3.FontSize = ModFS.getVSize(tb3.FontSize)
        tb4.FontSize = ModFS.getVSize(tb4.FontSize)
        tb5.FontSize = ModFS.getVSize(tb5.FontSize)
        Set_Manual.MaxWidth = ModFS.getVSize(Set_Manual.MaxWidth)

        ActionPanel.initActions(New String() {"Exit"}, True)

        ' Exit hides the about view through the main window instead of detaching this panel.
        AddHandler ActionPanel("Exit").Click, Sub() ModFS.GlobalMainWindow.SetVisibleAbout(False)
        AddHandler ActionPanel("Close").Click, AddressOf Me.Close
    End Sub

    Public Sub Init()
        Set_Manual.Init()

        b1.Init()
        b2.Init()
        b3.Init()
        b4.Init()
        b5.Init()

        b50.Init()
    End Sub
    Private Sub Close()
        ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
        Dim path As String = ModFS.GlobalMainWindow.OptionTop_Path.Text
        ' For example, "Options >> Help" becomes "Options"; the path must contain " >>", or Remove
        ' receives -1 and throws.
        ModFS.GlobalMainWindow.OptionTop_Path.Text = path.Remove(path.LastIndexOf(" >>"))
    End Sub

End Class
