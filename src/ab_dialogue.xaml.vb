' A dialogue tile filled from a string dictionary. The constructor leaves it fully transparent and
' rescales its font sizes and user-view width through getVSize. init keeps the dictionary, hands
' it to UserV, writes the date and message, then calls A_ShowUI to bring it into view. Any failure
' is logged and shown through GlobalMessageEl, and the mouse handlers switch the border colour.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_Dialogue
    Public myData As Collections.Concurrent.ConcurrentDictionary(Of String, String)

    Public Sub New()
        ' Этот вызов является обязательным.
        InitializeComponent()
        ' Добавьте все инициализирующие действия после вызова InitializeComponent().
        Me.Opacity = 0
        LastData.FontSize = getVSize(LastData.FontSize)
        LastMessage.FontSize = getVSize(LastMessage.FontSize)
        UserV.Width = getVSize(UserV.Width)
    End Sub

    Public Sub init(ByVal DlgData As Collections.Concurrent.ConcurrentDictionary(Of String, String))
        Try
            myData = DlgData
            UserV.Init(DlgData)
            Dispatcher.Invoke(Sub()
                                  ' "Дата" holds an OLE Automation day count as a double, parsed
                                  ' with ICult; month names in the output follow the current
                                  ' culture.
                                  LastData.Text = Date.FromOADate(Double.Parse(DlgData("Дата"), ICult)).ToString("dd MMMM yyyy, HH:mm")
                              End Sub)
            Dispatcher.Invoke(Sub()
                                  LastMessage.Text = DlgData("Сообщение")
                              End Sub)
            Dispatcher.Invoke(Sub()
                                  A_ShowUI(Me, 0.5, -1)
                              End Sub)
        Catch ex As Exception
            Console.WriteConsole("Ошибка 26: Загрузка диалога не удалась. Причина - " & ex.ToString, 1, 0)
            Dispatcher.Invoke(Sub()
                                  GlobalMessageEl.ShowMessage("Ошибка 26: Загрузка диалога не удалась.", "Ошибка FS Visio", 1, 0, "", 0)
                              End Sub)
        End Try

    End Sub

    Private Sub Ab_Dialogue_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        MyBorder.Stroke = New SolidColorBrush(Color.FromRgb(0, 114, 139))
    End Sub

    Private Sub Ab_Dialogue_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        MyBorder.Stroke = New SolidColorBrush(Color.FromRgb(41, 8, 8))
    End Sub
End Class
