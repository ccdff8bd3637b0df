' Builds a settings page whose text sizes and control widths are rescaled through getVSize when it
' is created. Its server-options panel starts hidden and appears or disappears as its clicker is
' pressed. An action panel wires Exit to hide the About view and Close to detach this page from
' the main window's options area. Init is a separate step that calls Init on every setting control
' and button.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation

Public Class A_Setting_Load

    Public Sub New()
        InitializeComponent()

        'font
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        tb3.FontSize = getVSize(tb3.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)
        tb5.FontSize = getVSize(tb5.FontSize)
        tb6.FontSize = getVSize(tb6.FontSize)
        tb7.FontSize = getVSize(tb7.FontSize)

        Set_percudata.MaxWidth = getVSize(Set_percudata.MaxWidth)
        Set_timeout.MaxWidth = getVSize(Set_timeout.MaxWidth)

        Set_partsize.MaxWidth = getVSize(Set_partsize.MaxWidth)
        Set_inblockok.MaxWidth = getVSize(Set_inblockok.MaxWidth)
        Set_outblockok.MaxWidth = getVSize(Set_outblockok.MaxWidth)
        Set_percentupd.MaxWidth = getVSize(Set_percentupd.MaxWidth)
        Set_threads.MaxWidth = getVSize(Set_threads.MaxWidth)

        ' Hidden and fully transparent is the state the clicker treats as closed, so the first
        ' click shows the panel.
        Me.ServerOptionsPanel.Visibility = Visibility.Hidden
        Me.ServerOptionsPanel.Opacity = 0

        'Action Panel
        Me.ActionPanel.initActions({"Exit"}, True)
        AddHandler Me.ActionPanel("Exit").Click, Sub() GlobalMainWindow.SetVisibleAbout(False)
        AddHandler Me.ActionPanel("Close").Click, AddressOf Me.A_Setting_Load_Closed
    End Sub

    Public Sub Init()
        Set_percudata.Init()
        Set_timeout.Init()

        Set_partsize.Init()
        Set_inblockok.Init()
        Set_outblockok.Init()
        Set_percentupd.Init()
        Set_threads.Init()

        b1.Init()
        b2.Init()
        b3.Init()
        b4.Init()
        b5.Init()

        b6.Init()
    End Sub
#Region "setpercudata_changed"
    Private Sub OnSet_PercUData_Changed(value As Double) Handles Set_percudata.ChangedValue
        ' A value of 75 gives the label "не менее 75%".
        Set_percudata.TextValue = "не менее " & value & "%"
    End Sub
#End Region

#Region "serveroptions_clicked"
    Private Sub ServerOptionsPanel_Clicker_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ServerOptionsPanel_Clicker.MouseLeftButtonDown
        ' IsVisible decides the direction, so each click reverses the panel's last shown or hidden
        ' state.
        If ServerOptionsPanel.IsVisible Then
            A_HideUI(ServerOptionsPanel, 1, New CircleEase, Visibility.Hidden, -1)
        Else
            A_ShowUI(ServerOptionsPanel, 1, New CircleEase, -1)
        End If
    End Sub
#End Region

    Private Sub A_Setting_Load_Closed()
        ' Removing the page leaves its breadcrumb segment, which is trimmed next.
        GlobalMainWindow.OptionRazdel_GridContent.Children.Remove(Me)
        Dim s = GlobalMainWindow.OptionTop_Path.Text
        ' Cuts everything from the last " >>", so "Options >> Load" becomes "Options"; the path
        ' must contain " >>" for Remove to get a valid index.
        GlobalMainWindow.OptionTop_Path.Text = s.Remove(s.LastIndexOf(" >>"))
    End Sub
End Class
