' A WPF row control for moderating one menu entry. It shows the entry's name and parent, lets a
' moderator delete the entry or edit its name, parent and star flag, and sends each change to a
' server. Init fills the row. The right button first switches the row into edit mode through Edit;
' a second press checks the edits against sibling rows in the parent StackPanel and then queues
' EditGenreThr. The left button either cancels an edit or, after confirmation, queues DelGenreThr.
' Both workers run on the thread pool, send UI work through the Dispatcher, and commit local state
' only when the reply has no "Отказ" key.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class ModerGenre_Current

    ''' <summary>
    ''' The two byte values passed to Init; both the delete and edit queries send them as strings.
    ''' </summary>
    Public R, PR As Byte
    ''' <summary>
    ''' Last committed name and parent; NameP is empty when there is no parent, even though the
    ''' parent field then shows "---".
    ''' </summary>
    Public NameG, NameP As String
    ''' <summary>
    ''' oldFavorite is the committed star state and isFavorite the displayed one; isLock is set
    ''' while a confirmation or server request for this row is pending, and each exit path of the
    ''' delete and edit flows clears it.
    ''' </summary>
    Private oldFavorite, isFavorite As Boolean, isEdit As Boolean = False, isLock As Boolean = False

    ''' <summary>
    ''' Scales the two side columns, the star button width and the font sizes through getVSize, so
    ''' the row follows the screen scale.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        GeneralGrid.ColumnDefinitions(0).Width = New GridLength(getVSize(40))
        GeneralGrid.ColumnDefinitions(2).Width = New GridLength(getVSize(40))
        NameGenre.FontSize = getVSize(NameGenre.FontSize)
        StarButton.Width = getVSize(StarButton.Width)
        NameTitle.FontSize = getVSize(NameTitle.FontSize)
        ParentTitle.FontSize = getVSize(ParentTitle.FontSize)
    End Sub

    ''' <summary>
    ''' Sets both Text and DefaultText of each editor, and assigns Favorite and oldFavorite from the
    ''' same value so the row starts with no pending star change.
    ''' </summary>
    Public Sub Init(ByVal Razdel As Byte, ByVal Podrazdel As Byte, ByVal NameOfGenre As String, ByVal ParentName As String, Optional ByVal FavoriteStatus As Boolean = False)
        R = Razdel
        PR = Podrazdel
        NameGenre.Text = NameOfGenre
        NameGenre.DefaultText = NameOfGenre
        NameG = NameOfGenre
        If String.IsNullOrEmpty(ParentName) Then
            NameParent.Text = "---"
            NameParent.DefaultText = "---"
            NameP = ""
        Else
            NameParent.Text = ParentName
            NameParent.DefaultText = ParentName
            NameP = ParentName
        End If
        Favorite = FavoriteStatus
        oldFavorite = FavoriteStatus
    End Sub
    ''' <summary>
    ''' In edit mode this button cancels: it leaves edit mode and puts the star back to the
    ''' committed state; otherwise it starts a delete.
    ''' </summary>
    Private Sub LeftButton_Click(sender As Object, e As RoutedEventArgs) Handles LeftButton.Click
        If isEdit Then
            Edit = False
            Favorite = oldFavorite
        Else
            ' Ignores repeated presses while a delete or edit for this row is still pending.
            If isLock Then Exit Sub
            isLock = True
            GlobalMessageEl.ShowMessage("Вы действительно хотите удалить элемент с именем """ & NameG & """", "Удаление элемента меню", 2, 2, "", 0)
            ' A dialog result of 1 aborts; any other result shows the "ModerDelGenre" status line
            ' and queues the worker, which removes that line when it finishes.
            If GlobalMessageEl.lastResult = 1 Then
                isLock = False
            Else
                GlobalDownMessageEl.SetMessage("ModerDelGenre", "Удаление элемента", 10, 235, 255, 240)
                System.Threading.ThreadPool.QueueUserWorkItem(AddressOf DelGenreThr)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on a pool thread: the query object is built through the Dispatcher, then
    ''' SendQuery("DeleteMenu") blocks only this thread.
    ''' </summary>
    Private Sub DelGenreThr()
        Dim l As LoadUpdTCP = Nothing
        Me.Dispatcher.Invoke(Sub() l = New LoadUpdTCP())
        l.DataQuery.TryAdd("Жанр", NameG)
        l.DataQuery.TryAdd("Раздел", R.ToString)
        l.DataQuery.TryAdd("Подраздел", PR.ToString)
        ' A failed send shows ErrData; a sent query can still be refused, and then the server's
        ' "Отказ" text is shown and the row stays.
        If Not l.SendQuery("DeleteMenu") Then
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось удалить элемент меню. Причина - " & l.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerDelGenre"))
            isLock = False
        Else
            If l.InDataHash.ContainsKey("Отказ") Then
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage(l.InDataHash("Отказ"), "Удаление элемента меню", 1, 0, "", 0))
            Else
                ' On success the row removes itself from its parent, which is cast to a
                ' StackPanel.
                Me.Dispatcher.Invoke(Sub() CType(Me.Parent, Controls.StackPanel).Children.Remove(Me))
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Элемент меню '" & NameG & "' удален!", "Удаление элемента меню", 3, 0, "", 0))
            End If
            isLock = False
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerDelGenre"))
        End If
    End Sub
    ''' <summary>
    ''' First press enters edit mode; the second compares, confirms, validates and submits.
    ''' </summary>
    Private Sub RightButton_Click(sender As Object, e As RoutedEventArgs) Handles RightButton.Click
        If Not isEdit Then
            Edit = True
        Else
            ' Blank fields fall back to the committed values, so clearing the name leaves newName
            ' = NameG, and with no other change the row just leaves edit mode without a request.
            Dim newName As String = NameGenre.Text.Trim()
            If String.IsNullOrEmpty(newName) Then newName = NameG
            Dim newParent As String = NameParent.Text.Trim()
            If String.IsNullOrEmpty(newParent) Then newParent = NameP
            If NameG = newName And NameP = newParent And oldFavorite = Favorite Then
                isLock = False
                Edit = False
                Exit Sub
            End If
            ' The lock check comes after the no-change exit, so leaving an unchanged edit still
            ' works while a request is pending.
            If isLock Then Exit Sub
            isLock = True
            Dim newUnique As String, oldUnique As String
            ' newUnique is the new state and oldUnique the old one. They can only differ when the star
            ' changed, so turning it on shows "Уникальное: нет >> да".
            If isFavorite Then
                newUnique = "да"
                oldUnique = "нет"
            Else
                newUnique = "нет"
                oldUnique = "да"
            End If
            ' The text lists only changed parts; renaming "A" to "B" and turning the star on gives
            ' "Принять изменения? [Наименование: A >> B, Уникальное: нет >> да]".
            Dim TitleEdit As String = ""
            If NameG <> newName Then TitleEdit = "Наименование: " & NameG & " >> " & newName
            If NameP <> newParent Then
                If String.IsNullOrEmpty(TitleEdit) Then
                    TitleEdit = "Родитель: " & NameP & " >> " & newParent
                Else
                    TitleEdit &= ", Родитель: " & NameP & " >> " & newParent
                End If
            End If
            If oldFavorite <> Favorite Then
                If String.IsNullOrEmpty(TitleEdit) Then
                    TitleEdit = "Уникальное: " & oldUnique & " >> " & newUnique
                Else
                    TitleEdit &= ", Уникальное: " & oldUnique & " >> " & newUnique
                End If
            End If
            TitleEdit = "Принять изменения? [" & TitleEdit & "]"
            GlobalMessageEl.ShowMessage(TitleEdit, "Изменение элемента меню", 2, 2, "", 0)
            ' A result of 1 cancels the save but keeps the row in edit mode with its edits.
            If GlobalMessageEl.lastResult = 1 Then
                isLock = False
                Exit Sub
            End If
            If String.IsNullOrEmpty(newName) Then
                GlobalMessageEl.ShowMessage("Вы не ввели название элемента меню!", "Изменение элемента меню", 1, 0, "", 0)
                isLock = False
                Exit Sub
            End If
            ' The name, and a non-empty parent, must both match RegexMenuString.
            Dim regexString As New Text.RegularExpressions.Regex(RegexMenuString)
            Dim matchString As Text.RegularExpressions.Match = regexString.Match(newName)
            If Not matchString.Success Then
                GlobalMessageEl.ShowMessage("Неверно указано название. Не чередуйте языки и не используйте в названии символы.", "Изменение элемента меню", 1, 0, "", 0)
                isLock = False
                Exit Sub
            End If
            Dim Duplicate As Boolean = False
            ' Searched only when the name changed; this row still holds the old NameG, so it
            ' cannot match itself.
            If NameG <> newName Then
                For Each i As ModerGenre_Current In CType(Me.Parent, Controls.StackPanel).Children.OfType(Of ModerGenre_Current)()
                    If i.NameG = newName Then
                        Duplicate = True
                        Exit For
                    End If
                Next
                If Duplicate Then
                    GlobalMessageEl.ShowMessage("Такое название уже есть среди других элементов меню!", "Изменение элемента меню", 1, 0, "", 0)
                    isLock = False
                    Exit Sub
                End If
            End If
            ' A non-empty parent must pass the same pattern and equal the NameG of some
            ' ModerGenre_Current in the same panel, or the edit is stopped.
            If Not String.IsNullOrEmpty(newParent) Then
                matchString = regexString.Match(newParent)
                If Not matchString.Success Then
                    GlobalMessageEl.ShowMessage("Неверно указано название родителя. Не чередуйте языки и не используйте в названии символы.", "Изменение элемента меню", 1, 0, "", 0)
                    isLock = False
                    Exit Sub
                End If
                Duplicate = False
                For Each i As ModerGenre_Current In CType(Me.Parent, Controls.StackPanel).Children.OfType(Of ModerGenre_Current)()
                    If i.NameG = newParent Then
                        Duplicate = True
                        Exit For
                    End If
                Next
                If Not Duplicate Then
                    GlobalMessageEl.ShowMessage("Не найден родитель среди элементов меню. Проверьте правильность имени родителя.", "Изменение элемента меню", 1, 0, "", 0)
                    isLock = False
                    Exit Sub
                End If
            End If
            GlobalDownMessageEl.SetMessage("ModerEditGenre", "Изменение элемента", 10, 235, 255, 240)
            ' The lambda captures the checked newName and newParent and passes them to the worker.
            System.Threading.ThreadPool.QueueUserWorkItem(Sub() EditGenreThr(newName, newParent))
        End If
    End Sub
    ''' <summary>
    ''' Sends "EditMenu" keyed by the old name, with the new name, new parent, the star flag as
    ''' "True" or "False", and the two byte values.
    ''' </summary>
    Private Sub EditGenreThr(ByVal newName As String, ByVal newParent As String)
        Dim l As LoadUpdTCP = Nothing
        Me.Dispatcher.Invoke(Sub() l = New LoadUpdTCP())
        l.DataQuery.TryAdd("Жанр", NameG)
        l.DataQuery.TryAdd("ЖанрНов", newName)
        l.DataQuery.TryAdd("РодНов", newParent)
        l.DataQuery.TryAdd("Уникальное", isFavorite.ToString())
        l.DataQuery.TryAdd("Раздел", R.ToString)
        l.DataQuery.TryAdd("Подраздел", PR.ToString)
        ' A failed send or a refusal leaves NameG, NameP, oldFavorite and edit mode untouched, so
        ' the moderator can retry or cancel.
        If Not l.SendQuery("EditMenu") Then
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 17: Не удалось изменить элемент меню. Причина - " & l.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerEditGenre"))
            isLock = False
        Else
            If l.InDataHash.ContainsKey("Отказ") Then
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage(l.InDataHash("Отказ"), "Изменение элемента меню", 1, 0, "", 0))
            Else
                ' Local state changes only after the server accepts, and oldName keeps the old name
                ' for the message.
                oldFavorite = isFavorite
                Me.Dispatcher.Invoke(Sub() NameGenre.SaveEdit())
                Me.Dispatcher.Invoke(Sub() NameParent.SaveEdit())
                Dim oldName As String = NameG
                NameG = newName
                NameP = newParent
                ' Leaving edit mode goes through the Dispatcher because the Edit setter changes
                ' controls.
                Me.Dispatcher.Invoke(Sub() Edit = False)
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Элемент меню '" & oldName & "' изменен!", "Изменение элемента меню", 3, 0, "", 0))
            End If
            isLock = False
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ModerEditGenre"))
        End If
    End Sub
    ''' <summary>
    ''' The tooltip also stores the state: the tooltip set for an unstarred row starts with "В", so
    ''' a press there stars the row, and a press on a starred row clears the star.
    ''' </summary>
    Private Sub StarButton_Click(sender As Object, e As RoutedEventArgs) Handles StarButton.Click
        If StarButton.ToolTip.ToString.StartsWith("В") Then
            Favorite = True
        Else
            Favorite = False
        End If
    End Sub
    ''' <summary>
    ''' Hover highlight: dark grey background and a bold, larger name; MouseLeave sets them back.
    ''' </summary>
    Private Sub ModerGenre_Current_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Background = New SolidColorBrush(Color.FromRgb(30, 30, 30))
        NameGenre.tData.FontWeight = FontWeights.Bold
        NameGenre.tData.FontSize = getVSize(18)
    End Sub
    Private Sub ModerGenre_Current_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Background = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        NameGenre.tData.FontWeight = FontWeights.Normal
        NameGenre.tData.FontSize = getVSize(14)
    End Sub

    ''' <summary>
    ''' The setter only changes the UI. It switches the buttons between delete/edit and cancel/save,
    ''' shows the star and titles, and focuses the name editor with its text selected; it sends
    ''' nothing.
    ''' </summary>
    Public Property Edit As Boolean
        Set(value As Boolean)
            isEdit = value
            NameGenre.Editor = isEdit
            NameParent.Editor = isEdit
            If isEdit Then
                GeneralGrid.Background = New SolidColorBrush(Color.FromRgb(15, 15, 15))
                LeftButton.Content = "⊘"
                LeftButton.Foreground = New SolidColorBrush(Color.FromRgb(255, 155, 11))
                LeftButton.ToolTip = "Отменить изменения"
                RightButton.Content = "✓"
                RightButton.Foreground = New SolidColorBrush(Color.FromRgb(11, 255, 200))
                RightButton.ToolTip = "Принять изменения и сохранить"
                StarButton.Visibility = Visibility.Visible
                NameTitle.Visibility = Visibility.Visible
                ParentTitle.Visibility = Visibility.Visible
                NameParent.Visibility = Visibility.Visible
                NameParent.SizeScale = getVSize(16)
                NameParent.HorizontalAlignment = HorizontalAlignment.Center
                NameGenre.EditBox.Focus()
                NameGenre.EditBox.SelectAll()
            Else
                GeneralGrid.Background = Brushes.Black
                LeftButton.Content = "✗"
                LeftButton.Foreground = New SolidColorBrush(Color.FromRgb(255, 11, 11))
                LeftButton.ToolTip = "Удалить этот элемент меню"
                RightButton.Content = "✏"
                RightButton.Foreground = New SolidColorBrush(Color.FromRgb(33, 235, 11))
                RightButton.ToolTip = "Редактировать этот элемент меню"
                StarButton.Visibility = Visibility.Collapsed
                NameTitle.Visibility = Visibility.Collapsed
                ParentTitle.Visibility = Visibility.Collapsed
                NameParent.SizeScale = getVSize(12)
                NameParent.HorizontalAlignment = HorizontalAlignment.Right
            End If
        End Set
        Get
            Return isEdit
        End Get
    End Property
    ''' <summary>
    ''' The setter updates only isFavorite, the star and the name colour; the server gets the flag
    ''' only through EditGenreThr.
    ''' </summary>
    Public Property Favorite As Boolean
        Set(value As Boolean)
            isFavorite = value
            If isFavorite Then
                StarButton.ToolTip = "Снять уникальность у этого меню"
                StarButton.Foreground = New SolidColorBrush(Color.FromRgb(233, 255, 11))
                NameGenre.tData.Foreground = New SolidColorBrush(Color.FromRgb(60, 205, 240))
            Else
                StarButton.ToolTip = "Выделить меню как уникальное"
                StarButton.Foreground = New SolidColorBrush(Color.FromRgb(160, 160, 160))
                NameGenre.tData.Foreground = New SolidColorBrush(Color.FromRgb(205, 205, 205))
            End If
        End Set
        Get
            Return isFavorite
        End Get
    End Property

End Class
