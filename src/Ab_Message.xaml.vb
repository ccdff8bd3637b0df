' A WPF chat-message bubble: the constructor scales text and buttons with getVSize and starts with
' the option panel hidden, Init fills the ID, date and text from a dictionary, isMineMessage picks
' a green or amber palette, and a right click on an own message slides the content left to reveal
' the edit and delete buttons, or back. StatusMine is shared by the setter and the hover and
' right-click handlers, so until isMineMessage is set the control behaves as an own message.
Imports System.Collections.Concurrent
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation

Public Class Ab_Message
    Private StatusOptionShow As Boolean = False
    Private StatusAnimation As Boolean = False
    Private StatusMine As Boolean = True
    Private myID As String
    Sub New()
        MyBase.New()

        InitializeComponent()
        ' The zero margin and transparent panel match the hidden state that StatusOptionShow =
        ' False stands for.
        OptionGrid.Margin = New Thickness(0, 0, 0, 0)
        OptPanel.Opacity = 0
        Message.FontSize = getVSize(Message.FontSize)
        MData.FontSize = getVSize(MData.FontSize)
        OptEdit.Width = getVSize(OptEdit.Width)
        OptEdit.Height = getVSize(OptEdit.Height)
        OptEdit.FontSize = getVSize(OptEdit.FontSize)
        OptDelete.Width = getVSize(OptDelete.Width)
        OptDelete.Height = getVSize(OptDelete.Height)
        OptDelete.FontSize = getVSize(OptDelete.FontSize)
    End Sub

    Public Sub Init(Data As ConcurrentDictionary(Of String, String))
        Try
            ' Each assignment runs on the UI thread, so Init may be called from a worker thread; a
            ' missing key throws KeyNotFoundException, which the Catch handles, leaving fields set
            ' before the failure in place.
            Dispatcher.Invoke(Sub() myID = Data("Код"))
            ' The date is stored as an OLE Automation day count parsed with ICult, e.g. "0.5"
            ' becomes 30 December 1899 12:00; the month name follows the current culture.
            Dispatcher.Invoke(Sub() MData.Text = Date.FromOADate(Double.Parse(Data("Дата"), ICult)).ToString("dd MMMM yyyy, HH:mm"))
            Dispatcher.Invoke(Sub() Message.Text = Data("Сообщение"))
        Catch ex As Exception
            ' The full exception goes to the console log while the user only sees the short error
            ' text.
            Console.WriteConsole("Ошибка 29: Сообщение не загружено. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 29: Сообщение не загружено.", "Ошибка FS Visio", 1, 0, "", 0))
        End Try
    End Sub

    Private Sub Ab_Message_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseEnter
        ' Hover brightens the border; MouseLeave restores the same stroke colours the
        ' isMineMessage setter uses.
        If StatusMine Then
            FonOpt.Stroke = New SolidColorBrush(Color.FromRgb(0, 255, 175))
        Else
            FonOpt.Stroke = New SolidColorBrush(Color.FromRgb(255, 175, 0))
        End If
    End Sub

    Private Sub Ab_Message_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles Me.MouseLeave
        If StatusMine Then
            FonOpt.Stroke = New SolidColorBrush(Color.FromRgb(18, 145, 105))
        Else
            FonOpt.Stroke = New SolidColorBrush(Color.FromRgb(105, 145, 18))
        End If
    End Sub

    Private Sub Ab_Message_MouseRightButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseRightButtonDown
        ' Only own messages get options, and StatusAnimation blocks re-entry while the flag is set
        ' within this handler.
        If Not StatusMine Then Return
        If StatusAnimation Then Return
        StatusAnimation = True

        If StatusOptionShow Then
            A_HideUI(OptPanel, 0.5, Visibility.Visible, -1)
            ' With FillBehavior.Stop the animation releases Margin when it ends, so the local
            ' value set on the next line is what stays; without it the grid would snap back.
            OptionGrid.BeginAnimation(FrameworkElement.MarginProperty, New ThicknessAnimation(OptionGrid.Margin, New Thickness(0, 0, 0, 0), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {
                            .EasingFunction = New ExponentialEase()
                      })
            OptionGrid.Margin = New Thickness(0, 0, 0, 0)
        Else
            A_ShowUI(OptPanel, 0.5, -1)
            ' The grid shifts left by the panel width plus a scaled gap, e.g. ActualWidth 120 and
            ' getVSize(30) = 30 give a left margin of -150.
            OptionGrid.BeginAnimation(FrameworkElement.MarginProperty, New ThicknessAnimation(OptionGrid.Margin, New Thickness(-OptPanel.ActualWidth - getVSize(30), 0, 0, 0), TimeSpan.FromSeconds(0.5), FillBehavior.Stop) With {
                            .EasingFunction = New ExponentialEase()
                      })
            OptionGrid.Margin = New Thickness(-OptPanel.ActualWidth - getVSize(30), 0, 0, 0)
        End If
        StatusOptionShow = Not StatusOptionShow
        StatusAnimation = False
    End Sub

    Public Property isMineMessage As Boolean
        Set(value As Boolean)
            StatusMine = value
            If StatusMine Then
                FonOpt.Stroke = New SolidColorBrush(Color.FromRgb(18, 145, 105))
                ' Fill must be a LinearGradientBrush with at least two stops, otherwise the cast
                ' or index throws.
                CType(FonOpt.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(60, 83, 76)
                CType(FonOpt.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(109, 207, 176)
            Else
                FonOpt.Stroke = New SolidColorBrush(Color.FromRgb(105, 145, 18))
                CType(FonOpt.Fill, LinearGradientBrush).GradientStops(0).Color = Color.FromRgb(83, 76, 60)
                CType(FonOpt.Fill, LinearGradientBrush).GradientStops(1).Color = Color.FromRgb(207, 176, 109)
            End If
        End Set
        Get
            Return StatusMine
        End Get
    End Property

    ''' <summary>
    ''' Edit brightens on hover and dims on leave; Delete does the same in red.
    ''' </summary>
    Private Sub OptEdit_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles OptEdit.MouseEnter
        OptEdit.Foreground = New SolidColorBrush(Color.FromRgb(0, 255, 220))
    End Sub
    Private Sub OptEdit_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles OptEdit.MouseLeave
        OptEdit.Foreground = New SolidColorBrush(Color.FromRgb(0, 131, 113))
    End Sub
    Private Sub OptDelete_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles OptDelete.MouseEnter
        OptDelete.Foreground = New SolidColorBrush(Color.FromRgb(255, 20, 20))
    End Sub
    Private Sub OptDelete_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles OptDelete.MouseLeave
        OptDelete.Foreground = New SolidColorBrush(Color.FromRgb(133, 0, 0))
    End Sub
End Class
