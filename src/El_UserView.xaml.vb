' Fills a user card (nick, avatar, group, online status) from a dictionary of named string fields.
' The constructor scales sizes through getVSize and hides the nick, avatar and group until Init
' runs. Init handles each field on its own: a present key shows and fills its element, a missing
' key hides it, so the same card can be refilled for another user. UI changes go through
' Dispatcher.Invoke, which lets Init run off the UI thread; each Invoke blocks until it is done.
Imports System.Collections.Concurrent
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Public Class El_UserView

    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Each size from XAML is replaced by its getVSize result once, before anything is shown.
        Me.Nick.FontSize = getVSize(Me.Nick.FontSize)
        Me.Avatar.MaxWidth = getVSize(Me.Avatar.MaxWidth)
        Me.Avatar.MaxHeight = getVSize(Me.Avatar.MaxHeight)
        Me.Group.FontSize = getVSize(Me.Group.FontSize)
        Me.StatusOnline.FontSize = getVSize(Me.StatusOnline.FontSize)

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Me.Nick.Visibility = Visibility.Hidden
        Me.Avatar.Visibility = Visibility.Hidden
        Me.Group.Visibility = Visibility.Hidden
    End Sub
    Public Sub Init(Data As ConcurrentDictionary(Of String, String))
        ' Both the code and the nick are needed; with in_usersidshow equal to 1, code 42 and nick
        ' abc, the text becomes "[42]: abc".
        If Data.ContainsKey("Код") And Data.ContainsKey("Ник") Then
            Me.Dispatcher.Invoke(Sub() Me.Nick.Visibility = Visibility.Visible)
            If Parameters("in_usersidshow").Value = 1 Then
                Me.Dispatcher.Invoke(Sub() Me.Nick.Text = "[" & Data("Код") & "]: " & Data("Ник"))
            Else
                Me.Dispatcher.Invoke(Sub() Me.Nick.Text = Data("Ник"))
            End If
        Else
            Me.Dispatcher.Invoke(Sub() Me.Nick.Visibility = Visibility.Hidden)
        End If
        If Data.ContainsKey("Аватар") Then
            Me.Dispatcher.Invoke(Sub() Me.Avatar.Visibility = Visibility.Visible)
            ' An avatar value of "0", or no code to load by, falls back to the bundled NoAvatar
            ' image. Otherwise the code goes through CInt, which throws if it is not numeric, and
            ' "-1" loads by the name "uAv" instead of the value itself.
            If Data("Аватар") = "0" Or Not Data.ContainsKey("Код") Then
                Me.Dispatcher.Invoke(Sub() Me.Avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0))
            Else
                If Data("Аватар") = "-1" Then
                    Me.Avatar.LoadImage(6, 4, 0, CInt(Data("Код")), "uAv", 0)
                Else
                    Me.Avatar.LoadImage(6, 4, 0, CInt(Data("Код")), Data("Аватар"), 0)
                End If
            End If
        Else
            Me.Dispatcher.Invoke(Sub() Me.Avatar.Visibility = Visibility.Hidden)
        End If
        If Data.ContainsKey("Группа") Then
            Me.Dispatcher.Invoke(Sub() Me.Group.Text = Data("Группа"))
            ' Prefixes are compared in lower case: "польз" gives white, "модер" light blue,
            ' anything else light red.
            If Data("Группа").ToLower.StartsWith("польз") Then
                Me.Dispatcher.Invoke(Sub() Me.Group.Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 255)))
            ElseIf Data("Группа").ToLower.StartsWith("модер") Then
                Me.Dispatcher.Invoke(Sub() Me.Group.Foreground = New SolidColorBrush(Color.FromRgb(140, 177, 255)))
            Else
                Me.Dispatcher.Invoke(Sub() Me.Group.Foreground = New SolidColorBrush(Color.FromRgb(255, 140, 140)))
            End If
            Me.Dispatcher.Invoke(Sub() Me.Group.Visibility = Visibility.Visible)
        Else
            Me.Dispatcher.Invoke(Sub() Me.Group.Visibility = Visibility.Hidden)
        End If
        If Data.ContainsKey("Дата последнего выхода") Then
            Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Visibility = Visibility.Visible)
            ' A null or empty value of a present key shows "[скрыто]"; a value starting with "сей"
            ' shows as online and any other text as offline.
            If String.IsNullOrEmpty(Data("Дата последнего выхода")) Then
                Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Text = "[скрыто]")
                Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Foreground = New SolidColorBrush(Color.FromRgb(120, 138, 255)))
            Else
                If Data("Дата последнего выхода").ToLower.StartsWith("сей") Then
                    Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Text = "[онлайн]")
                    Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Foreground = New SolidColorBrush(Color.FromRgb(255, 180, 120)))
                Else
                    Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Text = "[оффлайн]")
                    Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Foreground = New SolidColorBrush(Color.FromRgb(150, 150, 150)))
                End If
            End If
        Else
            Me.Dispatcher.Invoke(Sub() Me.StatusOnline.Visibility = Visibility.Hidden)
        End If
    End Sub
End Class
