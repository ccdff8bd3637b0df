Imports System.Windows

Partial Public Class Top_FilterEl
    ''' <summary>
    ''' Событие возникающее в результате выбора элемента фильтра
    ''' </summary>
    Public Event SelectedSort()
    Dim IsRestructable As Boolean = False 'Триггер, определяющий начаты ли процессы добавления изменения фильтров
    Dim NonReloadFlag As Boolean = False 'Триггер, определяющий запрещено ли изменять фильтр на неадекватный
    ''' <summary>
    ''' Процедура запускается при старте проекта
    ''' </summary>
    Sub New()
        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Zero marks an unchosen section or subsection. The panel shows only when both are non-zero.
    ''' </summary>
    Public Sub Init(ByVal Razdel As Byte, ByVal Podrazdel As Byte)

        Try
            If Razdel = 0 Or Podrazdel = 0 Then
                ' Dispatcher.Invoke runs on the UI thread and waits, so Init may be called from a
                ' worker thread.
                Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Collapsed)
            Else
                Me.Dispatcher.Invoke(Sub() Me.Visibility = Visibility.Visible)
                ' The key joins both numbers, e.g. section 7 and subsection 2 give "7.2".
                Select Case CStr(Razdel) + "." + CStr(Podrazdel)
                    Case "7.2"
                    Case Else

                End Select
            End If
        Catch ex As Exception
            ' Only the message goes through the dispatcher. The log line is written on the calling
            ' thread.
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 52: Инициализация сортировщика не удалась. Причина - " + ex.Message, "Поиск FS Visio", 1, 0, "", 0))
            ModFS.Console.WriteConsole("Ошибка 52: Инициализация сортировщика не удалась. Причина - " + ex.Message, 1, 0)
        End Try
    End Sub
End Class
