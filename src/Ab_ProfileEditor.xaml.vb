' Loads one profile into an edit form, lets the user pick a new avatar image, then validates and
' sends the edited profile. Edit_Init fills the controls from a dictionary keyed by Russian field
' names and may run on any thread, since every control write goes through the Dispatcher. Clicking
' the avatar or tb5 stores the chosen file path in newAvatarPath, which the Accept worker reads
' later. Accept checks the fields in a fixed order on a thread-pool thread, sends them with
' LoadUpdTCP under the "updprofile" query, uploads the picture if one was picked, and raises
' SaveComplete only when both steps succeed.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class Ab_ProfileEditor
    ''' <summary>
    ''' Path of the image picked in the file dialog; an empty string means no new avatar. Edit_Init
    ''' clears it, the click handler sets it, and the Accept worker reads it and clears it after a
    ''' successful upload.
    ''' </summary>
    Dim newAvatarPath As String
    Dim SendID As String
    Dim ComplitedAutoReset As New AutoResetEvent(False)
    ''' <summary>
    ''' Becomes True only when Edit_Init reaches its last step without an exception; nothing in this
    ''' class sets it back to False.
    ''' </summary>
    Public StatusInit As Boolean = False

    ''' <summary>
    ''' Raised from the thread-pool worker in EditProfileAccept_Click, so handlers run off the UI
    ''' thread and must go through a Dispatcher for any control access.
    ''' </summary>
    Public Event SaveComplete()

    Public Sub New()
        InitializeComponent()
        ' A z-index of 1 draws this control above siblings in the same Panel that keep the default
        ' of 0.
        Panel.SetZIndex(Me, 1)
        ' Each font size and width set in XAML is replaced, once at construction, by whatever
        ' ModFS.getVSize returns for it.
        Me.tb1.FontSize = ModFS.getVSize(Me.tb1.FontSize)
        Me.tb2.FontSize = ModFS.getVSize(Me.tb2.FontSize)
        Me.tb3.FontSize = ModFS.getVSize(Me.tb3.FontSize)
        Me.tb5.FontSize = ModFS.getVSize(Me.tb5.FontSize)
        Me.NickBox.FontSize = ModFS.getVSize(Me.NickBox.FontSize)

        Me.NickBox.Width = ModFS.getVSize(Me.NickBox.Width)

        Me.Avatar.Height = ModFS.getVSize(Me.Avatar.Height)
        Me.Avatar.Width = ModFS.getVSize(Me.Avatar.Width)
        Me.FamilyBox.Width = ModFS.getVSize(Me.FamilyBox.Width)
        Me.NameBox.Width = ModFS.getVSize(Me.NameBox.Width)
        Me.OtchestvoBox.Width = ModFS.getVSize(Me.OtchestvoBox.Width)
        Me.DateBirthBox.Width = ModFS.getVSize(Me.DateBirthBox.Width)
        Me.SiteBox.Width = ModFS.getVSize(Me.SiteBox.Width)
        Me.AddressBox.Width = ModFS.getVSize(Me.AddressBox.Width)


        Me.CancelButton.FontSize = ModFS.getVSize(Me.CancelButton.FontSize)
        Me.AcceptButton.FontSize = ModFS.getVSize(Me.AcceptButton.FontSize)
        ' tb5 gets the same handler that Avatar gets through Handles, so clicking either one opens
        ' the picker.
        AddHandler Me.tb5.MouseLeftButtonDown, AddressOf myAvatar_MouseLeftButtonDown
    End Sub

    ''' <summary>
    ''' Data must hold every key read below. A missing key makes the indexer throw
    ''' KeyNotFoundException, the Catch reports it, the controls filled before that point keep their
    ''' new values, and this call does not set StatusInit to True.
    ''' </summary>
    Public Sub Edit_Init(Data As Concurrent.ConcurrentDictionary(Of String, String))
        Try
            ' Dropping any earlier pick means a later Accept sends no avatar unless the user picks
            ' a file again.
            newAvatarPath = ""
            ' Clears the message left by a previous load or save.
            Me.Dispatcher.Invoke(Sub() DataErr.Text = "")
            Me.Dispatcher.Invoke(Sub()
                                     Me.NickBox.Text = Data("Ник")
                                 End Sub)

            ' Comparing a string with True makes VB convert the string to Boolean. Text it cannot
            ' convert throws InvalidCastException, which the Catch below handles. Each box is set
            ' to the loaded value, checked or cleared.
            Dim hideEmail As Boolean = (Data("Скрывать Email") = True)
            Me.Dispatcher.Invoke(Sub() Me.EmailCheck.IsChecked = hideEmail)
            Dim hideInOut As Boolean = (Data("Скрывать дату ВВ") = True)
            Me.Dispatcher.Invoke(Sub() Me.InOutCheck.IsChecked = hideInOut)
            Dim hideFriends As Boolean = (Data("Скрывать друзей") = True)
            Me.Dispatcher.Invoke(Sub() Me.FriendCheck.IsChecked = hideFriends)
            Dim hideCoins As Boolean = (Data("Скрывать FS-Coins") = True)
            Me.Dispatcher.Invoke(Sub() Me.CoinsCheck.IsChecked = hideCoins)
            Dim loyalty As Boolean = (Data("Лояльность") = True)
            Me.Dispatcher.Invoke(Sub() Me.LoyaltyCheck.IsChecked = loyalty)

            ' "0" shows the bundled placeholder image and needs no Код. "-1" passes the name "uAv"
            ' to LoadImage, the same name the Accept worker uploads under after a new pick. Any
            ' other value is passed to LoadImage as the picture name itself. The last two cases
            ' both pass Data("Код").
            If Data("Аватар") = "0" Then
                Me.Dispatcher.Invoke(Sub()
                                         Me.Avatar.SetImage(New Uri("/TalmeLin;component/Images/Design/NoAvatar.png", UriKind.Relative), 0)
                                     End Sub)
            ElseIf Data("Аватар") = "-1" Then
                Me.Avatar.LoadImage(6, 4, 0, Data("Код"), "uAv", 0)
            Else
                Me.Avatar.LoadImage(6, 4, 0, Data("Код"), Data("Аватар"), 0)
            End If
            Me.Dispatcher.Invoke(Sub()
                                     Me.NameBox.Text = Data("Имя")
                                 End Sub)
            Me.Dispatcher.Invoke(Sub()
                                     Me.FamilyBox.Text = Data("Фамилия")
                                 End Sub)
            Me.Dispatcher.Invoke(Sub()
                                     Me.OtchestvoBox.Text = Data("Отчество")
                                 End Sub)
            Me.Dispatcher.Invoke(Sub()
                                     Me.DateBirthBox.Text = Data("Дата рождения")
                                 End Sub)

            ' "М" selects the male button and "Ж" the female one. Any other value, including an
            ' empty one, leaves both buttons unchecked.
            If Data("Пол") = "М" Then
                Me.Dispatcher.Invoke(Sub()
                                         PolMRadio.IsChecked = True
                                     End Sub)
            ElseIf Data("Пол") = "Ж" Then
                Me.Dispatcher.Invoke(Sub()
                                         PolWRadio.IsChecked = True
                                     End Sub)
            Else
                Me.Dispatcher.Invoke(Sub()
                                         PolMRadio.IsChecked = False
                                         PolWRadio.IsChecked = False
                                     End Sub)
            End If
            Me.Dispatcher.Invoke(Sub()
                                     Me.SiteBox.Text = Data("Сайт")
                                 End Sub)
            Me.Dispatcher.Invoke(Sub()
                                     Me.AddressBox.Text = Data("Адрес")
                                 End Sub)
            ' Reached only when every key existed and every conversion succeeded.
            StatusInit = True
        Catch ex As Exception
            ' The detailed text goes to the console log and a shorter one to DataErr. The
            ' exception is not rethrown, so a caller learns of the failure only through DataErr
            ' and StatusInit.
            ModFS.Console.WriteConsole($"Ошибка 27: Ошибка загрузки данных редактирования профиля. Причина - {ex.Message}", 1, 0)
            Me.Dispatcher.Invoke(Sub() DataErr.Text = "Ошибка загрузки данных редактирования")
        End Try
    End Sub

    ''' <summary>
    ''' Only stores and previews the chosen file; its existence and size are checked later, when
    ''' Accept runs. Cancelling the dialog leaves any earlier pick in place.
    ''' </summary>
    Private Sub myAvatar_MouseLeftButtonDown(ByVal sender As System.Object, ByVal e As MouseButtonEventArgs) Handles Avatar.MouseLeftButtonDown

        Dim openFileDialog As New Microsoft.Win32.OpenFileDialog()
        ' The one-megabyte note is only label text; the limit is enforced in
        ' EditProfileAccept_Click.
        openFileDialog.Filter = "Изображения (не больше 1 МБ.)|*.gif;*.png;*.jpg"
        If openFileDialog.ShowDialog() = True Then
            newAvatarPath = openFileDialog.FileName
            Me.Avatar.SetImage(newAvatarPath, 0)
        End If
    End Sub

    ''' <summary>
    ''' Both buttons are disabled first so a second click cannot start another worker while this one
    ''' runs, and every path that stops on an error enables them again. The work runs on the thread
    ''' pool so the UI stays responsive during the network calls and the blocking wait for the
    ''' upload. Each control access is marshalled back with Dispatcher.Invoke, which returns only
    ''' after the UI thread has run the delegate.
    ''' </summary>
    Private Sub EditProfileAccept_Click(sender As Object, e As RoutedEventArgs) Handles AcceptButton.Click
        Me.AcceptButton.IsEnabled = False
        Me.CancelButton.IsEnabled = False
        System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   ' Holds the text of the field being checked. It is
                                                   ' filled inside Dispatcher.Invoke because control
                                                   ' text may only be read on the UI thread, and Invoke
                                                   ' returns only after the assignment is done.
                                                   Dim LoadData As String = ""
                                                   Me.Dispatcher.Invoke(Sub()
                                                                            ' Resets the highlight left by an earlier failed
                                                                            ' attempt; only these five boxes can be highlighted
                                                                            ' by the checks below.
                                                                            Me.NickBox.Background = Brushes.Gainsboro
                                                                        End Sub)
                                                   Me.Dispatcher.Invoke(Sub()
                                                                            Me.FamilyBox.Background = Brushes.Gainsboro
                                                                        End Sub)
                                                   Me.Dispatcher.Invoke(Sub()
                                                                            Me.NameBox.Background = Brushes.Gainsboro
                                                                        End Sub)
                                                   Me.Dispatcher.Invoke(Sub()
                                                                            Me.OtchestvoBox.Background = Brushes.Gainsboro
                                                                        End Sub)
                                                   Me.Dispatcher.Invoke(Sub()
                                                                            Me.DateBirthBox.Background = Brushes.Gainsboro
                                                                        End Sub)
                                                   ' Checked before any text validation, so a missing
                                                   ' or oversized file stops the save even when every
                                                   ' field is valid.
                                                   If Not String.IsNullOrEmpty(newAvatarPath) Then
                                                       ' The file can be moved or deleted between picking
                                                       ' it and pressing Accept, so its existence is
                                                       ' checked again here.
                                                       If Not FileIO.FileSystem.FileExists(newAvatarPath) Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Файл аватарки не найден. Выберите другое изображение")
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       ElseIf FileIO.FileSystem.GetFileInfo(newAvatarPath).Length > 1048576 Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Размер аватарки не должен превышать 1-го мегабайта. Выберите другое изображение")
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       End If
                                                   End If
                                                   ' Writing the trimmed nick back to the box means
                                                   ' both the checks and the value sent later have no
                                                   ' surrounding spaces.
                                                   Me.Dispatcher.Invoke(Sub() NickBox.Text = NickBox.Text.Trim)

                                                   Me.Dispatcher.Invoke(Sub() LoadData = Me.NickBox.Text)
                                                   ' This checks only the first character, which must
                                                   ' be a letter from one of the two alphabets. An
                                                   ' empty nick also fails here and gets the "digit"
                                                   ' message. Ё and ё lie outside а-я, so they are
                                                   ' listed separately.
                                                   Dim RegWord As New Text.RegularExpressions.Regex("(^[а-яА-ЯёЁ])|(^[a-zA-Z])") 'Одинаковые раскладки слова
                                                   ' Whole-string check: the text may mix digits and
                                                   ' underscores with letters of one alphabet only.
                                                   ' "Иван_2" and "Ivan_2" pass, while "Ivanов" fails
                                                   ' because it holds letters of both; spaces and
                                                   ' hyphens also fail.
                                                   Dim RegWordRaz As New Text.RegularExpressions.Regex("(^[а-яА-ЯёЁ_0-9]+$)|(^[a-zA-Z_0-9]+$)") 'Одинаковые раскладки слова

                                                   Dim R As Text.RegularExpressions.Regex
                                                   Dim M As Text.RegularExpressions.Match
                                                   R = RegWord
                                                   M = R.Match(LoadData)
                                                   ' Each failed check follows the same pattern: a
                                                   ' message in DataErr, the box turned Bisque, both
                                                   ' buttons enabled again, and Exit Sub, so only the
                                                   ' first failing field is reported.
                                                   If M.Success = False Then
                                                       Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Ник не должен начинаться с цифры!")
                                                       Me.Dispatcher.Invoke(Sub() NickBox.Background = Brushes.Bisque)
                                                       Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                       Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                       Exit Sub
                                                   Else
                                                       R = RegWordRaz
                                                       M = R.Match(LoadData)
                                                       If M.Success = False Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Запрещено чередование раскладок в нике!")
                                                           Me.Dispatcher.Invoke(Sub() NickBox.Background = Brushes.Bisque)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       ElseIf LoadData.ToLower = "администратор" Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Нельзя использовать ник ""Администратор""")
                                                           Me.Dispatcher.Invoke(Sub() NickBox.Background = Brushes.Bisque)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       End If
                                                   End If
                                                   ' Surname, first name and patronymic are optional:
                                                   ' an empty box skips the check, while any text must
                                                   ' pass RegWordRaz. Site and address get no checks at
                                                   ' all.
                                                   Me.Dispatcher.Invoke(Sub() LoadData = Me.FamilyBox.Text)
                                                   If LoadData <> "" Then
                                                       R = RegWordRaz
                                                       M = R.Match(LoadData)
                                                       If M.Success = False Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Запрещено чередование раскладок в фамилии!")
                                                           Me.Dispatcher.Invoke(Sub() FamilyBox.Background = Brushes.Bisque)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       End If
                                                   End If
                                                   Me.Dispatcher.Invoke(Sub() LoadData = Me.NameBox.Text)
                                                   If LoadData <> "" Then
                                                       R = RegWordRaz
                                                       M = R.Match(LoadData)
                                                       If M.Success = False Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Запрещено чередование раскладок в имени!")
                                                           Me.Dispatcher.Invoke(Sub() NameBox.Background = Brushes.Bisque)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       End If
                                                   End If
                                                   Me.Dispatcher.Invoke(Sub() LoadData = Me.OtchestvoBox.Text)
                                                   If LoadData <> "" Then
                                                       R = RegWordRaz
                                                       M = R.Match(LoadData)
                                                       If M.Success = False Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Запрещено чередование раскладок в отчестве!")
                                                           Me.Dispatcher.Invoke(Sub() OtchestvoBox.Background = Brushes.Bisque)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       End If
                                                   End If
                                                   ' The pattern is anchored, so the whole text must
                                                   ' be a dd.mm.yyyy date. Day 00 and
                                                   ' months outside 01-12 fail, but the day is not
                                                   ' checked against the month, so 31.02.2000 passes.
                                                   Dim RegWord2 As New Text.RegularExpressions.Regex("^((0[1-9]|1[0-9]|2[0-9]|3[01])\.(0[1-9]|1[012])\.[0-9]{4})$") 'Дата рождения

                                                   ' An empty birth date is allowed and is sent as an
                                                   ' empty string.
                                                   Me.Dispatcher.Invoke(Sub() LoadData = Me.DateBirthBox.Text)
                                                   If LoadData <> "" Then
                                                       R = RegWord2
                                                       M = R.Match(LoadData)
                                                       If M.Success = False Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль не сохранен:" & vbCrLf & "Неправельно введена дата рождения. Пример - 25.08.1990")
                                                           Me.Dispatcher.Invoke(Sub() DateBirthBox.Background = Brushes.Bisque)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub
                                                       End If
                                                   End If
                                                   Me.Dispatcher.Invoke(Sub() DataErr.Text = "Сохранение данных...")
                                                   Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("SaveProfile", "Сохранение данных...", 250, 235, 255, 240))

                                                   Dim UpdAvatar As New LoadUpdTCP

                                                   ' Аватар is sent only when a new file was picked,
                                                   ' with the value "-1" that Edit_Init later turns
                                                   ' into a load by the name "uAv". Otherwise the key
                                                   ' is left out of the query.
                                                   If Not String.IsNullOrEmpty(newAvatarPath) Then
                                                       UpdAvatar.DataQuery.TryAdd("Аватар", "-1")
                                                   End If
                                                   ' All values are read in one Invoke, so the set that
                                                   ' is sent comes from the controls at a single
                                                   ' moment.
                                                   Me.Dispatcher.Invoke(Sub()
                                                                            UpdAvatar.DataQuery.TryAdd("Ник", Me.NickBox.Text)
                                                                            UpdAvatar.DataQuery.TryAdd("Имя", Me.NameBox.Text)
                                                                            UpdAvatar.DataQuery.TryAdd("Фамилия", Me.FamilyBox.Text)
                                                                            UpdAvatar.DataQuery.TryAdd("Отчество", Me.OtchestvoBox.Text)

                                                                            ' This code already runs on the UI thread, so the
                                                                            ' inner Invoke runs its delegate at once rather than
                                                                            ' queuing it. Пол is added only when one radio
                                                                            ' button is checked; with neither checked, the key
                                                                            ' is absent.
                                                                            Me.Dispatcher.Invoke(Sub()
                                                                                                     If Me.PolMRadio.IsChecked = True OrElse Me.PolWRadio.IsChecked = True Then
                                                                                                         If Me.PolMRadio.IsChecked = True Then
                                                                                                             UpdAvatar.DataQuery.TryAdd("Пол", "М")
                                                                                                         Else
                                                                                                             UpdAvatar.DataQuery.TryAdd("Пол", "Ж")
                                                                                                         End If
                                                                                                     End If
                                                                                                 End Sub)

                                                                            UpdAvatar.DataQuery.TryAdd("Дата рождения", Me.DateBirthBox.Text)
                                                                            ' The check boxes' IsChecked values are passed as
                                                                            ' they are, without conversion to text.
                                                                            UpdAvatar.DataQuery.TryAdd("Скрывать Email", Me.EmailCheck.IsChecked)
                                                                            UpdAvatar.DataQuery.TryAdd("Сайт", Me.SiteBox.Text)

                                                                            UpdAvatar.DataQuery.TryAdd("Адрес", Me.AddressBox.Text)
                                                                            UpdAvatar.DataQuery.TryAdd("Скрывать дату ВВ", Me.InOutCheck.IsChecked)
                                                                            UpdAvatar.DataQuery.TryAdd("Скрывать друзей", Me.FriendCheck.IsChecked)
                                                                            UpdAvatar.DataQuery.TryAdd("Скрывать FS-Coins", Me.CoinsCheck.IsChecked)
                                                                            UpdAvatar.DataQuery.TryAdd("Лояльность", Me.LoyaltyCheck.IsChecked)
                                                                        End Sub)

                                                   ' The profile fields are sent before the avatar, so
                                                   ' this request has already succeeded when the upload
                                                   ' runs, and a failed upload leaves only the picture
                                                   ' unsent.
                                                   If UpdAvatar.SendQuery("updprofile") = False Then
                                                       ' The text from UpdAvatar.ErrData is shown and
                                                       ' logged. newAvatarPath is kept, so the next Accept
                                                       ' sends the same file again.
                                                       Me.Dispatcher.Invoke(Sub() DataErr.Text = "Не удалось загрузить профиль. " & UpdAvatar.ErrData)
                                                       Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("SaveProfile", "Не удалось загрузить профиль", 3, 235, 255, 240))
                                                       ModFS.Console.WriteConsole("Не удалось загрузить профиль" & UpdAvatar.ErrData, 1, 0)
                                                       Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                       Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                       Exit Sub

                                                   End If

                                                   If Not String.IsNullOrEmpty(newAvatarPath) Then
                                                       Me.Dispatcher.Invoke(Sub() DataErr.Text = "Сохранение аватарки...")
                                                       Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("SaveProfile", "Сохранение аватарки...", 250, 235, 255, 240))
                                                       Dim LoadTCP As New AutoResetEvent(False)
                                                       Dim LoadTCPFile As New FileWorkTCP.TCPFile(ModFS.GlobalDownMessageEl) With {.ResetEvent = LoadTCP}
                                                       ' Snapshot of the path. The Avatar click handler can
                                                       ' still change newAvatarPath while the upload runs,
                                                       ' and the later CompareExchange compares against
                                                       ' this snapshot.
                                                       Dim sentAvatarPath As String = newAvatarPath
                                                       ' Uploads the file under the name "uAv" with the ID
                                                       ' from ModFS.UserClient.myID.
                                                       LoadTCPFile.Send(ModFS.BufferTCPFiles, 6, 4, ModFS.UserClient.myID, 0, "uAv", sentAvatarPath)
                                                       ' WaitOne has no timeout, so this worker stays
                                                       ' blocked until LoadTCP, given to LoadTCPFile as its
                                                       ' ResetEvent, is set.
                                                       LoadTCP.WaitOne()
                                                       ' Only ErrorExec counts as failure; any other status
                                                       ' after the wait is treated as success.
                                                       If LoadTCPFile.NowStatus = FileWorkTCP.TypeEvent.ErrorExec Then
                                                           Me.Dispatcher.Invoke(Sub() DataErr.Text = "Ошибка сохранения аватарки.")
                                                           Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("SaveProfile", "Ошибка сохранения аватарки!", 3, 255, 180, 180))
                                                           ModFS.Console.WriteConsole("Ошибка сохранения аватарки", 1, 0)
                                                           Me.Dispatcher.Invoke(Sub() AcceptButton.IsEnabled = True)
                                                           Me.Dispatcher.Invoke(Sub() CancelButton.IsEnabled = True)
                                                           Exit Sub

                                                       End If
                                                       ' This is cleared only after a successful upload,
                                                       ' and only if no other file was picked meanwhile.
                                                       ' After a failed upload the path is kept, so the
                                                       ' next Accept sends "-1" again and retries the same
                                                       ' file.
                                                       Interlocked.CompareExchange(newAvatarPath, "", sentAvatarPath)
                                                   End If

                                                   Me.Dispatcher.Invoke(Sub() DataErr.Text = "Профиль сохранен!")
                                                   Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("SaveProfile", "Профиль сохранен!", 1, 235, 255, 240))

                                                   ' Reached only when the profile query and, if a file
                                                   ' was picked, the upload have both succeeded. The
                                                   ' buttons are not enabled again on this path.
                                                   RaiseEvent SaveComplete()

                                               End Sub)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click

    End Sub
End Class
