' Holds editing parameters: a priority value with a descriptive label, premoderation and privacy
' check boxes, and a fill-percentage bar. Only the control event handlers write the public
' Privacy, PreModering and Priority fields, so those fields match the controls only after the
' events fire. Choosing privacy forces the priority to 0 and disables the priority panel.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class El_EditPanelParams
    Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Добавьте код инициализации после вызова InitializeComponent().
        tb1.FontSize = ModFS.getVSize(tb1.FontSize)
    End Sub
    ''' <summary>
    ''' Assigning the controls raises the handlers below, which copy the values into the public
    ''' fields. A check box that already holds the given state raises no event, so its field keeps
    ''' its previous value.
    ''' </summary>
    Public Sub Init(Prioritet As Byte, Optional Privacy As Boolean = False, Optional PreModer As Boolean = True)
        VisioAddPrioritet.Value = Prioritet
        MPreModering.IsChecked = PreModer
        MPrivacy.IsChecked = Privacy
    End Sub


    Public Privacy As Boolean
    Public PreModering As Boolean
    Public Priority As Byte
    Private Sub VisioAddPrioritet_ValueChanged(sender As Object, e As RoutedEventArgs) Handles VisioAddPrioritet.ValueChanged
        ' The first matching case wins, so each label covers a band of ten: 25 fails < 10 and <
        ' 20, then matches < 30. Values above 100 match no case and leave the label unchanged.
        Select Case VisioAddPrioritet.Value
            Case 0
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - не проверять"
            Case < 10
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - по возможности"
            Case < 20
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - обычная"
            Case < 30
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - желательно быстрее"
            Case < 40
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - ускоренная"
            Case < 50
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - еще быстрее"
            Case < 60
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - быстрая"
            Case < 70
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - приоритетная"
            Case < 80
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - очень быстрая"
            Case < 90
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - срочная"
            Case < 100
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - предельно быстро!"
            Case 100
                VisioAddPrioritetText.Text = VisioAddPrioritet.Value & " - максимальный приоритет!"
        End Select
        Priority = VisioAddPrioritet.Value
    End Sub
    Private Sub MPreModering_Checked(sender As Object, e As RoutedEventArgs) Handles MPreModering.Checked
        PreModering = True
    End Sub
    Private Sub MPreModering_Unchecked(sender As Object, e As RoutedEventArgs) Handles MPreModering.Unchecked
        PreModering = False
    End Sub

    Private Sub MPrivacy_Checked(sender As Object, e As RoutedEventArgs) Handles MPrivacy.Checked
        Privacy = True
        ' Setting the value to 0 runs ValueChanged, which also resets Priority. Unchecking later
        ' does not restore the earlier priority.
        VisioAddPrioritet.Value = 0
        VisioAddPanel.IsEnabled = False
        VisioAddPanel.Opacity = 0.3
    End Sub

    Private Sub MPrivacy_Unchecked(sender As Object, e As RoutedEventArgs) Handles MPrivacy.Unchecked
        Privacy = False
        VisioAddPanel.IsEnabled = True
        VisioAddPanel.Opacity = 1
    End Sub

    Public Sub SetPercent(Percent As Byte)
        MPercentDescr.Text = "Заполнение материала: " & Percent & "%"
        MPercentBar.Value = Percent
        ' The threshold is 70, so 69 gives a goldenrod border and 70 gives a green one.
        If Percent < 70 Then
            MPercentBar.BorderBrush = Brushes.DarkGoldenrod
        Else
            MPercentBar.BorderBrush = Brushes.DarkGreen
        End If
    End Sub
End Class
