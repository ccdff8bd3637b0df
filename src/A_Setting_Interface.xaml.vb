' Interface settings panel: the constructor scales sizes and wires the Exit and Close buttons,
' Init then initialises the child controls, and closing detaches the panel from the main window's
' option grid and trims the path text.
Imports System.Windows
Imports System.Windows.Controls

Public Class A_Setting_Interface
    Sub New()
        InitializeComponent()

        ' Each size is rewritten from its own XAML value, so this runs after InitializeComponent.
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)

        Set_Quality.MaxWidth = getVSize(Set_Quality.MaxWidth)
        Set_Size.MaxWidth = getVSize(Set_Size.MaxWidth)


        ActionPanel.initActions({"Exit"}, True)
        AddHandler ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)
        AddHandler ActionPanel("Close").Click, AddressOf Close_Click
    End Sub

    Sub Init()
        Set_Quality.Init()
        Set_Size.Init()


        b1.Init()
        b2.Init()
        b3.Init()
        b4.Init()
        b5.Init()
        b6.Init()
        b9.Init()
    End Sub

    Private Sub OnSet_Quality_Changed(value As Double) Handles Set_Quality.ChangedValue

        ' Only exact values 0 to 3 set a label; any other value leaves TextValue unchanged.
        Select Case value
            Case 3 : Set_Quality.TextValue = "Высокие"
            Case 2 : Set_Quality.TextValue = "Средние"
            Case 1 : Set_Quality.TextValue = "Низкие"
            Case 0 : Set_Quality.TextValue = "Очень низкие"
        End Select
    End Sub

    Private Sub Close_Click()
        GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
        Dim k As String = GlobalMainWindow.OptionTop_Path.Text
        ' Cuts from the last " >>", so "A >> B >> C" becomes "A >> B"; text without " >>" gives -1
        ' and Remove throws.
        GlobalMainWindow.OptionTop_Path.Text = k.Remove(k.LastIndexOf(" >>"))
    End Sub

End Class
