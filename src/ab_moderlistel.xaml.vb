' A moderation list entry built from a string dictionary keyed by Russian field names. Init
' converts those fields into the public typed fields, then fills the text blocks on the
' dispatcher. The link label depends on DopLink, and the description text and colour depend on the
' update flag. The mouse handlers recolour Rt, and StatusClick chooses a dimmer palette.
' StatusClick is set by the first mouse press and is not cleared anywhere in this class.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_ModerListEl
    Public Razdel As Byte
    Public Podrazdel As Byte
    Public FastCheck As Byte
    Public Material As Integer
    Public UserID As Integer
    Public Link As Integer
    Public DopLink As Boolean
    Public StatusUpd As Boolean
    Public StatusClick As Boolean '--- Признак вдруг нужен - Будет нажат элемент или нет.

    Public Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Rt.FontSize = getVSize(Rt.FontSize)
    End Sub

    ''' <summary>
    ''' Every key read here must be present, or a KeyNotFoundException is thrown. Init has no catch,
    ''' so the caller receives the exception with the fields only partly set.
    ''' </summary>
    Public Sub Init(ByVal DataList As Collections.Concurrent.ConcurrentDictionary(Of String, String))
        ' CByte turns "3" into 3 but throws on non-numeric text or values outside 0–255, such as
        ' "300".
        Razdel = CByte(DataList("Раздел"))
        Podrazdel = CByte(DataList("Подраздел"))
        Material = CInt(DataList("Материал"))
        UserID = CInt(DataList("Пользователь"))
        Link = CInt(DataList("Ссылка"))
        ' CBool accepts "True"/"False" and numeric strings, where "0" gives False and any other
        ' number gives True.
        DopLink = CBool(DataList("Дополнительная ссылка"))
        StatusUpd = CBool(DataList("Обновление"))
        FastCheck = CByte(DataList("Срочность"))

        Dispatcher.Invoke(Sub()
                              ' This matches the unclicked MouseLeave colour, so a new entry
                              ' starts in its resting look.
                              Rt.Foreground = New SolidColorBrush(Color.FromRgb(235, 180, 180))
                          End Sub)
        Dispatcher.Invoke(Sub()
                              ' The label shows the raw "Срочность" string, not the converted
                              ' FastCheck byte.
                              FastNum.Text = DataList("Срочность")
                          End Sub)
        Dispatcher.Invoke(Sub()
                              ' The same lookup feeds both labels, with 0 passed in place of the
                              ' subdivision value for Rt.
                              Rt.Text = getNameRorPR(Razdel, 0)
                          End Sub)
        Dispatcher.Invoke(Sub()
                              PRt.Text = getNameRorPR(Razdel, Podrazdel)
                          End Sub)
        Dispatcher.Invoke(Sub()
                              ' The & operator turns the integer into text, so Material 42 shows
                              ' as "№ 42".
                              Mt.Text = "№ " & Material
                          End Sub)
        If DopLink Then
            Dispatcher.Invoke(Sub()
                                  Lt.Text = "доп. ссылка № " & Link
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Lt.Text = "ссылка № " & Link
                              End Sub)
        End If

        Dispatcher.Invoke(Sub()
                              ' vbCrLf splits the label into two lines: UserID 7 with nick "abc"
                              ' shows "UID - 7" above "[ abc ]".
                              Ut.Text = "UID - " & UserID & vbCrLf & "[ " & DataList("Ник") & " ]"
                          End Sub)
        If StatusUpd Then
            Dispatcher.Invoke(Sub()
                                  Descr.Text = "Обновление содержания"
                              End Sub)
            Dispatcher.Invoke(Sub()
                                  Descr.Foreground = New SolidColorBrush(Color.FromRgb(214, 214, 214))
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Descr.Text = "Добавлен новый"
                              End Sub)
            Dispatcher.Invoke(Sub()
                                  Descr.Foreground = New SolidColorBrush(Color.FromRgb(230, 210, 160))
                              End Sub)
        End If
        ' The date is parsed with ICult but formatted with the parameterless ToString, which uses
        ' the current culture's general date and time pattern.
        Datet.Text = Date.FromOADate(Double.Parse(DataList("Дата добавления"), ICult)).ToString
    End Sub

    Private Sub Ab_ModerListEl_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' A clicked entry hovers in a darker tone (120,100,100) than an unclicked one
        ' (180,140,140).
        If StatusClick Then
            Dispatcher.Invoke(Sub()
                                  Rt.Foreground = New SolidColorBrush(Color.FromRgb(120, 100, 100))
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Rt.Foreground = New SolidColorBrush(Color.FromRgb(180, 140, 140))
                              End Sub)
        End If
    End Sub

    Private Sub Ab_ModerListEl_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        If StatusClick Then
            Dispatcher.Invoke(Sub()
                                  Rt.Foreground = New SolidColorBrush(Color.FromRgb(180, 170, 170))
                              End Sub)
        Else
            Dispatcher.Invoke(Sub()
                                  Rt.Foreground = New SolidColorBrush(Color.FromRgb(235, 180, 180))
                              End Sub)
        End If
    End Sub

    Private Sub Ab_ModerListEl_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        ' Any mouse button sets this, and from then on MouseLeave restores (180,170,170) instead
        ' of (235,180,180).
        StatusClick = True
    End Sub
End Class
