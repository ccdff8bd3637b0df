' Shows and edits one text material (a joke) held in MDClass. Init fills the title, text, author,
' date, rating and genre from MDClass.Data on a thread-pool thread, sending each control update
' through the Dispatcher, while InitEmpty prepares a blank form for a new entry. SetEditor
' switches the child controls between viewing and editing. Before saving, CheckData scores how
' complete the form is against the configured priority, asks the server whether the same text
' already exists, and returns the fields as a dictionary, or Nothing when saving must stop. The
' same server check runs when the text box loses focus, and rating changes are written back into
' MDClass.Data and copied to the preview element.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class R2P3_Full
    ''' <summary>
    ''' Shared state for the whole form: it must be assigned before InitEmpty, Init, CheckData or
    ''' any handler runs, since each of them reads it without a null check.
    ''' </summary>
    Public Property MDClass As MaterialDirector
    Public Sub New()

        ' Этот вызов является обязательным.
        InitializeComponent()

        ' Each font size set in the markup is passed through getVSize once, right after the visual
        ' tree is built.
        Title.FontSize = getVSize(Title.FontSize)
        tb1.FontSize = getVSize(tb1.FontSize)
        tb2.FontSize = getVSize(tb2.FontSize)
        Genre.FontSize = getVSize(Genre.FontSize)

        ' Добавьте все инициализирующие действия после вызова InitializeComponent().

    End Sub
    ''' <summary>
    ''' Sets up a blank form for a new material: MDClass gets a reference to NameExistBlock, the
    ''' title shows a placeholder number, the rating is hidden and the genre selector starts with no
    ''' genre chosen.
    ''' </summary>
    Public Sub InitEmpty()
        MDClass.NameExistBlock = NameExistBlock
        Title.Text = "Жанр № ---"
        RateView.Visibility = Visibility.Collapsed
        Genre.Init("", MDClass.Razdel, MDClass.Podrazdel)
    End Sub
    Public Sub Init()
        ' All the work runs on a pool thread, and every control access goes through
        ' Dispatcher.Invoke. Reading MDClass.Data off the UI thread assumes nothing else changes
        ' it meanwhile.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             Me.Dispatcher.Invoke(Sub() GlobalRPM.UpdatePath())
                                             ' Only materials with a "Рейтинг" entry show the
                                             ' rating. Such a material must also have
                                             ' "Проголосовало" and "Рейтинг свой", and the last
                                             ' must convert to a value from 0 to 255, or CByte
                                             ' throws and the catch below reports error 155.
                                             If MDClass.Data.ContainsKey("Рейтинг") Then
                                                 RateView.MaterialID = MDClass.MaterialID
                                                 Me.Dispatcher.Invoke(Sub()
                                                                          RateView.Init(CInt(MDClass.Data("Рейтинг")), CInt(MDClass.Data("Проголосовало")), CByte(MDClass.Data("Рейтинг свой")))
                                                                      End Sub)
                                             Else
                                                 Me.Dispatcher.Invoke(Sub()
                                                                          RateView.Visibility = Visibility.Collapsed
                                                                      End Sub)
                                             End If
                                             Me.Dispatcher.Invoke(Sub()
                                                                      Title.Text = MDClass.Data("Тематика") & " № " & CStr(MDClass.MaterialID)
                                                                      Descr.Text = MDClass.Data("Текст")
                                                                      Autor.Text = MDClass.Data("Автор")
                                                                      ' "Дата изменения" holds an OLE Automation date as a
                                                                      ' number parsed with ICult. It is shown as day, full
                                                                      ' month name and year, and the month name follows
                                                                      ' the current culture.
                                                                      DateAdded.Text = DateTime.FromOADate(Double.Parse(MDClass.Data("Дата изменения"), ICult)).ToString("dd MMMM yyyy")
                                                                  End Sub)
                                             ' An empty author hides the panel.
                                             Me.Dispatcher.Invoke(Sub()
                                                                      AutorPanel.Visibility = If(MDClass.Data("Автор") = "", Visibility.Collapsed, Visibility.Visible)
                                                                  End Sub)
                                             Me.Dispatcher.Invoke(Sub()
                                                                      Genre.Init(MDClass.Data("Тематика"), MDClass.Razdel, MDClass.Podrazdel)
                                                                  End Sub)
                                             ' Called only after all the controls above are
                                             ' filled, and still on the pool thread.
                                             BufferTCPFiles.ResetFilesPriority()
                                         Catch ex As Exception
                                             ' The console log gets the full exception text with
                                             ' its stack trace, while the user message shows only
                                             ' ex.Message.
                                             Console.WriteConsole("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.ToString(), 1, 0)
                                             Me.Dispatcher.Invoke(Sub()
                                                                      GlobalMessageEl.ShowMessage("Ошибка 155: Показ содержания материала в подразделе '" & getNameRorPR(GlobalRPM.Razdel, GlobalRPM.Podrazdel) & "' завершилось с ошибкой. Причина - " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
                                                                  End Sub)
                                         End Try
                                     End Sub)
    End Sub

    ''' <summary>
    ''' Turning editing on shows the author and genre panels so they can be filled in. Turning it
    ''' off hides only the author panel and only when its text is empty, so the genre panel stays as
    ''' it was.
    ''' </summary>
    Public Sub SetEditor(StatusEditor As Boolean)
        If StatusEditor Then
            AutorPanel.Visibility = Visibility.Visible
            GenrePanel.Visibility = Visibility.Visible
        Else
            If String.IsNullOrEmpty(Autor.tData.Text) Then
                AutorPanel.Visibility = Visibility.Collapsed
            End If
        End If
        Descr.Editor = StatusEditor
        Autor.Editor = StatusEditor
        Genre.Editor = StatusEditor
    End Sub
    ''' <summary>
    ''' Builds the list of missing fields used in the save warning. Every item after the first
    ''' starts with a line break, so the message puts each problem on its own line.
    ''' </summary>
    Public Function CheckErrorsOnData() As String
        Dim Error_Text As String = ""
        If Descr.Text = Descr.DefaultText Or String.IsNullOrEmpty(Descr.Text) Then
            Error_Text = "Не указан текст шутки"
        End If
        If String.IsNullOrEmpty(Genre.TextData) Then
            Error_Text &= vbCrLf & "Не выбрано ни одного жанра материала"
        End If
        If Autor.Text = Autor.DefaultText Or String.IsNullOrEmpty(Autor.Text) Then
            Error_Text &= vbCrLf & "Не указан автор текста"
        End If
        Return Error_Text
    End Function


    ''' <summary>
    ''' Completeness score: a missing text gives 0 at once, a missing genre costs 45 and a missing
    ''' author costs 10. With text but no genre and no author the result is 100 − 45 − 10 = 45,
    ''' which is the lowest non-zero value, so the Byte never goes below zero.
    ''' </summary>
    Public Function GetPercentData() As Byte
        Dim Procent_Readines As Byte = 100
        If Descr.Text = Descr.DefaultText Or String.IsNullOrEmpty(Descr.Text) Then
            Return 0
        Else
            If String.IsNullOrEmpty(Genre.TextData) Then
                Procent_Readines -= 45
            End If
            If Autor.Text = Autor.DefaultText Or String.IsNullOrEmpty(Autor.Text) Then
                Procent_Readines -= 10
            End If
            Return Procent_Readines
        End If
    End Function
    Public Function CheckData() As ConcurrentDictionary(Of String, String)
        Dim Procent_Readines As Byte
        ' The score reads controls, so it is computed on the UI thread and copied into the local
        ' variable.
        Me.Dispatcher.Invoke(Sub() Procent_Readines = GetPercentData())
        ' Saving needs a score at least equal to the edit panel priority. For example, text and
        ' author filled but no genre gives 55, which is rejected when the priority is 60.
        If Procent_Readines < MDClass.CommonElFull.EditPanelParams.Priority Then
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Для такого приоритета проверки необходимо указать больше информации о материале:" & CheckErrorsOnData() & vbCrLf & vbCrLf & "Текущий процент заполнения данными - " & CStr(Procent_Readines), "Сохранение материала", 2, 0, "", 0))
            Return Nothing
        End If
        Dim Descr As String = ""
        Me.Dispatcher.Invoke(Sub() Descr = Me.Descr.Text)
        ' Even with a low priority, an empty text always blocks saving, and the warning block
        ' shows why.
        If String.IsNullOrEmpty(Descr) Then
            Me.Dispatcher.Invoke(Sub()
                                     NameExistBlock.Visibility = Visibility.Visible
                                 End Sub)
            Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Укажите текст шутки!")
            Console.WriteConsole("Не указан текст материала. Сохранение невозможно.", 0, 0)
            Return Nothing
        End If
        Dim CheckName As Boolean
        ' The server check runs only when the text is not empty, is not the default placeholder
        ' and differs from Descr.tData.Text.
        Me.Dispatcher.Invoke(Sub() CheckName = Not String.IsNullOrEmpty(Me.Descr.Text) AndAlso Not Me.Descr.Text = Me.Descr.DefaultText AndAlso Not Me.Descr.Text = Me.Descr.tData.Text)
        If CheckName Then
            ' Code 1 means the text already exists and code 2 means the check failed. Either one
            ' stops the save, and any other code lets it continue to build the data.
            Select Case GetStatusExistDataOfMaterial(Me.Dispatcher, MDClass.Razdel, MDClass.Podrazdel, Descr, "Текст")
                Case 1 '- материал существует
                    Me.Dispatcher.Invoke(Sub()
                                             NameExistBlock.Visibility = Visibility.Visible
                                         End Sub)
                    Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Материал с таким содержанием уже существует!")
                    Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Материал с таким содержанием уже существует. Вы можете добавить его в избранное, найдя его в поиске", "Редактор материала", 2, 0, "", 0))
                    Console.WriteConsole("Материал с таким содержанием существует на сервере. Сохранение невозможно.", 0, 0)
                    Return Nothing
                Case 2 ' - ошибка проверки существования материала на сервере.
                    Me.Dispatcher.Invoke(Sub()
                                             NameExistBlock.Visibility = Visibility.Visible
                                         End Sub)
                    Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Ошибка сверки содержания материала на сервере")
                    Console.WriteConsole("Ошибка сверки содержания материала на сервере", 1, 0)
                    Return Nothing
            End Select
        End If
        ' The returned fields are the text, author, genre string and score, plus a fixed "false"
        ' under "Проверка имени". All are read on the UI thread in one call.
        Dim Data As New ConcurrentDictionary(Of String, String)
        Me.Dispatcher.Invoke(Sub()
                                 Data.TryAdd("Текст", Me.Descr.Text)
                                 Data.TryAdd("Автор", Me.Autor.Text)
                                 Data.TryAdd("Тематика", Me.Genre.TextData)
                                 Data.TryAdd("Процент заполнения", GetPercentData.ToString)
                                 Data.TryAdd("Проверка имени", "false")
                             End Sub)
        Return Data
    End Function

    Private Sub CopyText_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Title.MouseRightButtonDown

        Try
            ' Copies the text of whichever TextBlock raised the event, so the handler works for
            ' any TextBlock it is attached to. The tooltip opens at the mouse as confirmation and
            ' closes by itself because StaysOpen is False.
            Clipboard.SetDataObject(DirectCast(sender, TextBlock).Text)
            Dim TT As New ToolTip With {.IsOpen = True, .Content = "Текст скопирован в буфер обмена!", .Placement = System.Windows.Controls.Primitives.PlacementMode.Mouse, .StaysOpen = False}
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " & ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

#Region "События на изменения"

    Private Sub Name_LostFocus(sender As Object, e As RoutedEventArgs) Handles Descr.LostFocus
        ' In editor mode, a changed, non-empty, non-default text is checked against the server in
        ' the background. The text is copied first because the pool thread must not read the
        ' control.
        If MDClass.StatusEditor And (Not String.IsNullOrEmpty(Descr.Text) AndAlso Not Descr.Text = Descr.DefaultText AndAlso Not Descr.Text = Descr.tData.Text.Trim) Then
            Dim TextMaterial As String = Descr.Text
            ThreadPool.QueueUserWorkItem(Sub()
                                             Select Case GetStatusExistDataOfMaterial(Me.Dispatcher, MDClass.Razdel, MDClass.Podrazdel, TextMaterial, "Текст")
                                                 Case 0 'материал из текущего сохранять можно
                                                     Me.Dispatcher.Invoke(Sub()
                                                                              NameExistBlock.Visibility = Visibility.Collapsed
                                                                          End Sub)
                                                 Case 1 '- материал существует
                                                     Me.Dispatcher.Invoke(Sub()
                                                                              NameExistBlock.Visibility = Visibility.Visible
                                                                          End Sub)
                                                     Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Материал с таким содержимым уже существует!")
                                                 ' Any code other than 0 or 1 is treated as a failed
                                                 ' server check.
                                                 Case Else ' - ошибка проверки существования материала на сервере.
                                                     Me.Dispatcher.Invoke(Sub()
                                                                              NameExistBlock.Visibility = Visibility.Visible
                                                                          End Sub)
                                                     Me.Dispatcher.Invoke(Sub() NameExistBlock.ToolTip = "Ошибка сверки содержимого материала на сервере")
                                             End Select
                                         End Sub)
        Else
            ' If there is nothing to check, any earlier duplicate warning is cleared.
            Me.Dispatcher.Invoke(Sub()
                                     NameExistBlock.Visibility = Visibility.Collapsed
                                 End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Stores the new rating values as strings in MDClass.Data, in the same form Init reads them,
    ''' so the material shows the same rating when it is opened again. If a preview element exists,
    ''' its rating view is updated too, and that element must be an R2P3_Prew or the cast throws.
    ''' </summary>
    Private Sub RateView_SetRating(RatingAll As Integer, CountVotes As Integer, RatingOwn As Byte) Handles RateView.SetRating
        MDClass.Data("Рейтинг") = RatingAll.ToString
        MDClass.Data("Проголосовало") = CountVotes.ToString
        MDClass.Data("Рейтинг свой") = RatingOwn.ToString
        If Not MDClass.PrewEl Is Nothing Then
            Me.Dispatcher.Invoke(Sub()
                                     DirectCast(MDClass.PrewEl, R2P3_Prew).RateView.Init(RatingAll, CountVotes, RatingOwn)
                                 End Sub)
        End If
    End Sub
#End Region

End Class
