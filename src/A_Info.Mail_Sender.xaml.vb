' Builds a text panel whose Exit action hides the About layer and whose Close action removes the
' panel from the options grid and shortens the options path.
Partial Public Class A_Info_LicenceAgreement
    Sub New()

        ' Этот вызов является обязательным.
        InitializeComponent()
        ' Fonts are rescaled only after InitializeComponent has created the text blocks.
        Me.tb1.FontSize = ModFS.getVSize(Me.tb1.FontSize)
        Me.tb2.FontSize = ModFS.getVSize(Me.tb2.FontSize)
        Me.tb3.FontSize = ModFS.getVSize(Me.tb3.FontSize)

        Me.ActionPanel.initActions({"Exit"}, True)
        AddHandler Me.ActionPanel("Exit").Click, Sub()
                                                     ModFS.GlobalMainWindow.SetVisibleAbout(False)
                                                 End Sub

        AddHandler Me.ActionPanel("Close").Click, Sub()
                                                      ModFS.GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
                                                      Dim path3 As String = ModFS.GlobalMainWindow.OptionTop_Path.Text
                                                      ' The path must contain " >>". For example, "A >> B
                                                      ' >> C" becomes "A >> B".
                                                      ModFS.GlobalMainWindow.OptionTop_Path.Text = path3.Remove(path3.LastIndexOf(" >>"))
                                                  End Sub
    End Sub

End Class
