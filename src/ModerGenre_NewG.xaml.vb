' Shows one user-proposed menu item (name, proposer, optional parent, date) in a moderator list
' and lets the moderator reject or accept it. Init must run before either button is used, because
' it stores the section codes and the panel of existing items. Each button first shows a
' confirmation dialog and runs its checks on the UI thread. It then sends a LoadUpdTCP query on a
' thread-pool worker and posts every UI change back through the Dispatcher. Both buttons share the
' isLock flag, so only one request from this row runs at a time. On success the row removes
' itself, and accepting also adds a ModerGenre_Current to the panel of existing items.
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class ModerGenre_NewG
    ''' <summary>
    ''' Section and subsection codes from Init, sent with every query and passed on to the item
    ''' created on acceptance.
    ''' </summary>
    Public R, PR As Byte
    ''' <summary>
    ''' Panel of current items: it is searched for duplicate names and for the parent, and receives
    ''' the new item when a proposal is accepted.
    ''' </summary>
    Dim OldElStack As StackPanel
    ''' <summary>
    ''' Set when a click starts and cleared before each early return or once the server reply is
    ''' handled, so repeated clicks on either button are ignored meanwhile.
    ''' </summary>
    Dim isLock As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' The side columns and the font sizes are scaled through getVSize, so the row follows the
        ' display scaling used elsewhere.
        GeneralGrid.ColumnDefinitions(0).Width = New GridLength(ModFS.getVSize(40))
        GeneralGrid.ColumnDefinitions(2).Width = New GridLength(ModFS.getVSize(40))
        NameGenre.FontSize = ModFS.getVSize(NameGenre.FontSize)
        UserNick.FontSize = ModFS.getVSize(UserNick.FontSize)
        ParentName.FontSize = ModFS.getVSize(ParentName.FontSize)
        AddedDate.FontSize = ModFS.getVSize(AddedDate.FontSize)
    End Sub

    Public Sub Init(ByVal Razdel As Byte, ByVal Podrazdel As Byte, ByVal NameOfGenre As String, ByVal NameOfParent As String, ByVal UserID As Integer, ByVal UserName As String, ByVal DateAdded As String, ByVal StackOfOldMenu As StackPanel)
        R = Razdel
        PR = Podrazdel
        NameGenre.Text = NameOfGenre
        OldElStack = StackOfOldMenu
        ' When the parameter is 1 the proposer's ID is prefixed, e.g. ID 42 and name Bob show as
        ' "[42]: Bob".
        If ModFS.Parameters("in_usersidshow").Value = 1 Then
            UserNick.Text = "[" & UserID & "]: " & UserName
        Else
            UserNick.Text = UserName
        End If
        ' An empty parent keeps the label in its XAML state; RightButton later reads this label's
        ' Text, so an empty parent also skips the parent checks there.
        If Not String.IsNullOrEmpty(NameOfParent) Then
            ParentName.Text = NameOfParent
            ParentName.Visibility = Visibility.Visible
        End If
        AddedDate.Text = DateAdded
    End Sub

    Private Sub LeftButton_Click(sender As Object, e As RoutedEventArgs) Handles LeftButton.Click
        If isLock Then Exit Sub
        isLock = True
        ' lastResult is read as soon as ShowMessage returns, so the code depends on the dialog
        ' returning only after the moderator answers; a result of 1 cancels and releases the lock.
        ModFS.GlobalMessageEl.ShowMessage("Отклонить предложенную заявку? [" & Me.NameGenre.Text & "]", "Предложения от пользователей", 2, 2, "Укажите причину:", 0)
        If ModFS.GlobalMessageEl.lastResult = 1 Then
            isLock = False
            Exit Sub
        End If
        ' The name is copied into a local because the worker thread may not read WPF element
        ' properties.
        Dim NameGenre As String = Me.NameGenre.Text
        ModFS.GlobalDownMessageEl.SetMessage("ModerDelNew", "Удаление предложения", 10, 235, 255, 240)
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim CLT As LoadUpdTCP = Nothing
                                         ' The client object is created through the Dispatcher, on
                                         ' the UI thread, and then used from the worker.
                                         Me.Dispatcher.Invoke(Sub() CLT = New LoadUpdTCP)
                                         CLT.DataQuery.TryAdd("Жанр", NameGenre)
                                         CLT.DataQuery.TryAdd("Раздел", R.ToString)
                                         CLT.DataQuery.TryAdd("Подраздел", PR.ToString)
                                         ' The rejection reason comes from the text the moderator
                                         ' typed into the confirmation dialog.
                                         CLT.DataQuery.TryAdd("Причина", ModFS.GlobalMessageEl.lastAnswer)
                                         ' If sending fails, the error detail is shown, the status
                                         ' message is removed and the lock is released; the row
                                         ' stays in the list.
                                         If Not CLT.SendQuery("DeleteNewMenu") Then
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось удалить заявку на элемент меню. Причина - " & CLT.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerDelNew"))
                                             isLock = False
                                         Else
                                             ' A reply containing "Отказ" means the server
                                             ' refused; its text is shown and the row is kept.
                                             If CLT.InDataHash.ContainsKey("Отказ") Then
                                                 Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage(CLT.InDataHash.Item("Отказ"), "Предложения от пользователей", 1, 0, "", 0))
                                             Else
                                                 ' The row removes itself, which requires its parent
                                                 ' to be a StackPanel.
                                                 Me.Dispatcher.Invoke(Sub() CType(Me.Parent, StackPanel).Children.Remove(Me))
                                                 Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Заявка на элемент меню '" & NameGenre & "' отклонена!", "Предложения от пользователей", 3, 0, "", 0))
                                             End If
                                             isLock = False
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerDelNew"))
                                         End If
                                     End Sub)

    End Sub

    Private Sub RightButton_Click(sender As Object, e As RoutedEventArgs) Handles RightButton.Click
        If isLock Then Exit Sub
        isLock = True
        ModFS.GlobalMessageEl.ShowMessage("Принять заявку и добавить к элементам меню? [" & Me.NameGenre.Text & "]", "Предложения от пользователей", 2, 2, "", 0)
        If ModFS.GlobalMessageEl.lastResult = 1 Then
            isLock = False
            Exit Sub
        End If
        Dim NameGenre As String = Me.NameGenre.Text
        Dim ParentGenre As String = Me.ParentName.Text

        ' Both the name and any parent must match RegexMenuString before anything is sent; a
        ' mismatch ends the click with a message and no network call.
        Dim ruleString As New Regex(ModFS.RegexMenuString)
        Dim result As Match = ruleString.Match(NameGenre)
        If Not result.Success Then
            ModFS.GlobalMessageEl.ShowMessage("В названии есть чередование раскладок или запрещенные символы.", "Добавление элемента меню", 1, 0, "", 0)
            isLock = False
            Exit Sub
        End If
        Dim isExists As Boolean = False
        ' A proposal whose name equals an existing item's NameG is refused locally.
        For Each el As ModerGenre_Current In OldElStack.Children.OfType(Of ModerGenre_Current)()
            If el.NameG = NameGenre Then
                isExists = True
                Exit For
            End If
        Next
        If isExists Then
            ModFS.GlobalMessageEl.ShowMessage("Такое название уже есть среди других элементов меню!", "Добавление элемента меню", 1, 0, "", 0)
            isLock = False
            Exit Sub
        End If


        ' The parent checks run only when a parent is given: it must pass the same pattern and
        ' must already be one of the current items.
        If Not String.IsNullOrEmpty(ParentGenre) Then
            result = ruleString.Match(ParentGenre)
            If Not result.Success Then
                ModFS.GlobalMessageEl.ShowMessage("В названии родителя есть чередование раскладок или запрещенные символы.", "Добавление элемента меню", 1, 0, "", 0)
                isLock = False
                Exit Sub
            End If
            isExists = False
            For Each el As ModerGenre_Current In OldElStack.Children.OfType(Of ModerGenre_Current)()
                If el.NameG = ParentGenre Then
                    isExists = True
                    Exit For
                End If
            Next
            If Not isExists Then
                ModFS.GlobalMessageEl.ShowMessage("Не найден родитель среди элементов меню.", "Добавление элемента меню", 1, 0, "", 0)
                isLock = False
                Exit Sub
            End If
        End If
        ModFS.GlobalDownMessageEl.SetMessage("ModerAcptGenre", "Принятие заявки", 10, 235, 255, 240)
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim CLT As LoadUpdTCP = Nothing
                                         Me.Dispatcher.Invoke(Sub() CLT = New LoadUpdTCP)
                                         CLT.DataQuery.TryAdd("Жанр", NameGenre)
                                         ' The parent is always sent, as an empty string when
                                         ' there is none.
                                         CLT.DataQuery.TryAdd("РодНов", ParentGenre)
                                         CLT.DataQuery.TryAdd("Раздел", R.ToString)
                                         CLT.DataQuery.TryAdd("Подраздел", PR.ToString)
                                         If Not CLT.SendQuery("AcceptMenu") Then
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось принять заявку на элемент меню. Причина - " & CLT.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerAcptGenre"))
                                             isLock = False
                                         Else
                                             If CLT.InDataHash.ContainsKey("Отказ") Then
                                                 Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage(CLT.InDataHash.Item("Отказ"), "Предложения от пользователей", 1, 0, "", 0))
                                             Else
                                                 Me.Dispatcher.Invoke(Sub() CType(Me.Parent, StackPanel).Children.Remove(Me))
                                                 ' The accepted item is appended to OldElStack, so
                                                 ' later acceptances in the same list see it in their
                                                 ' duplicate and parent checks.
                                                 Me.Dispatcher.Invoke(Sub()
                                                                          Dim tmpnewGenre_Current As New ModerGenre_Current
                                                                          tmpnewGenre_Current.Init(R, PR, NameGenre, ParentGenre, False)
                                                                          OldElStack.Children.Add(tmpnewGenre_Current)
                                                                      End Sub)
                                                 Me.Dispatcher.Invoke(Sub() ModFS.GlobalMessageEl.ShowMessage("Элемент меню добавлен к текущим элементам!", "Предложения от пользователей", 3, 0, "", 0))
                                             End If
                                             ' The lock is released before the status message is
                                             ' removed; both happen whether the server accepted or
                                             ' refused.
                                             isLock = False
                                             Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ModerAcptGenre"))
                                         End If
                                     End Sub)
    End Sub

    Private Sub ModerGenre_NewG_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        ' On hover the row darkens to grey and the name turns bold at scaled size 18, and
        ' MouseLeave restores black and normal weight at scaled size 16.
        Me.Background = New SolidColorBrush(Color.FromRgb(30, 30, 30))
        Me.NameGenre.FontWeight = FontWeights.Bold
        Me.NameGenre.FontSize = ModFS.getVSize(18)
    End Sub

    Private Sub ModerGenre_NewG_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Me.Background = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        Me.NameGenre.FontWeight = FontWeights.Normal
        Me.NameGenre.FontSize = ModFS.getVSize(16)
    End Sub

End Class
