' Builds an ownerless-looking, borderless, semi-transparent console panel in code and exposes its
' parts as public fields for other code to fill and wire up. The constructor lays out a Grid
' holding a tiny MediaElement and a StackPanel that stacks the title, input box, quick-command
' panel and description from top to bottom. Sizes pass through getVSize, and the window grows in
' height to fit its content.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class ConsoleWindow
    Inherits Window

    ''' <summary>
    ''' Public fields so that other code can set text, add command buttons and drive media; nothing
    ''' here attaches handlers or fills them.
    ''' </summary>
    Public ConsoleMsx As MediaElement
    Public ConsoleStackPanel As StackPanel
    Public ConsoleTitle As Label
    Public ConsoleWriteIn As TextBox
    Public ConsoleFastComands As WrapPanel
    Public ConsoleDownDescr As TextBlock

    '------------MyCustomElements----------------

    Public Sub New()

        ' Настраиваем общий визуальный стиль окна
        Me.ShowInTaskbar = False
        ' WPF only accepts AllowsTransparency when WindowStyle is None, which is set two lines
        ' below; the ARGB brush with alpha 100 gives a translucent grey backdrop.
        Me.AllowsTransparency = True
        Me.Background = New SolidColorBrush(Color.FromArgb(100, 100, 100, 100))
        Me.WindowStyle = Windows.WindowStyle.None
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' The owner must be set for CenterOwner to have something to center on. Because width is
        ' fixed and SizeToContent is Height, the window grows taller as the stack fills.
        Me.Owner = My.Application.MainWindow
        Me.Width = TalmeLin.getVSize(500.0)
        Me.SizeToContent = SizeToContent.Height

        ' Initialize the grid for container elements
        Dim mainGrid As New Grid
        Me.Content = mainGrid

        ' The 1x1 size pinned to the top-left keeps the media element almost invisible. It shares
        ' the grid cell with the stack panel instead of taking its own row.
        ConsoleMsx = New MediaElement With {
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Top,
            .Width = 1,
            .Height = 1
        }
        mainGrid.Children.Add(ConsoleMsx)

        ' Stackpanel Visual Inteface
        ConsoleStackPanel = New StackPanel With {
            .Margin = New Thickness(10)
        }
        mainGrid.Children.Add(ConsoleStackPanel)

        ' Console Title
        ConsoleTitle = New Label With {
             .FontFamily = New FontFamily("Courier New"),
             .FontSize = getVSize(20),
             .FontWeight = FontWeights.Bold,
             .Foreground = Brushes.SpringGreen
         }
        ConsoleStackPanel.Children.Add(ConsoleTitle)

        ' Console Input
        ConsoleWriteIn = New TextBox With {
            .Width = getVSize(430),
            .Height = getVSize(23),
            .TextAlignment = TextAlignment.Left,
            .Background = New SolidColorBrush(Color.FromRgb(61, 61, 61)),
            .FontFamily = New System.Windows.Media.FontFamily("Courier New"),
            .FontSize = getVSize(16),
            .Foreground = Brushes.Bisque
         }
        ConsoleStackPanel.Children.Add(ConsoleWriteIn)

        ' Console Fast Commands
        ConsoleFastComands = New WrapPanel With {
            .Width = getVSize(430),
            .Background = New SolidColorBrush(Color.FromRgb(61, 61, 61))
         }

        ConsoleStackPanel.Children.Add(ConsoleFastComands)

        ' Console Description
        ConsoleDownDescr = New TextBlock With {
             .Margin = New Thickness(0, 3, 0, 0),
             .Width = getVSize(430),
             .FontFamily = New FontFamily("Courier New"),
             .FontSize = getVSize(12),
             .Foreground = Brushes.SpringGreen,
             .TextWrapping = TextWrapping.Wrap
         }
        ConsoleStackPanel.Children.Add(ConsoleDownDescr)

    End Sub


End Class
