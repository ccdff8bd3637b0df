Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.ThreadPool
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Inheriting Grid gives the class a Dispatcher bound to the UI thread that created it, which
''' WriteConsole and the command methods use to reach WPF objects from pool threads.
''' </summary>
Public Class ConsoleControl
    Inherits Grid

    ''' <summary>
    ''' Shown as the console window's title each time it opens.
    ''' </summary>
    Public Const ConsoleVersion = "FS Console v0.80"
    ''' <summary>
    ''' Recreated on every open by ShowOrClose; all the handlers below reach the current window
    ''' through this field.
    ''' </summary>
    Private ConsoleWindow As ConsoleWindow
    ''' <summary>
    ''' Outlives the windows: created once, inserted into each new window's stack panel and removed
    ''' again on Closing, so text written while the console is closed is still there when it
    ''' reopens.
    ''' </summary>
    Private ConsoleText As RichTextBox
    Private ConsoleFlow As FlowDocument
    ''' <summary>
    ''' The single paragraph that receives every output line as a Run; WriteConsole trims it at 500
    ''' runs.
    ''' </summary>
    Private ConsoleParagraph As Paragraph
    ''' <summary>
    ''' True while a console window is open; set before ShowDialog blocks and cleared in
    ''' Console_Closing, it decides whether ShowOrClose opens or closes.
    ''' </summary>
    Private ConsoleFSStatus As Boolean = False
    ''' <summary>
    ''' Command catalogue keyed by command word; this class only reads it, for suggestions, hints
    ''' and the privilege check in RunAction.
    ''' </summary>
    Public Actions As Concurrent.ConcurrentDictionary(Of String, ActionOne)
    ''' <summary>
    ''' Index of the highlighted suggestion in ConsoleFastComands, -1 when none; TextChanged resets
    ''' it whenever the list is rebuilt.
    ''' </summary>
    Private nowSelectFastComand As Short
    ''' <summary>
    ''' Command word of the highlighted suggestion, empty when none; Enter and Space put it into the
    ''' input box.
    ''' </summary>
    Private nowSelectFastComandText As String
    ''' <summary>
    ''' Up to ten past command lines; being a set, it ignores a line that is already stored.
    ''' </summary>
    Private lastComandText As New HashSet(Of String)
    ''' <summary>
    ''' Position while browsing the history with Up/Down; -1 after each command means browsing
    ''' starts fresh, with Up going to the last position and Down to the first.
    ''' </summary>
    Private lastComandIndex As Integer = -1
    ''' <summary>
    ''' Set by a command that waits for a typed answer; while True, RunAction hands the next line to
    ''' that command instead of running it.
    ''' </summary>
    Private ConsoleWaitStatus As Boolean = False
    ''' <summary>
    ''' First word of the answer line, or empty when closing the console cancels the wait.
    ''' </summary>
    Private ConsoleWaitAction As String
    ''' <summary>
    ''' Signalled by RunAction or ShowOrClose to wake the pool thread blocked in create_upd.
    ''' </summary>
    Private WaitTrigger As New AutoResetEvent(False)
    Private SendID As String
    Private WaitLoadTrigger As New AutoResetEvent(False)
    Private LogWriter As StreamWriter

    Public Sub New()
        ' Undo is off because the box only ever receives appended runs; read-only keeps the user
        ' from editing the output.
        ConsoleText = New RichTextBox With {.VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .FontFamily = New FontFamily("Courier New"), .Background = Brushes.Black, .Foreground = Brushes.White, .IsUndoEnabled = False, .UndoLimit = 0, .Opacity = 0.8, .IsReadOnly = True}
        ConsoleParagraph = New Paragraph
        ConsoleFlow = New FlowDocument()
        ConsoleText.Document = ConsoleFlow
        ' Rotates the log: the old backup must go first because renaming onto an existing
        ' SessionLog.old would fail; the current file then becomes the backup and a fresh
        ' SessionLog is created below.
        If FileIO.FileSystem.FileExists(PathOfTempFiles & "System/SessionLog.old") Then FileIO.FileSystem.DeleteFile(PathOfTempFiles & "System/SessionLog.old")
        If FileIO.FileSystem.FileExists(PathOfTempFiles & "System/SessionLog") Then FileIO.FileSystem.RenameFile(PathOfTempFiles & "System/SessionLog", "SessionLog.old")
        Actions = New Concurrent.ConcurrentDictionary(Of String, ActionOne)
        ' AutoFlush keeps the file on disk current after every line. create_log and upload_log
        ' read this file while the writer still holds it open, through a stream that shares read
        ' and write.
        LogWriter = New StreamWriter(PathOfTempFiles & "System/SessionLog") With {.AutoFlush = True}
    End Sub

    ''' <summary>
    ''' Toggles the console. Opening blocks the calling thread in ShowDialog until the window
    ''' closes, so while the console is open the Else branch is reached from code running inside
    ''' that modal loop, such as the Oem3 key handler.
    ''' </summary>
    Public Sub ShowOrClose()
        If Not ConsoleFSStatus Then
            ConsoleWindow = New ConsoleWindow
            ConsoleText.Width = getVSize(460D)
            ConsoleText.Height = getVSize(225D)
            ConsoleText.FontSize = getVSize(14D)
            If FileIO.FileSystem.FileExists(PathOfTempFiles & "Sounds/ConsoleOpen.mp3") Then ConsoleWindow.ConsoleMsx.Source = New Uri(PathOfTempFiles & "Sounds/ConsoleOpen.mp3", UriKind.Absolute)
            ConsoleWindow.ConsoleTitle.Content = ConsoleVersion
            ' Index 1 places the output after the stack panel's first child; this works only
            ' because Console_Closing detaches ConsoleText from the previous window, as a WPF
            ' element can have just one parent.
            ConsoleWindow.ConsoleStackPanel.Children.Insert(1, ConsoleText)
            ConsoleWindow.ConsoleWriteIn.Focus()
            ' Handlers are attached to each new window instance, so they are added once per open
            ' rather than piling up on one object.
            AddHandler ConsoleWindow.KeyDown, AddressOf Console_KeyDown
            AddHandler ConsoleWindow.Closing, AddressOf Console_Closing
            AddHandler ConsoleWindow.ConsoleWriteIn.PreviewKeyDown, AddressOf ConsoleWriteIn_KeyDown
            AddHandler ConsoleWindow.ConsoleWriteIn.TextChanged, AddressOf ConsoleWriteIn_TextChanged
            ' Set before ShowDialog, which does not return until the window is closed.
            ConsoleFSStatus = True
            ConsoleWindow.Owner = My.Application.MainWindow
            ConsoleWindow.ShowDialog()
        Else
            ' Releases a command still waiting for an answer with an empty reply, which create_upd
            ' treats as unrecognised, so the next line typed after reopening is run as a command
            ' rather than taken as that answer.
            If ConsoleWaitStatus Then
                ConsoleWaitStatus = Not ConsoleWaitStatus
                ConsoleWaitAction = ""
                WaitTrigger.Set()
            End If
            ConsoleWindow.Close()
        End If
    End Sub

    ''' <summary>
    ''' Handles the input box's keys before the TextBox does: Enter submits, Space completes a
    ''' highlighted suggestion, Left/Right move through suggestions and Up/Down through history.
    ''' Setting Text here fires ConsoleWriteIn_TextChanged at once, which rebuilds the suggestion
    ''' row and resets the highlight.
    ''' </summary>
    Private Sub ConsoleWriteIn_KeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Enter Then
            ' A highlighted suggestion replaces whatever was typed, so Enter on a highlight runs
            ' that exact command word.
            If nowSelectFastComandText <> "" Then
                ConsoleWindow.ConsoleWriteIn.Text = nowSelectFastComandText
                nowSelectFastComandText = ""
            End If
            If ConsoleWindow.ConsoleWriteIn.Text <> "" Then
                If FileIO.FileSystem.FileExists(PathOfTempFiles & "Sounds/ConsoleSend.mp3") Then ConsoleWindow.ConsoleMsx.Source = New Uri(PathOfTempFiles & "Sounds/ConsoleSend.mp3", UriKind.Absolute)
                ' The raw line is echoed in style 2 (Bisque) while the trimmed line is run;
                ' RunAction queues the work and returns immediately, so the box is cleared before
                ' the command finishes.
                WriteConsole(ConsoleWindow.ConsoleWriteIn.Text, 2)
                RunAction(ConsoleWindow.ConsoleWriteIn.Text.Trim)
                ConsoleWindow.ConsoleWriteIn.Text = ""
                ConsoleWindow.ConsoleFastComands.Children.Clear()
                ConsoleWindow.ConsoleWriteIn.Focus()
            End If
        End If
        If e.Key = Key.Space Then
            ' Space accepts the suggestion instead of inserting a blank, and marking it handled
            ' stops the space itself. The next Space, with no highlight left, types a space
            ' normally, which then brings up the first parameter hint.
            If nowSelectFastComandText <> "" Then
                ConsoleWindow.ConsoleWriteIn.Text = nowSelectFastComandText
                ConsoleWindow.ConsoleWriteIn.CaretIndex = ConsoleWindow.ConsoleWriteIn.Text.Length
                nowSelectFastComandText = ""
                e.Handled = True
            End If
        End If
        If e.Key = Key.Left Then
            If ConsoleWindow.ConsoleFastComands.Children.Count > 0 Then
                ' Left moves the highlight one block back and stops at index 0; with nothing
                ' highlighted (-1) it does nothing.
                If Not (nowSelectFastComand - 1) < 0 Then
                    nowSelectFastComand -= 1
                    If Not (nowSelectFastComand + 1) > ConsoleWindow.ConsoleFastComands.Children.Count - 1 Then
                        CType(ConsoleWindow.ConsoleFastComands.Children(nowSelectFastComand + 1), TextBlock).Background = Nothing
                    End If
                    CType(ConsoleWindow.ConsoleFastComands.Children(nowSelectFastComand), TextBlock).Background = Brushes.DarkGray
                    ' The Tag holds the bare command word; Text carries the surrounding brackets.
                    nowSelectFastComandText = CType(ConsoleWindow.ConsoleFastComands.Children(nowSelectFastComand), TextBlock).Tag.ToString
                End If
            End If
        End If
        If e.Key = Key.Up Then
            ' Up walks backwards and wraps: with 3 entries and index -1 it shows position 2, then
            ' 1, then 0, then 2 again. The caret goes to the end so typing continues the recalled
            ' line.
            If lastComandText.Count > 0 Then
                If lastComandIndex > 0 Then
                    lastComandIndex -= 1
                    ConsoleWindow.ConsoleWriteIn.Text = lastComandText(lastComandIndex)
                    ConsoleWindow.ConsoleWriteIn.SelectionStart = lastComandText(lastComandIndex).Length
                Else
                    ConsoleWindow.ConsoleWriteIn.Text = lastComandText(lastComandText.Count - 1)
                    lastComandIndex = lastComandText.Count - 1
                    ConsoleWindow.ConsoleWriteIn.SelectionStart = lastComandText(lastComandIndex).Length
                End If
            End If
        End If
        If e.Key = Key.Right Then
            If ConsoleWindow.ConsoleFastComands.Children.Count > 0 Then
                ' Right starts at index 0 from the -1 reset and stops at the last block; with 3
                ' suggestions it moves 0, 1, 2 and ignores further presses.
                If Not (nowSelectFastComand + 1) > ConsoleWindow.ConsoleFastComands.Children.Count - 1 Then
                    nowSelectFastComand += 1
                    If Not (nowSelectFastComand - 1) < 0 Then
                        CType(ConsoleWindow.ConsoleFastComands.Children(nowSelectFastComand - 1), TextBlock).Background = Nothing
                    End If
                    CType(ConsoleWindow.ConsoleFastComands.Children(nowSelectFastComand), TextBlock).Background = Brushes.DarkGray
                    nowSelectFastComandText = CType(ConsoleWindow.ConsoleFastComands.Children(nowSelectFastComand), TextBlock).Tag.ToString
                End If
            End If
        End If
        If e.Key = Key.Down Then
            ' Down walks forwards and wraps to 0; from the -1 reset it starts at position 0, the
            ' opposite end from Up.
            If lastComandText.Count > 0 Then
                If lastComandIndex + 1 < lastComandText.Count Then
                    lastComandIndex += 1
                    ConsoleWindow.ConsoleWriteIn.Text = lastComandText(lastComandIndex)
                    ConsoleWindow.ConsoleWriteIn.SelectionStart = lastComandText(lastComandIndex).Length
                Else
                    lastComandIndex = 0
                    ConsoleWindow.ConsoleWriteIn.Text = lastComandText(0)
                    ConsoleWindow.ConsoleWriteIn.SelectionStart = lastComandText(0).Length
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the suggestion row and the hint line on every edit; the hint is cleared first so no
    ''' stale one survives an edit that produces no new hint.
    ''' </summary>
    Private Sub ConsoleWriteIn_TextChanged(sender As Object, e As TextChangedEventArgs)
        ConsoleWindow.ConsoleDownDescr.Text = ""
        If ConsoleWindow.ConsoleWriteIn.Text <> "" Then
            ConsoleWindow.ConsoleFastComands.Children.Clear()
            Dim Counter As Byte = 0
            nowSelectFastComand = -1
            nowSelectFastComandText = ""
            ' Prefix matches are listed only while the typed text is not already a complete
            ' command word, and only for entries whose Privilegies do not exceed the user's level;
            ' matching uses the lower-cased input and follows the dictionary's enumeration order.
            For Each ConsoleAction In Actions
                If ConsoleAction.Key.StartsWith(ConsoleWindow.ConsoleWriteIn.Text.ToLower) AndAlso Not Actions.ContainsKey(ConsoleWindow.ConsoleWriteIn.Text.ToLower) Then
                    If Not ConsoleAction.Value.Privilegies > UserClient.myPrivilegies Then
                        Counter += 1
                        Dim FastComand As New TextBlock With {.Text = " [" & ConsoleAction.Key & "] ", .Foreground = Brushes.White, .Tag = ConsoleAction.Key, .FontSize = getVSize(12D), .ToolTip = ConsoleAction.Value.Descr}
                        ConsoleWindow.ConsoleFastComands.Children.Add(FastComand)
                        AddHandler FastComand.MouseLeftButtonDown, AddressOf ConsoleFastWriteComand
                    End If
                    ' Counter counts only added blocks and the check runs after each prefix match,
                    ' so at most 11 suggestions are shown.
                    If Counter >= 11 Then Exit For
                End If
            Next
            ' Split with no arguments breaks on whitespace and keeps empty pieces, so a trailing
            ' space already counts as a new word: 'web.ping ' gives 2 pieces and shows Param1,
            ' while 'web.ping' alone gives 1 and shows Descr. Two spaces in a row add an extra
            ' empty piece.
            Dim x = ConsoleWindow.ConsoleWriteIn.Text.ToLower.Split
            ' Hints need the first word to be an exact key; otherwise the 'not found' line appears
            ' only when no suggestion matched either.
            If Actions.ContainsKey(x(0)) Then
                Select Case x.Count
                    Case Is < 2
                        ConsoleWindow.ConsoleDownDescr.Text = Actions(x(0)).Descr
                    Case 2
                        If String.IsNullOrEmpty(Actions(x(0)).Param1) Then
                            ConsoleWindow.ConsoleDownDescr.Text = "У этой команды нет доступных параметров"
                        Else
                            ConsoleWindow.ConsoleDownDescr.Text = "1. " & Actions(x(0)).Param1
                        End If
                    Case 3
                        If String.IsNullOrEmpty(Actions(x(0)).Param2) Then
                            ConsoleWindow.ConsoleDownDescr.Text = "У этой команды нет 2 параметра, вы ввели лишний"
                        Else
                            ConsoleWindow.ConsoleDownDescr.Text = "2. " & Actions(x(0)).Param2
                        End If
                    Case 4
                        If String.IsNullOrEmpty(Actions(x(0)).Param3) Then
                            ConsoleWindow.ConsoleDownDescr.Text = "У этой команды нет 3 параметра, вы ввели лишний"
                        Else
                            ConsoleWindow.ConsoleDownDescr.Text = "3. " & Actions(x(0)).Param3
                        End If
                    Case 5
                        If String.IsNullOrEmpty(Actions(x(0)).Param4) Then
                            ConsoleWindow.ConsoleDownDescr.Text = "У этой команды нет 4 параметра, вы ввели лишний"
                        Else
                            ConsoleWindow.ConsoleDownDescr.Text = "4. " & Actions(x(0)).Param4
                        End If
                    Case Is > 5
                        ConsoleWindow.ConsoleDownDescr.Text = "Вы ввели слишком много параметров в команде!"
                End Select
            Else
                If ConsoleWindow.ConsoleFastComands.Children.Count = 0 Then
                    ConsoleWindow.ConsoleDownDescr.Text = "Вводимая команда не найдена..."
                End If
            End If
        Else
            ConsoleWindow.ConsoleFastComands.Children.Clear()
        End If
    End Sub

    Private Sub Console_KeyDown(sender As Object, e As KeyEventArgs)
        ' Key.Oem3, the backtick/tilde key on a US layout, closes the open console through the
        ' same toggle.
        If e.Key = Key.Oem3 Then ShowOrClose()
    End Sub

    Private Sub Console_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Detaching ConsoleText here lets the next ShowOrClose insert it into a new window;
        ' clearing the flag makes that next call open rather than close.
        ConsoleWindow.ConsoleStackPanel.Children.Remove(ConsoleText)
        ConsoleFSStatus = False
    End Sub

    Private Sub ConsoleFastClearComand(sender As Object, e As RoutedEventArgs)
        ConsoleWindow.ConsoleFastComands.Children.Clear()
    End Sub

    ''' <summary>
    ''' Clicking a suggestion copies its Tag, the bare command word, into the input with the caret
    ''' at the end, then empties the row.
    ''' </summary>
    Private Sub ConsoleFastWriteComand(sender As Object, e As RoutedEventArgs)
        Dim this = CType(sender, TextBlock)
        ConsoleWindow.ConsoleWriteIn.Text = this.Tag.ToString
        ConsoleWindow.ConsoleWriteIn.CaretIndex = ConsoleWindow.ConsoleWriteIn.Text.Length
        ConsoleWindow.ConsoleFastComands.Children.Clear()
    End Sub

    ''' <summary>
    ''' Appends one line to the session log and to the on-screen paragraph. The file write happens
    ''' on the caller's thread, while the UI part runs through Dispatcher.Invoke, which blocks the
    ''' caller until the line is added, so lines from one command appear in call order. Type picks a
    ''' colour (2 Bisque, 3 Aquamarine, MsgType.Error LightCoral; others keep the box's white
    ''' foreground) and a non-zero Size overrides the font size through getVSize.
    ''' </summary>
    Public Sub WriteConsole(TextMsg As String, Optional Type As Byte = 0, Optional Size As Byte = 0)
        Try
            LogWriter.WriteLine(TextMsg)
        Catch ex As Exception
            Dispatcher.Invoke(Sub()
                                  ConsoleParagraph.Inlines.Add(New Run("Ошибка 90: Невозможно записать данные в лог" & vbCrLf))
                                  ConsoleParagraph.Inlines.LastInline.Foreground = Brushes.LightCoral
                              End Sub)
        End Try
        Dispatcher.Invoke(Sub()
                              ConsoleParagraph.Inlines.Add(New Run(TextMsg & vbCrLf))
                              ' Drops the oldest run each time the count exceeds 500 after an add,
                              ' keeping the paragraph from growing without bound.
                              If ConsoleParagraph.Inlines.Count > 500 Then ConsoleParagraph.Inlines.Remove(ConsoleParagraph.Inlines.First)
                              If Size > 0 Then ConsoleParagraph.Inlines.LastInline.FontSize = getVSize(Size)
                              If Type = MsgType.Error Then ConsoleParagraph.Inlines.LastInline.Foreground = Brushes.LightCoral
                              If Type = 2 Then ConsoleParagraph.Inlines.LastInline.Foreground = Brushes.Bisque
                              If Type = 3 Then ConsoleParagraph.Inlines.LastInline.Foreground = Brushes.Aquamarine
                              ConsoleFlow.Blocks.Add(ConsoleParagraph)
                              ConsoleText.ScrollToEnd()
                          End Sub)
    End Sub

    ''' <summary>
    ''' Runs a command line on a thread-pool thread so commands can block on network queries or on
    ''' the yes/no wait in create_upd without freezing the UI; a command waiting on the UI thread
    ''' could never receive its answer, since the answer is typed there. The line is stored in
    ''' history, then either delivered as the answer to a waiting command or dispatched on its first
    ''' word.
    ''' </summary>
    Public Sub RunAction(Action As String)
        QueueUserWorkItem(Sub()
                              ' Keeps the history at ten: when full, the entry at position 0 is
                              ' removed before the new line is added, and a line already in the
                              ' set is not added again.
                              If lastComandText.Count = 10 Then
                                  lastComandText.Remove(lastComandText(0))
                                  lastComandText.TrimExcess()
                              End If
                              lastComandText.Add(Action)
                              ' Any run resets history browsing to the -1 state.
                              lastComandIndex = -1
                              ' The whole answer line is consumed here; only its first word
                              ' reaches the waiting command, with its case unchanged.
                              If ConsoleWaitStatus Then
                                  ConsoleWaitStatus = Not ConsoleWaitStatus
                                  ConsoleWaitAction = Action.Split.First
                                  WaitTrigger.Set()
                                  Exit Sub
                              End If
                              For Each ConsoleAction In Actions
                                  ' A known command whose Privilegies exceed the user's level gets
                                  ' the same 'not found' message as an unknown word; both levels
                                  ' are compared as integers.
                                  If ConsoleAction.Key = Action.Split.First AndAlso CInt(ConsoleAction.Value.Privilegies) > CInt(UserClient.myPrivilegies) Then
                                      WriteConsole("Команда `" & Split(Action, " ", 2)(0) & "` не найдена", 1)
                                      Exit Sub
                                  End If
                              Next
                              ' Argument forwarding differs by command: Split(Action, " ", 2)(1)
                              ' passes everything after the first space, spaces included, while
                              ' Action.Split()(1) is used only when the line has exactly two
                              ' words, any other count falling back to the no-argument call.
                              ' adm.payment and adm.addcoins get Split(Action, " ", 4), whose
                              ' element 0 is the command word and whose element 3 keeps the rest
                              ' of the line: 'adm.payment 15 100 for the order' yields
                              ' {adm.payment, 15, 100, for the order}.
                              Select Case Action.Split.First
                                  Case "adm.getch"
                                      If Action.Split.Length >= 2 Then adm_getсh(Split(Action, " ", 2)(1)) Else adm_getсh()
                                  Case "adm.getfb"
                                      If Action.Split.Length >= 2 Then adm_getfb(Split(Action, " ", 2)(1)) Else adm_getfb()
                                  Case "adm.getsh"
                                      If Action.Split.Length >= 2 Then adm_getsh(Split(Action, " ", 2)(1)) Else adm_getsh()
                                  Case "adm.payment"
                                      If Action.Split.Length >= 3 Then adm_payment(Split(Action, " ", 4)) Else WriteConsole("Не найден параметр. Укажите код пользователя и количество FS-Coins", 2)
                                  Case "adm.addcoins"
                                      If Action.Split.Length >= 3 Then adm_addcoins(Split(Action, " ", 4)) Else WriteConsole("Не найден параметр. Укажите код пользователя и количество FS-Coins", 2)
                                  Case "amethyst.host"
                                      If Action.Split.Length = 2 Then amethyst_host(Action.Split()(1)) Else amethyst_host()
                                  Case "web.host"
                                      If Action.Split.Length = 2 Then web_host(Action.Split()(1)) Else web_host()
                                  Case "web.host.check"
                                      If Action.Split.Length >= 2 Then web_host_check(Split(Action, " ", 2)(1)) Else web_host_check()
                                  Case "web.ping"
                                      If Action.Split.Length >= 2 Then web_ping(Split(Action, " ", 2)(1)) Else web_ping()
                                  Case "create.upd"
                                      If Action.Split.Length = 2 Then create_upd(Action.Split()(1)) Else create_upd()
                                  Case "create.log"
                                      If Action.Split.Length >= 2 Then create_log(Split(Action, " ", 2)(1)) Else create_log()
                                  Case "upload.upd"
                                      If Action.Split.Length = 2 Then upload_upd(Action.Split()(1)) Else upload_upd()
                                  Case "upload.log"
                                      If Action.Split.Length = 2 Then upload_log(Action.Split()(1)) Else upload_log()
                                  Case "upload.file"
                                      ' upload.file needs at least two words after the command;
                                      ' the rest of the line goes to Upload_File, which splits it
                                      ' into parameters and a path that may hold spaces.
                                      If Action.Split.Length >= 3 Then Upload_File(Split(Action, " ", 2)(1)) Else WriteConsole("Не найден параметр. Укажите параметры и путь к файлу", 2)
                                  Case "set.var"
                                      ' set.var passes the whole split line, so set_var reads the
                                      ' name at index 1 and the value at index 2.
                                      If Action.Split.Length = 3 Then set_var(Action.Split) Else WriteConsole("Не найден параметр. Укажите название переменной и значение", 2)
                                  Case "get.var"
                                      If Action.Split.Length = 2 Then get_var(Action.Split()(1)) Else get_var()
                                  Case "open.window"
                                      If Action.Split.Length = 2 Then open_window(Action.Split()(1)) Else open_window()
                                  Case "srv.get.verupd"
                                      srv_get_verupd()
                                  Case "debug"
                                      debug()
                                  Case "system.privileg"
                                      system_privileg()
                                  Case Else
                                      WriteConsole("Команда `" & Split(Action, " ", 2)(0) & "` не найдена", 1)
                                      Exit Sub
                              End Select
                          End Sub)
    End Sub

    ''' <summary>
    ''' Requests comment history from the server and shows it in GlobalMessageEl; needs an
    ''' authorised user with level 30 or more. Arguments are positional words 'count [mID [Razdel
    ''' [Podrazdel]]]'; count defaults to 100 and each optional key is sent only when given, so '20
    ''' 7' sends Количество=20 and ID=7.
    ''' </summary>
    Public Sub adm_getсh(Optional Action As String = "")
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 30 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        End If
        WriteConsole("Формирование и загрузка списка истории комментариев...")
        Dim Count = "100"
        Dim mID = ""
        Dim Razdel = ""
        Dim Podrazdel = ""
        If Not String.IsNullOrEmpty(Action) Then
            Dim x = Action.Split
            If x.Count > 3 Then Podrazdel = x(3)
            If x.Count > 2 Then Razdel = x(2)
            If x.Count > 1 Then mID = x(1)
            ' Count is not checked here; whatever word was typed first goes to the server as it
            ' is.
            Count = x(0)
        End If
        Try
            Dim SrvTask = New LoadUpdTCP()
            SrvTask.DataQuery.TryAdd("Количество", Count)
            If Not String.IsNullOrEmpty(mID) Then SrvTask.DataQuery.TryAdd("ID", mID)
            If Not String.IsNullOrEmpty(Razdel) Then SrvTask.DataQuery.TryAdd("Раздел", Razdel)
            If Not String.IsNullOrEmpty(Podrazdel) Then SrvTask.DataQuery.TryAdd("Подраздел", Podrazdel)
            ' A refused query is turned into an exception carrying ErrData so the single Catch
            ' below reports it.
            If Not SrvTask.SendQuery("GetHistoryOfComments") Then
                Throw New ArgumentException(SrvTask.ErrData)
            Else
                ' ShowMessage works on UI objects, so it runs on the UI thread; the reply's Данные
                ' field is shown as received.
                Dispatcher.Invoke(Sub()
                                      GlobalMessageEl.ShowMessage(SrvTask.InDataHash("Данные"), "[ Список истории комментариев ]", 1, 0, "", 0)
                                  End Sub)
                WriteConsole("Список получен!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as adm_getсh for search history: level 30, arguments 'count [mID]', count
    ''' defaulting to 100, and any words after the second are ignored.
    ''' </summary>
    Public Sub adm_getsh(Optional Action As String = "")
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 30 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        End If
        WriteConsole("Формирование и загрузка списка истории поиска...")
        Dim Count = "100"
        Dim mID = ""
        If Not String.IsNullOrEmpty(Action) Then
            Dim x = Action.Split
            If x.Count > 1 Then
                Count = x(0)
                mID = x(1)
            Else
                Count = x(0)
            End If
        End If
        Try
            Dim SrvTask = New LoadUpdTCP()
            SrvTask.DataQuery.TryAdd("Количество", Count)
            If Not String.IsNullOrEmpty(mID) Then SrvTask.DataQuery.TryAdd("ID", mID)
            If Not SrvTask.SendQuery("GetHistoryOfSearch") Then
                Throw New ArgumentException(SrvTask.ErrData)
            Else
                Dispatcher.Invoke(Sub()
                                      GlobalMessageEl.ShowMessage(SrvTask.InDataHash("Данные"), "[ Список истории поиска ]", 1, 0, "", 0)
                                  End Sub)
                WriteConsole("Список получен!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Feedback history, with a higher bar of level 50 and a default count of 50; otherwise it
    ''' follows adm_getsh.
    ''' </summary>
    Public Sub adm_getfb(Optional Action As String = "")
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 50 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        End If
        WriteConsole("Формирование и загрузка списка истории обратных отзывов...")
        Dim Count = "50"
        Dim mID = ""
        If Not String.IsNullOrEmpty(Action) Then
            Dim x = Action.Split
            If x.Count > 1 Then
                Count = x(0)
                mID = x(1)
            Else
                Count = x(0)
            End If
        End If
        Try
            Dim SrvTask = New LoadUpdTCP()
            SrvTask.DataQuery.TryAdd("Количество", Count)
            If Not String.IsNullOrEmpty(mID) Then SrvTask.DataQuery.TryAdd("ID", mID)
            If Not SrvTask.SendQuery("GetFeedback") Then
                Throw New ArgumentException(SrvTask.ErrData)
            Else
                Dispatcher.Invoke(Sub()
                                      GlobalMessageEl.ShowMessage(SrvTask.InDataHash("Данные"), "[ Список истории обратных отзывов ]", 1, 0, "", 0)
                                  End Sub)
                WriteConsole("Список получен!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to deduct coins from a user; level 50. Action is the whole split line from
    ''' RunAction, so index 1 is the user ID, index 2 the amount and an optional index 3 the
    ''' message. Both numbers are only checked with Integer.TryParse; the original strings, not the
    ''' parsed values, are what get sent.
    ''' </summary>
    Public Sub adm_payment(Action As String())
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 50 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        End If
        Dim mID = Action(1)
        Dim intValue As Integer = 0
        If Not Integer.TryParse(mID, intValue) Then
            WriteConsole("Команда не выполнена. ID пользователя должен быть числом.", 1)
            Exit Sub
        End If
        Dim mCount = Action(2)
        intValue = 0
        If Not Integer.TryParse(mCount, intValue) Then
            WriteConsole("Команда не выполнена. Количество FS-Coins должен быть числом.", 1)
            Exit Sub
        End If
        WriteConsole("Запрос на списание FS-Coins пользователя...")
        Try
            Dim SrvTask = New LoadUpdTCP()
            SrvTask.DataQuery.TryAdd("ID", Action(1))
            SrvTask.DataQuery.TryAdd("Count", Action(2))
            If Action.Length > 3 Then SrvTask.DataQuery.TryAdd("Message", Action(3))
            ' A False result from SendQuery ends the command without any message; only success and
            ' exceptions are reported.
            If SrvTask.SendQuery("SetCoinsOff") Then
                WriteConsole("Запрос выполнен! У пользователя '" & SrvTask.InDataHash("Ник") & "' списано " & Action(2) & " FS-Coins!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of adm_payment that credits coins with the AddCoins query, with the same checks and
    ''' argument layout.
    ''' </summary>
    Public Sub adm_addcoins(Action As String())
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 50 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        End If
        Dim mID = Action(1)
        Dim intValue As Integer = 0
        If Not Integer.TryParse(mID, intValue) Then
            WriteConsole("Команда не выполнена. ID пользователя должен быть числом.", 1)
            Exit Sub
        End If
        Dim mCount = Action(2)
        intValue = 0
        If Not Integer.TryParse(mCount, intValue) Then
            WriteConsole("Команда не выполнена. Количество FS-Coins должен быть числом.", 1)
            Exit Sub
        End If
        WriteConsole("Запрос на пополнение FS-Coins пользователя...")
        Try
            Dim SrvTask = New LoadUpdTCP()
            SrvTask.DataQuery.TryAdd("ID", Action(1))
            SrvTask.DataQuery.TryAdd("Count", Action(2))
            If Action.Length > 3 Then SrvTask.DataQuery.TryAdd("Message", Action(3))
            If SrvTask.SendQuery("AddCoins") Then
                WriteConsole("Запрос выполнен! Пользователю '" & SrvTask.InDataHash("Ник") & "' добавлено " & Action(2) & " FS-Coins!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' With no argument prints the stored server address; otherwise stores a new one. The letters
    ''' l, d and t are shortcuts for fixed addresses, any other text is stored verbatim, and an open
    ''' client connection is closed because it was made to the previous address.
    ''' </summary>
    Public Sub amethyst_host(Optional Action As String = "")
        Try
            If Action = "" Then
                WriteConsole("Текущий адрес сервера - " & Parameters("srv_amethyst").StrValue)
            Else
                If Action.ToLower = "l" Then
                    Action = "127.0.0.1"
                ElseIf Action.ToLower = "d" Then
                    Action = "203.0.113.10"
                ElseIf Action.ToLower = "t" Then
                    Action = "192.168.0.20"
                End If
                SetParameter("srv_amethyst", Action)
                If UserClient.myClient IsNot Nothing AndAlso UserClient.myClient.Connected Then UserClient.myClient.Close()
                WriteConsole("Адрес сервера изменен!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or replaces the srv_upd list, whose entries are separated by '$'. Replacing takes a
    ''' single word, so several hosts are given as 'host1$host2'; the active server, ServerFS, is
    ''' only reported here, not changed.
    ''' </summary>
    Public Sub web_host(Optional Action As String = "")
        Try
            If Action = "" Then
                If String.IsNullOrEmpty(ServerFS) Then
                    WriteConsole("Текущие адреса серверов обновлений:" & vbCrLf &
                                     String.Join(vbCrLf, Parameters("srv_upd").StrValue.Split("$"c)) &
                                     vbCrLf & vbCrLf & "Активного сервера нет.")
                Else
                    WriteConsole("Текущие адреса серверов обновлений:" & vbCrLf &
                                 String.Join(vbCrLf, Parameters("srv_upd").StrValue.Split("$"c)) &
                                 vbCrLf & vbCrLf & "Активный сервер: " & vbCrLf & ServerFS)
                End If
            Else
                SetParameter("srv_upd", Action)
                WriteConsole("Адреса серверов обновлений изменены!")
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    Public Function web_host_check(Optional Action As String = "", Optional Logged As Boolean = True) As String
        Try
            Dim Adr As String() = New String() {}
            Dim withset = False
            If String.IsNullOrEmpty(Action) Then
                Adr = Parameters("srv_upd").StrValue.Split("$"c)
            Else
                Adr = Action.Split.First.Split("$"c)
                If Action.Split.Length = 2 Then
                    If Action.Split()(1).ToLower = "true" Then withset = True
                End If
            End If
            If Adr.Count = 0 Then
                If withset Then
                    If Logged Then WriteConsole("Нет адресов для проверки! Текущий сервер не изменен.", 2)
                Else
                    If Logged Then WriteConsole("Нет адресов для проверки!", 2)
                End If
                Return ""
            End If
            ' Per host: resolve the name, ping its first address with a 2-second timeout, then
            ' fetch WorkStatus.fvi; a host counts as working only if that file is exactly 2 bytes
            ' long. Any exception, such as a failed lookup or a file missing after the download,
            ' skips to the next host.
            For Each li In Adr
                Try
                    Dim ipad = Dns.GetHostEntry(li)
                    If ipad.AddressList.Count > 0 AndAlso My.Computer.Network.Ping(ipad.AddressList(0).ToString, 2000) Then
                        ' Removing the previous copy first keeps an old 2-byte file from vouching
                        ' for this host.
                        If FileIO.FileSystem.FileExists(PathOfTempFiles & "System/WorkStatus.fvi") Then FileIO.FileSystem.DeleteFile(PathOfTempFiles & "System/WorkStatus.fvi")
                        WebDownloaderClient = New WebClient()
                        WebDownloaderClient.Headers.Add("user-agent", WebClientHeader)
                        WebDownloaderClient.DownloadFileAsync(New Uri("http://" & li & "/WorkStatus.fvi"), PathOfTempFiles & "System/WorkStatus.fvi")
                        ' DownloadFileAsync returns at once; this blocks the pool thread on the
                        ' shared event until it is set, after which the client is disposed.
                        WebClientComplitedAutoReset.WaitOne()
                        WebDownloaderClient.Dispose()
                        If FileIO.FileSystem.GetFileInfo(PathOfTempFiles & "System/WorkStatus.fvi").Length = 2 Then
                            If withset Then
                                If Logged Then WriteConsole("Рабочий сервер обновлений изменен! Текущий адрес: http://" & li & "/")
                                ServerFS = "http://" & li & "/"
                            Else
                                If Logged Then WriteConsole("Рабочий сервер обновлений найден! Его адрес: http://" & li & "/")
                            End If
                            Return "http://" & li & "/"
                        End If
                    End If
                Catch
                End Try
            Next
            If withset Then
                If Logged Then WriteConsole("Адреса серверов обновлений не рабочие. Текущий сервер не изменен.", 2)
            Else
                If Logged Then WriteConsole("Адреса серверов обновлений не рабочие.", 2)
            End If
            Return ""
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 'host [timeout]' pings one host; the timeout is in milliseconds, defaults to 2000, is capped
    ''' at 10000 and is ignored when not numeric or when the line has more than two words. Returns
    ''' True only when the ping is answered; 'srv 15000' waits at most 10000 ms.
    ''' </summary>
    Public Function web_ping(Optional Action As String = "", Optional Logged As Boolean = True) As Boolean
        Try
            If Action = "" Then
                WriteConsole("Не указан адрес веб-сервера для проверки.", 2)
            Else
                Dim Addres As String = ""
                Dim Timer As Integer = 2000
                If Not String.IsNullOrEmpty(Action) Then
                    If Action.Split.Length = 2 Then
                        If IsNumeric(Action.Split()(1)) Then
                            Timer = CInt(Action.Split()(1))
                            If Timer > 10000 Then Timer = 10000
                        End If
                    End If
                    Addres = Action.Split.First
                End If
                If My.Computer.Network.Ping(Addres, Timer) Then
                    If Logged Then WriteConsole("Адрес доступен!")
                    Return True
                Else
                    If Logged Then WriteConsole("Адрес недоступен.")
                End If
            End If
            Return False
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an update package under PathOfTempFiles, the running executable copied as Visio.data
    ''' plus a Versions.v line, then asks whether to open the folder. The folder argument is
    ''' relative to PathOfTempFiles and must end with a separator, since file names are appended
    ''' directly; the default is System\NewUPD\.
    ''' </summary>
    Public Sub create_upd(Optional Action As String = "")
        If String.IsNullOrEmpty(Action) Then Action = "System\NewUPD\"
        WriteConsole("Построение элементов обновления..")
        Try
            ' Any earlier package in the folder is deleted with all its contents before
            ' rebuilding.
            If FileIO.FileSystem.DirectoryExists(PathOfTempFiles & Action) Then FileIO.FileSystem.DeleteDirectory(PathOfTempFiles & Action, FileIO.DeleteDirectoryOption.DeleteAllContents)
            Dim Name As String = ""
            ' The assembly name is read on the UI thread; the executable is then looked up by that
            ' name relative to the working directory.
            Dispatcher.Invoke(Sub()
                                  Name = My.Application.Info.AssemblyName
                              End Sub)
            FileIO.FileSystem.CopyFile(Name & ".exe", PathOfTempFiles & Action & "Visio.data", True)
            WriteConsole("Получение списка версий..")
            Name = "Visio = " & My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build & " " & My.Application.Info.Version.Revision
            FileIO.FileSystem.WriteAllText(PathOfTempFiles & Action & "Versions.v", Name, False)
            WriteConsole("Файлы построены в директории - " & PathOfTempFiles & Action)
            WriteConsole("Открыть папку с файлами? (Y-Да/N-Нет)")
            ' Handshake with RunAction: the flag routes the next typed line here, and WaitOne
            ' blocks this pool thread until RunAction or ShowOrClose sets WaitTrigger with
            ' ConsoleWaitAction filled in.
            ConsoleWaitStatus = True
            WaitTrigger.WaitOne()
            ' Accepted answers are exactly да, нет, y and n; anything else, including the empty
            ' answer left by closing the console, ends the command with an error line.
            If ConsoleWaitAction <> "да" And ConsoleWaitAction <> "нет" And ConsoleWaitAction <> "y" And ConsoleWaitAction <> "n" Then
                WriteConsole("Команда не распознана. Завершение операции.", 1)
                Exit Sub
            ElseIf ConsoleWaitAction = "да" Or ConsoleWaitAction = "y" Then
                Process.Start("explorer", PathOfTempFiles & Action)
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the current or previous session log to a file of the user's choosing;
    ''' SuccessLog=False drops the confirmation line for callers that want a quiet copy.
    ''' </summary>
    Public Sub create_log(Optional Action As String = "", Optional SuccessLog As Boolean = True)
        Try
            Dim FileName = "Console_LOG.txt"
            Dim SessionNameFile = "SessionLog"
            If Not String.IsNullOrEmpty(Action) Then
                ' Form is "[file name] [true]"; "true" copies the previous session's log instead
                ' of the current one. The file name may hold spaces, as a user folder can. The
                ' default target is Console_LOG.txt, resolved against the working directory.
                If Action.Split.Length >= 2 Then
                    ' Only a trailing 'true' counts as the switch, and it is cut off at the last
                    ' space: 'logs\my copy.txt true' copies SessionLog.old to 'logs\my copy.txt'.
                    ' A lone 'true' is a single word, so it becomes the file name.
                    If Action.Split.Last.ToLower = "true" Then
                        SessionNameFile = "SessionLog.old"
                        Action = Action.Remove(Action.LastIndexOf(" "))
                    End If
                End If
                FileName = Action
            End If
            If FileIO.FileSystem.FileExists(PathOfTempFiles & "System\" & SessionNameFile) Then
                ' The target's folder is created first so a path into a new folder works;
                ' FileMode.Create then overwrites any existing file.
                FileIO.FileSystem.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(FileName)))
                Using LogStream As New FileStream(PathOfTempFiles & "System\" & SessionNameFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), LogCopy As New FileStream(FileName, FileMode.Create)
                    LogStream.CopyTo(LogCopy)
                End Using
                If SuccessLog Then WriteConsole(FileName & " создан!")
            Else
                WriteConsole("Лог не создан. Не удалось найти файл сессии.", 1)
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the current session log, and with the argument 'true' also the previous one, to the
    ''' server with the SetLogData query. Any other argument is ignored, and the source paths are
    ''' fixed under PathOfTempFiles &amp; System\.
    ''' </summary>
    Public Sub upload_log(Optional Action As String = "")
        Dim oldLog = ""
        If Not String.IsNullOrEmpty(Action) Then
            If Action.ToLower = "true" Then oldLog = ".old"
        End If
        Action = PathOfTempFiles & "System\"
        WriteConsole("Проверка элементов лога..")
        Try
            If Not FileIO.FileSystem.DirectoryExists(Action) Then
                WriteConsole("Не найден путь выгрузки лога", 1)
                Exit Sub
            End If
            Action &= "SessionLog"
            If Not FileIO.FileSystem.FileExists(Action) Then
                WriteConsole("Не найден файл ""SessionLog"". Выгрузка лога невозможна.", 1)
                Exit Sub
            ElseIf Not String.IsNullOrEmpty(oldLog) AndAlso Not FileIO.FileSystem.FileExists(Action & oldLog) Then
                WriteConsole("Не найден файл ""SessionLog.old"". Будет выгружен только текущий лог.", 1)
                oldLog = ""
            End If
            ' 8388608 bytes is 8 MiB, the limit applied to each file.
            If FileIO.FileSystem.GetFileInfo(Action).Length > 8388608 Then
                WriteConsole("Файл лога слишком большой. Отправьте его другим способом.", 1)
                Exit Sub
            ElseIf Not String.IsNullOrEmpty(oldLog) AndAlso FileIO.FileSystem.GetFileInfo(Action & oldLog).Length > 8388608 Then
                WriteConsole("Файл предыдущего лога слишком большой. Будет выгружен только текущий лог.", 1)
                oldLog = ""
            End If
            Dim uploadlog = "", uploadlogold = ""
            Try
                If Not String.IsNullOrEmpty(oldLog) Then
                    ' The previous log is read through a temporary copy, and the copy is deleted
                    ' straight after reading. The current one is open in LogWriter, so it is read
                    ' through a stream that shares read and write.
                    FileIO.FileSystem.CopyFile(Action & oldLog, Action & oldLog & "tmp", True)
                    uploadlogold = FileIO.FileSystem.ReadAllText(Action & oldLog & "tmp")
                    FileIO.FileSystem.DeleteFile(Action & oldLog & "tmp")
                End If
                Using LogReader As New StreamReader(New FileStream(Action, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    uploadlog = LogReader.ReadToEnd
                End Using
            Catch ex As Exception
                WriteConsole("Невозможно прочитать данные лога. Команда не выполнена. Причина: " & ex.Message, 1)
                Exit Sub
            End Try
            ' Empty logs are sent as the word Отсутствует so both fields carry text.
            If String.IsNullOrEmpty(uploadlog) Then uploadlog = "Отсутствует"
            If String.IsNullOrEmpty(uploadlogold) Then uploadlogold = "Отсутствует"
            WriteConsole("Отправка данных..")
            ' The query runs on another pool thread, so the success line below is written as soon
            ' as it is queued; a refusal from the server appears afterwards as a separate error
            ' line.
            QueueUserWorkItem(Sub()
                                  Dim SrvTask = New LoadUpdTCP()
                                  SrvTask.DataQuery.TryAdd("Лог", uploadlog)
                                  SrvTask.DataQuery.TryAdd("Лог старый", uploadlogold)
                                  If Not SrvTask.SendQuery("SetLogData") Then
                                      WriteConsole("Сервер не принял данные лога. Команда не выполнена", 1)
                                  End If
                              End Sub)
            WriteConsole("Данные успешно отправлены!")
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads a package made by create_upd and then registers its versions with the server; level
    ''' 50. The folder defaults to PathOfTempFiles &amp; System/NewUPD and must hold a Versions.v of
    ''' at most 255 bytes plus Visio.data.
    ''' </summary>
    Public Sub upload_upd(Optional Action As String = "")
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 50 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        ElseIf String.IsNullOrEmpty(Action) Then
            Action = PathOfTempFiles & "System/NewUPD"
        End If
        WriteConsole("Проверка элементов обновления..")
        Try
            If Not FileIO.FileSystem.DirectoryExists(Action) Then
                WriteConsole("Не найден путь выгрузки обновлений", 1)
                Exit Sub
            End If
            If Not FileIO.FileSystem.FileExists(Action & "/Versions.v") Then
                WriteConsole("Не найден файл ""Versions.v"". Выгрузка обновлений невозможна.", 1)
                Exit Sub
            ElseIf FileIO.FileSystem.GetFileInfo(Action & "/Versions.v").Length > 255 Then
                WriteConsole("Список версий поврежден.", 1)
                Exit Sub
            End If
            Dim UpdVio = FileIO.FileSystem.FileExists(Action & "/Visio.data")
            If Not UpdVio Then
                WriteConsole("Отсутствуют файлы обновлений в директории """ & Action & """.", 1)
                Exit Sub
            End If
            WriteConsole("Отправка файлов..")
            ' A Stack enumerates last-in first, so Visio.data is sent before Versions.v.
            Dim FilesUpload As New Stack(Of String)
            If UpdVio Then
                FilesUpload.Push("Versions.v")
                FilesUpload.Push("Visio.data")
            End If
            ' Files go one at a time: each send signals its own event and the loop waits on it
            ' before checking the status. An error stops the whole upload, skipping the version
            ' registration.
            QueueUserWorkItem(Sub()
                                  For Each FileUpd In FilesUpload
                                      WriteConsole("... " & FileUpd)
                                      Dim eve = New AutoResetEvent(False)
                                      With New FileWorkTCP.TCPFile With {.ResetEvent = eve}
                                          ' The name passed to Send is the file name without its
                                          ' extension, so Visio.data goes out as Visio.
                                          .Send(BufferTCPFiles, 0, 1, 0, 0, FileUpd.Remove(FileUpd.LastIndexOf(".")), Action & "/" & FileUpd)
                                          eve.WaitOne()
                                          If .NowStatus = FileWorkTCP.TypeEvent.ErrorExec Then
                                              WriteConsole("Файл не отправлен на сервер. " & .StatusDescr, 1)
                                              WriteConsole("Команда не выполнена.")
                                              Exit Sub
                                          ElseIf .NowStatus = FileWorkTCP.TypeEvent.SendComplete Then
                                              WriteConsole("Файл [" & .FData.NameFile & "] загружен на сервер AMETHYST")
                                          End If
                                      End With
                                  Next
                                  WriteConsole("Обновление параметров сервера..")
                                  ' Versions.v is read again from disk at this point and sent as
                                  ' the Данные field of SetVersionUPD.
                                  Dim SetVersion = FileIO.FileSystem.ReadAllText(Action & "/Versions.v")
                                  Dim SrvTask = New LoadUpdTCP()
                                  SrvTask.DataQuery.TryAdd("Данные", SetVersion)
                                  If Not SrvTask.SendQuery("SetVersionUPD") Then
                                      WriteConsole("Сервер не принял список версий. Операция не завершена", 1)
                                  Else
                                      WriteConsole("Операция завершена успешно! Список текущих версий на сервере:" & vbCrLf & SetVersion)
                                  End If
                              End Sub)
            Exit Sub
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads any file under a five-part address; level 50. The argument is 'd.d.n.n.name path',
    ''' where the pattern allows one digit for each of the first two parts, any digit run for the
    ''' next two, and letters, digits, '_' or '-' for the name. The path is everything after the
    ''' first space and may contain spaces; empty files are refused.
    ''' </summary>
    Public Sub Upload_File(Action As String)
        If Not UserClient.AutorizationStatus Then
            WriteConsole("Для выполнения команды необходима авторизация", 1)
            Exit Sub
        ElseIf UserClient.myPrivilegies < 50 Then
            WriteConsole("Недостаточно прав для выполнения команды", 1)
            Exit Sub
        End If
        WriteConsole("Проверка файла..")
        If String.IsNullOrWhiteSpace(Action) Then
            WriteConsole("Не заданы параметры файла", 1)
            Exit Sub
        End If
        Dim s = Split(Action, " ", 2)
        Try
            Dim reg As Regex = New Regex("^[0-9]\.[0-9]\.[0-9]+\.[0-9]+\.([a-zA-Z_0-9\-]+$)")
            Dim match As Match = reg.Match(s(0))
            If Not match.Success Then
                WriteConsole("Неверно указанs параметры", 1)
                Exit Sub
            ElseIf Not FileIO.FileSystem.FileExists(s(1)) Then
                WriteConsole("Не найден файл для выгрузки", 1)
                Exit Sub
            ElseIf FileIO.FileSystem.GetFileInfo(s(1)).Length = 0 Then
                WriteConsole("Отправка пустых файлов запрещена", 1)
                Exit Sub
            End If
            Dim FileEx = FileIO.FileSystem.GetFileInfo(s(1)).Extension
            ' The parts go to Send in order: '1.2.34.567.avatar C:\pics\me.png' gives 1, 2, 34,
            ' 567 and 'avatar' with that path.
            Dim val = s(0).Split("."c)
            WriteConsole("Отправка файла..")
            WriteConsole("... " & FileIO.FileSystem.GetFileInfo(s(1)).Name & "[" & s(0) & "]")
            ' The send is awaited on a pool thread, so the command returns right after queueing;
            ' the result line appears once the send's event is set.
            QueueUserWorkItem(Sub()
                                  Dim eve = New AutoResetEvent(False)
                                  With New FileWorkTCP.TCPFile With {.ResetEvent = eve}
                                      .Send(BufferTCPFiles, CByte(val(0)), CByte(val(1)), CInt(val(2)), CInt(val(3)), val(4), s(1))
                                      eve.WaitOne()
                                      If .NowStatus = FileWorkTCP.TypeEvent.ErrorExec Then
                                          WriteConsole("Файл не отправлен на сервер. " & .StatusDescr, 1)
                                      ElseIf .NowStatus = FileWorkTCP.TypeEvent.SendComplete Then
                                          WriteConsole("Файл [" & .FData.NameFile & "] загружен на сервер AMETHYST")
                                      End If
                                  End With
                              End Sub)
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' 'set.var name value' stores an integer parameter and refuses a non-integer value with an
    ''' error line; Action(1) and Action(2) exist because RunAction calls this only with exactly
    ''' three words.
    ''' </summary>
    Public Sub set_var(Action As String())
        Dim VarValue = Action(2)
        Dim intValue As Integer = 0
        If Not Integer.TryParse(VarValue, intValue) Then
            WriteConsole("Команда не выполнена. Значение переменной должно быть числом.", 1)
        Else
            SetParameter(Action(1), CInt(Action(2)))
        End If
    End Sub

    ''' <summary>
    ''' Lists parameters whose Max is non-zero, at most 15 per call, as '&gt;&gt; key = value
    ''' [min..max], descr'. With no argument the first 15 are listed; an argument equal to a key
    ''' shows that entry alone, otherwise it is lower-cased and used as a prefix.
    ''' </summary>
    Public Sub get_var(Optional Action As String = "")
        Try
            Dim Filteraction = False
            Dim CounterParam = 0
            Dim ParamText = ""
            If Action = "" Then
                WriteConsole("Вывод первых 15 переменных..")
                For Each Param In Parameters
                    If Param.Value.Max <> 0 Then
                        ParamText &= vbCrLf & ">> " & Param.Key & " = " & Param.Value.Value & " [" & Param.Value.Min & ".." & Param.Value.Max & "], " & Param.Value.Descr
                        CounterParam += 1
                        If CounterParam = 15 Then Exit For
                    End If
                Next
            Else
                For Each Param In Parameters
                    If Param.Key = Action And Param.Value.Max <> 0 Then
                        CounterParam = 1
                        Exit For
                    End If
                Next
                If CounterParam = 0 Then
                    WriteConsole("Вывод первых 15 переменных, начинающихся с '" & Action & "'..")
                    For Each Param In Parameters
                        If Param.Value.Max <> 0 AndAlso Param.Key.StartsWith(Action.ToLower) Then
                            ParamText &= vbCrLf & ">> " & Param.Key & " = " & Param.Value.Value & " [" & Param.Value.Min & ".." & Param.Value.Max & "], " & Param.Value.Descr
                            CounterParam += 1
                            If CounterParam = 15 Then Exit For
                        End If
                    Next
                Else
                    ParamText &= vbCrLf & ">> " & Action.ToLower & " = " & Parameters(Action).Value & " [" & Parameters(Action).Min & ".." & Parameters(Action).Max & "], " & Parameters(Action).Descr
                    WriteConsole("Вывод переменной..")
                End If
            End If
            If String.IsNullOrEmpty(ParamText) Then
                WriteConsole("Переменных, начинающихся на '" & Action & "' нет.")
            Else
                WriteConsole(ParamText)
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a named helper window: test and filtertags without an owner, edittime and editsize as
    ''' modal dialogs owned by the console. Each window object is created and shown through
    ''' Dispatcher.Invoke because this runs on a pool thread and WPF windows belong to the UI
    ''' thread; a modal ShowDialog keeps this pool thread inside Invoke until the dialog closes.
    ''' </summary>
    Public Sub open_window(Optional Action As String = "")
        Try
            If String.IsNullOrEmpty(Action) Then
                WriteConsole("Вывод доступных окон:")
                WriteConsole(">> test = Тестовое окно программы")
                WriteConsole(">> filtertags = Окно редактирования тематик центрального раздела")
                WriteConsole(">> edittime = Окно редактирования времени")
                WriteConsole(">> editsize = Окно редактирования размера")
                Exit Sub
            Else
                Select Case Action
                    Case "test"
                        Dim SubWin As TestWin = Nothing
                        Dispatcher.Invoke(Sub()
                                              SubWin = New TestWin()
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              SubWin.Show()
                                          End Sub)
                    Case "filtertags"
                        Dim SubWin As FilterTagsCenterWi = Nothing
                        Dispatcher.Invoke(Sub()
                                              SubWin = New FilterTagsCenterWi()
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              SubWin.Show()
                                          End Sub)
                    Case "edittime"
                        Dim SubWin As TimeEditWi = Nothing
                        Dispatcher.Invoke(Sub()
                                              SubWin = New TimeEditWi()
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              SubWin.Owner = ConsoleWindow
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              SubWin.ShowDialog()
                                          End Sub)
                    Case "editsize"
                        Dim SubWin As SizeEditWi = Nothing
                        Dispatcher.Invoke(Sub()
                                              SubWin = New SizeEditWi()
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              SubWin.Owner = ConsoleWindow
                                          End Sub)
                        Dispatcher.Invoke(Sub()
                                              SubWin.ShowDialog()
                                          End Sub)
                    Case Else
                        WriteConsole("Окно '" & Action & "' не найдено.", 1)
                End Select
            End If
            ' Focus returns to the console after a window has opened or after an unknown name, but
            ' not after the no-argument listing, which exits earlier.
            Dispatcher.Invoke(Sub()
                                  ConsoleWindow.Focus()
                              End Sub)
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the query counters, the number of busy load threads against the load_threads limit,
    ''' then the queued and active file transfers, each as 'n)
    ''' Razdel.Podrazdel.UserID.MaterialID.NameFile'.
    ''' </summary>
    Public Sub debug(Optional Action As String = "")
        Try
            WriteConsole("Отладочная информация:")
            WriteConsole("КЛАССЫ UPD >>")
            WriteConsole(">> Отправлено запросов - " & Debug_UpdTCPSend)
            WriteConsole(">> Получено ответов - " & Debug_UpdTCPComplete)
            WriteConsole(">> Не ответили вовремя - " & Debug_UpdTCPOffTime)
            WriteConsole(">> Ошибок в запросах - " & Debug_UpdTCPErrors)
            WriteConsole("Использовано потоков загрузки - " & BufferTCPFiles.LoadThreadsBusy & " / " & Parameters("load_threads").Value)
            Dim DebLine = ""
            Dim oddline = True
            Dim entryNumber = 1
            ' oddline adds an extra line break before every odd-numbered entry and each entry also
            ' brings its own break, so entries come out in pairs separated by blank lines: entry 1
            ' follows two breaks, entry 2 one, entry 3 two again.
            For Each val As FileWorkTCP.TCPFile In BufferTCPFiles.LoadFilesStack
                If oddline Then DebLine &= vbCrLf
                If String.IsNullOrEmpty(DebLine) Then
                    DebLine &= entryNumber & ") " & val.FData.Razdel & "." & val.FData.Podrazdel & "." & val.FData.UserID & "." & val.FData.MaterialID & "." & val.FData.NameFile
                Else
                    DebLine &= vbCrLf & entryNumber & ") " & val.FData.Razdel & "." & val.FData.Podrazdel & "." & val.FData.UserID & "." & val.FData.MaterialID & "." & val.FData.NameFile
                End If
                oddline = Not oddline
                entryNumber += 1
            Next
            If String.IsNullOrEmpty(DebLine) Then
                WriteConsole("Стек на загрузку пуст.")
            Else
                WriteConsole("Стек очереди на загрузку... " & DebLine)
            End If
            DebLine = ""
            oddline = True
            entryNumber = 1
            For Each val As KeyValuePair(Of Byte, FileWorkTCP.TCPFile) In BufferTCPFiles.LoadFilesClasses
                If oddline Then DebLine &= vbCrLf
                If String.IsNullOrEmpty(DebLine) Then
                    DebLine &= entryNumber & ") " & val.Value.FData.Razdel & "." & val.Value.FData.Podrazdel & "." & val.Value.FData.UserID & "." & val.Value.FData.MaterialID & "." & val.Value.FData.NameFile
                Else
                    DebLine &= vbCrLf & entryNumber & ") " & val.Value.FData.Razdel & "." & val.Value.FData.Podrazdel & "." & val.Value.FData.UserID & "." & val.Value.FData.MaterialID & "." & val.Value.FData.NameFile
                End If
                oddline = Not oddline
                entryNumber += 1
            Next
            If String.IsNullOrEmpty(DebLine) Then
                WriteConsole("Активные потоки загрузки пусты.")
            Else
                WriteConsole("Активные потоки загрузки... " & DebLine)
            End If
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a live server connection rather than authorisation; fetches the GetVersionUPD reply
    ''' and prints its Данные field.
    ''' </summary>
    Public Sub srv_get_verupd()
        If Not UserClient.ConnectStatus Then
            WriteConsole("Для выполнения команды необходимо соединение с сервером AMETHYST", 1)
            Exit Sub
        End If
        Try
            WriteConsole("Получение доступных версий..")
            Dim SrvTask = New LoadUpdTCP()
            If Not SrvTask.SendQuery("GetVersionUPD") Then
                WriteConsole("Сервер не прислал список версий. Причина - " & SrvTask.ErrData, 1)
                Exit Sub
            End If
            WriteConsole("Список текущих версий на сервере:" & vbCrLf & SrvTask.InDataHash("Данные"))
            Dim Version As String = "Visio = " & My.Application.Info.Version.Major & My.Application.Info.Version.Minor & My.Application.Info.Version.Build & " " & My.Application.Info.Version.Revision
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Prints the user's level and group as held in UserClient; the level is what RunAction and the
    ''' suggestion list compare against Privilegies.
    ''' </summary>
    Public Sub system_privileg()
        Try
            WriteConsole("Ваш текущий уровень прав - " & CStr(UserClient.myPrivilegies) & " (" & UserClient.myGroup & ")")
        Catch ex As Exception
            WriteConsole("Команда не выполнена. Причина - " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' One catalogue entry. Descr is the suggestion tooltip and the hint for a bare command; Param1
    ''' to Param4 are the hints shown while typing the 2nd to 5th word, an empty one meaning that
    ''' parameter does not exist; Privilegies is the lowest user level that sees the suggestion and
    ''' may run the command.
    ''' </summary>
    Public Structure ActionOne
        Dim Descr As String
        Dim Param1 As String
        Dim Param2 As String
        Dim Param3 As String
        Dim Param4 As String
        Dim Privilegies As Byte
    End Structure
End Class
