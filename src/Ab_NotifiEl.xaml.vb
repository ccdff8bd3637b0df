' A WPF control that shows one notification: its text, an optional link, a date and a category.
' The link is kept in DescrNotif.Tag, so both the hover colour and the hand cursor appear only
' when a non-empty link is set. Clicking the text opens a web link through the system, or splits
' any other link into up to three parts and passes them to GlobalMainWindow.BeginLoadOptionPR.
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

Public Class Ab_NotifiEl
    ''' <summary>
    ''' Backing value for TypeNotification; it starts at 0, which the setter would treat as the
    ''' system category.
    ''' </summary>
    Dim TypeOfNotif As Byte = 0
    ''' <summary>
    ''' OLE Automation date: the whole part counts days and the fraction is the time of day, which
    ''' the display drops.
    ''' </summary>
    Dim MyDateN As Double

    Private Sub DescrNotif_MouseEnter(sender As Object, e As MouseEventArgs) Handles DescrNotif.MouseEnter
        ' Highlights only while a link is set, matching the hand cursor chosen in
        ' LinkNotification.
        If DescrNotif.Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(DescrNotif.Tag.ToString) Then
            DescrNotif.Foreground = Brushes.Orange
        End If
    End Sub

    Private Sub DescrNotif_MouseLeave(sender As Object, e As MouseEventArgs) Handles DescrNotif.MouseLeave
        If DescrNotif.Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(DescrNotif.Tag.ToString) Then
            DescrNotif.Foreground = Brushes.Gainsboro
        End If
    End Sub

    ''' <summary>
    ''' The link is a web address (opened in the browser) or an About-layer place
    ''' "sub-section >> menu[ >> parameters]".
    ''' </summary>
    Private Sub DescrNotif_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles DescrNotif.MouseLeftButtonDown
        ' With no link, a click does nothing.
        If LinkNotification = "" Then Exit Sub
        If LinkNotification.StartsWith("http://") OrElse LinkNotification.StartsWith("https://") Then
            System.Diagnostics.Process.Start(LinkNotification)
        Else
            ' "A >> B" yields ("A", "B"), so the third argument is ""; any parts after the third
            ' are ignored.
            Dim Place = Split(LinkNotification, " >> ")
            GlobalMainWindow.BeginLoadOptionPR(Place(0), If(Place.Length > 1, Place(1), ""), If(Place.Length > 2, Place(2), ""))
        End If
    End Sub

    Public Property TextNotification As String
        Set(value As String)
            DescrNotif.Text = value
        End Set
        Get
            Return DescrNotif.Text
        End Get
    End Property

    Public Property LinkNotification As String
        Set(value As String)
            DescrNotif.Tag = value
            ' The cursor signals whether the text is clickable.
            If DescrNotif.Tag IsNot Nothing AndAlso Not String.IsNullOrEmpty(DescrNotif.Tag.ToString) Then
                DescrNotif.Cursor = Cursors.Hand
            Else
                DescrNotif.Cursor = Cursors.Arrow
            End If
        End Set
        Get
            ' An unset Tag reads as "", which is what the click handler tests for.
            If DescrNotif.Tag IsNot Nothing Then
                Return DescrNotif.Tag.ToString
            End If
            Return ""
        End Get
    End Property

    Public Property DataNotification As Double
        Set(value As Double)
            MyDateN = value
            ' Shown as day.month.year; setting the property is the only thing that updates the
            ' label.
            DateNotif.Text = Date.FromOADate(MyDateN).ToString("dd.MM.yyyy")
        End Set
        Get
            Return MyDateN
        End Get
    End Property

    Public Property TypeNotification As Byte
        Set(value As Byte)
            TypeOfNotif = value
            Select Case value
                Case 50
                    TypeNotif.Text = "Администраторам:"
                    TypeNotif.Foreground = New SolidColorBrush(Color.FromRgb(236, 68, 42))
                    GridNotif.Background = New SolidColorBrush(Color.FromRgb(20, 0, 0))

                Case 30
                    TypeNotif.Text = "Модераторам:"
                    TypeNotif.Foreground = New SolidColorBrush(Color.FromRgb(227, 236, 42))
                    GridNotif.Background = New SolidColorBrush(Color.FromRgb(15, 20, 0))
                Case 10
                    TypeNotif.Text = "Личное:"
                    TypeNotif.Foreground = New SolidColorBrush(Color.FromRgb(42, 236, 174))
                    GridNotif.Background = New SolidColorBrush(Color.FromRgb(0, 20, 15))
                ' Any value other than 50, 30 or 10 gets the system label and blue colours.
                Case Else
                    TypeNotif.Text = "Системное:"
                    TypeNotif.Foreground = New SolidColorBrush(Color.FromRgb(42, 165, 236))
                    GridNotif.Background = New SolidColorBrush(Color.FromRgb(0, 0, 20))
            End Select
        End Set
        Get
            Return TypeOfNotif
        End Get
    End Property

End Class
