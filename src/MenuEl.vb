Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' One category entry of MenuPanelEl: name and material count. A parent shows a list button and
''' folds or unfolds its children (entries whose Link is its name) on right click.
''' </summary>
Public Class MenuEl
    Inherits UserControl

    Public Event mClick(M As MenuEl)
    Public Event mRightClick(M As MenuEl)

    ' Plain properties: MenuPanelEl reads these two from a worker thread.
    Public Property IsParent As Boolean
    Public Property Link As String

    ''' <summary>
    ''' Layout scale; children start folded with ScaleY = 0.
    ''' </summary>
    Public Scaler As New ScaleTransform
    Public myListButton As New El_MenuListButton With {.Visibility = Visibility.Collapsed, .Margin = New Thickness(0, 0, 4, 0)}
    Private DescrMenu As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .VerticalAlignment = VerticalAlignment.Center}
    Private CountText As New TextBlock With {.Margin = New Thickness(6, 0, 0, 0), .VerticalAlignment = VerticalAlignment.Center, .Foreground = Brushes.LightSeaGreen}

    Private _NameMenu As String = ""
    Private _Count As Integer
    Private _IsSelected As Boolean

    Public Sub New()
        Dim Panel As New DockPanel
        DockPanel.SetDock(myListButton, Dock.Left)
        DockPanel.SetDock(CountText, Dock.Right)
        Panel.Children.Add(myListButton)
        Panel.Children.Add(CountText)
        Panel.Children.Add(DescrMenu)
        Content = Panel
        Background = Brushes.Transparent
        Cursor = Cursors.Hand
        Padding = New Thickness(5, 3, 5, 3)
        FontSize = getVSize(14)
        LayoutTransform = Scaler
        Me_MouseLeave(Nothing, Nothing)
    End Sub

    Public Sub Init(Text As String, IsParent As Boolean)
        NameMenu = Text
        Me.IsParent = IsParent
        myListButton.Visibility = If(IsParent, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' A category record of GetUpdMenu: Тематика, Родитель, Связь.
    ''' </summary>
    Public Sub Init(e As Concurrent.ConcurrentDictionary(Of String, String))
        Init(e("Тематика"), CBool(e("Родитель")))
        Link = e("Связь")
    End Sub

    Public Property NameMenu As String
        Get
            Return _NameMenu
        End Get
        Set(value As String)
            _NameMenu = value
            DescrMenu.Text = value
        End Set
    End Property

    Public Property Count As Integer
        Get
            Return _Count
        End Get
        Set(value As Integer)
            _Count = value
            CountText.Text = value.ToString
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            _IsSelected = value
            Background = If(value, New SolidColorBrush(Color.FromArgb(40, 255, 165, 0)), Brushes.Transparent)
            Me_MouseLeave(Nothing, Nothing)
        End Set
    End Property

    Private Sub Me_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        DescrMenu.Foreground = Brushes.DarkCyan
    End Sub

    ''' <summary>
    ''' Restores the resting look; MenuPanelEl also calls it with Nothing for both arguments.
    ''' </summary>
    Public Sub Me_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        DescrMenu.Foreground = If(_IsSelected, Brushes.Orange, Brushes.Azure)
    End Sub

    Private Sub Me_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        ' The list button folds or unfolds like a right click; the rest of the entry selects it.
        If myListButton.IsMouseOver Then
            RaiseEvent mRightClick(Me)
        Else
            RaiseEvent mClick(Me)
        End If
    End Sub

    Private Sub Me_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseRightButtonUp
        RaiseEvent mRightClick(Me)
    End Sub
End Class
