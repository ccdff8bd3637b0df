Imports System.Web
Imports TalmeLin.ModFS
Imports System.Windows.Controls.Primitives
Imports Application = System.Windows.Application
Imports System.Windows.Interop

Partial Public Class A_MainWindow

    Sub New()
        ' Assigned before alreadyLoadedVisio and the delegate wiring, so ModFS points at this
        ' instance for the rest of construction.
        ModFS.GlobalMainWindow = Me

        alreadyLoadedVisio()
        ' Settings are saved when the application exits, not when this window closes.
        AddHandler Application.Current.Exit, AddressOf vykl

        Me.UpdLayout()
        ModFS.gif_RazdelLoading = AddressOf RazdelLoading
        ModFS.gif_ElementLoading = AddressOf ElementLoading
        ModFS.ChangeAutorisationBlocks = AddressOf ChangeAutorisationBlocks
        ModFS.GlobalMainGrid = Me.El_MainGrid
    End Sub

    Private Sub A_MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ModFS.GlobalMainWindow = Me
        ' Invokes the delegate assigned in the constructor, which is this window's own
        ' ChangeAutorisationBlocks.
        ModFS.ChangeAutorisationBlocks()
        CheckRazdelsNames()

        ' Loaded can fire more than once, adding the handler again; each extra copy reapplies the
        ' same values.
        AddHandler StateChanged, AddressOf afsc

        Me.OptionCopy_Path.deleteItem.Visibility = Visibility.Collapsed
    End Sub

    Private Sub vykl()
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Sizes the window chrome for the current state. When maximized, the buttons are narrower (35
    ''' vs 38) and the admin button is smaller (43x32 vs 49x36). The TopPanel left margin and
    ''' textUser offset are also smaller. Column width and button heights match in both states.
    ''' </summary>
    Private Sub afsc(ByVal sender As Object, ByVal e As EventArgs)
        If ModFS.GlobalMainWindow.WindowState = WindowState.Maximized Then
            ' Padding is a raw value, not scaled through getHSize/getVSize.
            ModFS.GlobalMainWindow.Border_MainWindow.Padding = New Thickness(7.75)
            ModFS.GlobalMainWindow.Button__MainWindow.Width = ModFS.getHSize(35)
            ModFS.GlobalMainWindow.Button__MainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button__MainWindow.Margin = New Thickness(0, ModFS.getVSize(18), ModFS.getHSize(45), 0)

            NButton__close.Width = ModFS.getHSize(35)
            NButton__close.Height = ModFS.getVSize(18)
            NButton__close.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Width = ModFS.getHSize(35)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            Me.El_MainGrid.ColumnDefinitions(0).Width = New GridLength(ModFS.getHSize(46))
            Me.TopPanel.Margin = New Thickness(ModFS.getHSize(10.75), 0, ModFS.getHSize(144), 0)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Width = ModFS.getHSize(43)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Height = ModFS.getVSize(32)
            ModFS.GlobalMainWindow.textUser.Margin = New Thickness(0, getVSize(50), getHSize(53), 0)
        Else
            ModFS.GlobalMainWindow.Border_MainWindow.Padding = New Thickness(8, 8, 8, 8)
            ModFS.GlobalMainWindow.Button__MainWindow.Width = ModFS.getHSize(38)
            ModFS.GlobalMainWindow.Button__MainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button__MainWindow.Margin = New Thickness(0, ModFS.getVSize(18), ModFS.getHSize(45), 0)

            NButton__close.Width = ModFS.getHSize(38)
            NButton__close.Height = ModFS.getVSize(18)
            NButton__close.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Width = ModFS.getHSize(38)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Height = ModFS.getVSize(18)
            ModFS.GlobalMainWindow.Button_MinMaxMainWindow.Margin = New Thickness(0, 0, ModFS.getHSize(10), ModFS.getVSize(18))

            Me.El_MainGrid.ColumnDefinitions(0).Width = New GridLength(ModFS.getHSize(46))
            Me.TopPanel.Margin = New Thickness(ModFS.getHSize(44), 0, ModFS.getHSize(144), 0)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Width = ModFS.getHSize(49)
            ModFS.GlobalMainWindow.ButtonTopPanel_Admins.Height = ModFS.getVSize(36)
            ModFS.GlobalMainWindow.textUser.Margin = New Thickness(0, getVSize(58), getHSize(53), 0)
        End If
    End Sub
End Class
