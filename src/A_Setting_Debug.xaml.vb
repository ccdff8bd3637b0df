''' <summary>
''' Builds a settings panel that scales its three text blocks' fonts and wires action buttons: Exit
''' hides the main window's about view, Close removes this panel from the options grid and trims the
''' path.
''' </summary>
Public Class A_Setting_Debug
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        ActionPanel.initActions({"Exit"})
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)
        AddHandler ActionPanel("Close").Click, Sub()
                                                   GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                   Dim pathText As String = GlobalMainWindow.OptionTop_Path.Text
                                                   ' This drops the last " >>" segment, so "Settings >>
                                                   ' Debug" becomes "Settings"; the path must contain "
                                                   ' >>" or Remove gets -1 and throws.
                                                   GlobalMainWindow.OptionTop_Path.Text = pathText.Remove(pathText.LastIndexOf(" >>"))
                                               End Sub


    End Sub

    Public Sub Init()
        b1.Init()
    End Sub

End Class
