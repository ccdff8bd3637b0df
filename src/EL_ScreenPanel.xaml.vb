' Shows a material's image set in the Gen panel, loads it from the server, and lets the user edit
' it: add local files, delete with right-click, and reorder by dragging. ImagesList is the model
' behind the panel. Each entry keeps the image's server index (Position, or -1 if not yet
' uploaded), its target index (PositionNew), and its isOld and isDelete flags. Edits change only
' the panel and these flags. SaveImages later turns them into server calls in a fixed order:
' deletions, then renames, then uploads. Switching Editor off before saving throws the edits away.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports TalmeLin.ModFS
Imports TalmeLin.FileWorkTCP

Public Class El_ScreenPanel

    ''' <summary>
    ''' Backing field for Editor; it decides whether clicks edit the set or open the viewer.
    ''' </summary>
    Private EditStatus As Boolean
    ''' <summary>
    ''' One entry per image the panel knows about, including images marked for deletion that are no
    ''' longer in Gen. Entries are read, changed and written back by index, so changes made to a
    ''' loop copy do not reach the list.
    ''' </summary>
    Public ImagesList As New List(Of El_EditLogo.ImageData)
    ''' <summary>
    ''' These values identify the material on the server. They go into every load, delete, rename
    ''' and upload request, and PrefixImage plus an index forms each file name.
    ''' </summary>
    Public Razdel, Podrazdel, ImageCount As Byte, UserID, MaterialID As Integer, PrefixImage As String
    ''' <summary>
    ''' Passed to image decoding as the preview size.
    ''' </summary>
    Public DecoderSize As Integer = 160

    Public Sub New()
        InitializeComponent()
        ' Font sizes are run through getVSize once at construction so the controls scale with the
        ' display.
        ButtonAddScr.FontSize = getVSize(ButtonAddScr.FontSize)
        DescrText.FontSize = getVSize(DescrText.FontSize)
        ErrorText.FontSize = getVSize(ErrorText.FontSize)
    End Sub

    ''' <summary>
    ''' Resets the panel and loads ImgCount existing images. With prefix P they are named P0 to
    ''' P(ImgCount-1). Each starts as old with Position and PositionNew equal to its index. UI work
    ''' goes through the Dispatcher, so the method can be called from a worker thread.
    ''' </summary>
    Public Sub Init(ByVal R As Byte, ByVal PR As Byte, ByVal U As Integer, ByVal M As Integer, ByVal ImgCount As Byte, ByVal SizePrew As Integer, Optional NameImg As String = "")
        Razdel = R
        Podrazdel = PR
        UserID = U
        MaterialID = M
        ImageCount = ImgCount
        DecoderSize = SizePrew
        PrefixImage = NameImg
        ImagesList.Clear()
        Me.Dispatcher.Invoke(Sub() Gen.Children.Clear())
        If ImgCount <> 0 Then
            For x = 0 To ImgCount - 1
                Dim NewImageData As New El_EditLogo.ImageData()
                NewImageData.isOld = True : NewImageData.Position = x : NewImageData.PositionNew = x
                ' Copies the loop index so the lambda loads the image for this iteration.
                Dim curX As Integer = x
                Me.Dispatcher.Invoke(Sub()
                                         NewImageData.ThisImage = New TCPImage With {.BorderVisible = True, .Margin = New Thickness(5, 5, 5, 5)}
                                         NewImageData.ThisImage.LoadImage(Razdel, Podrazdel, MaterialID, UserID, NameImg & curX, DecoderSize)
                                         ImagesList.Add(NewImageData)
                                         Gen.Children.Add(NewImageData.ThisImage)
                                         ' Every image gets the right-click handler; it does
                                         ' nothing unless Editor is on.
                                         AddHandler NewImageData.ThisImage.MouseRightButtonDown, AddressOf EditImages_MouseRightButtonDown
                                     End Sub)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Counts images not marked for deletion, including new ones that are not yet uploaded.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Dim x As Integer = 0
            For Each ATC In ImagesList
                If ATC.isDelete = False Then x += 1
            Next
            Return x
        End Get
    End Property

    Public Sub Clear()
        ' Assigning Nothing sets the numeric fields to zero, DecoderSize included, so Init must
        ' run again before the panel can load or save.
        Razdel = Nothing : Podrazdel = Nothing : UserID = Nothing : MaterialID = Nothing : ImageCount = Nothing : DecoderSize = Nothing : PrefixImage = "" : ImagesList.Clear()
        Me.Dispatcher.Invoke(Sub() Gen.Children.Clear())
    End Sub

    ''' <summary>
    ''' Right-click delete. A new image (Position -1) has no server file, so its entry is dropped.
    ''' An old image is only flagged, so that SaveImages can send a FileDelete for it.
    ''' </summary>
    Private Sub EditImages_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Not Editor Then Exit Sub
        Dim thisIMG As TCPImage = sender
        ' The panel index is taken before the image is removed. Entries after it then move down by
        ' one, keeping PositionNew in step with the panel until SaveImages recomputes it.
        Dim clickedIndex As Integer = Gen.Children.IndexOf(thisIMG), removeIndex As Integer = -1
        For I = 0 To ImagesList.Count - 1
            If ImagesList(I).ThisImage Is thisIMG Then
                Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                If CurTag.Position = -1 Then
                    removeIndex = I
                Else
                    CurTag.isDelete = True
                End If
                ImagesList(I) = CurTag
            End If
        Next
        If removeIndex <> -1 Then ImagesList.RemoveAt(removeIndex)
        For I = 0 To ImagesList.Count - 1
            If ImagesList(I).PositionNew > clickedIndex Then
                Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                CurTag.PositionNew -= 1
                ImagesList(I) = CurTag
            End If
        Next
        Gen.Children.Remove(thisIMG)
    End Sub
    ''' <summary>
    ''' Outside edit mode, a click on a loaded image opens the shared viewer on all of the panel's
    ''' images.
    ''' </summary>
    Private Sub Gen_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Gen.MouseDown
        If Editor Then Exit Sub
        ' This local Gen is the clicked image and hides the panel field, which is why Me.Gen is
        ' used for the children below.
        Dim Gen As TCPImage = TryCast(e.Source, TCPImage)
        If Gen Is Nothing OrElse String.IsNullOrEmpty(Gen.PathToPic) Then Exit Sub
        GlobalImageShowerEl.Show(Me.Gen.Children, Gen)
    End Sub
#Region "Drag"

    Private Sub EditImages_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Gen.MouseLeftButtonDown
        If Not Editor Then Exit Sub
        Dim srcTCPI As TCPImage = TryCast(e.Source, TCPImage)
        If srcTCPI Is Nothing Then Exit Sub
        ' The dragged TCPImage itself is the drag payload, so DragEnter can find it among Gen's
        ' children.
        Dim thisTCPI As New DataObject(DataFormats.Serializable, srcTCPI)
        DragDrop.DoDragDrop(e.Source, thisTCPI, DragDropEffects.Move)
    End Sub

    ''' <summary>
    ''' Reordering happens live. Each time the drag enters another image, the dragged one is moved
    ''' to that image's index. The drop itself does nothing more, and the order is read back from
    ''' the panel in SaveImages.
    ''' </summary>
    Private Sub EditImages_DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles Gen.DragEnter
        If Not Editor Then Exit Sub
        Dim ThisTCPI As TCPImage = e.Data.GetData(DataFormats.Serializable)
        Dim NewPos As Integer = Gen.Children.IndexOf(e.Source), CurPos As Integer = Gen.Children.IndexOf(ThisTCPI)
        ' If the hovered element or the dragged image is not a direct child of Gen, IndexOf
        ' returns -1 and nothing moves.
        If CurPos = -1 Or NewPos = -1 Then Exit Sub
        If Not CurPos = NewPos Then Gen.Children.RemoveAt(CurPos) : Gen.Children.Insert(NewPos, ThisTCPI)
    End Sub

#End Region

    ''' <summary>
    ''' Adds chosen files as new images with Position -1, placed at the end of the panel, with
    ''' PositionNew set to that index.
    ''' </summary>
    Private Sub ButtonAddScr_Click(sender As Object, e As RoutedEventArgs) Handles ButtonAddScr.Click
        Try
            Dim files As Queue(Of String) = MFD_SelectImagesDialog(0), IsErrFiles As Boolean
            If files.Count > 0 Then
                Do Until files.Count = 0
                    Dim file As String = files.Dequeue
                    ' Empty entries from the dialog count as rejected files. They are skipped, and
                    ' one warning is shown after the loop.
                    If String.IsNullOrEmpty(file) Then
                        IsErrFiles = True
                    Else
                        ' A file whose path is already in ImagesList is skipped without a message,
                        ' so an upload never sends the same path twice.
                        Dim IsDouble As Boolean = False
                        For Each it In ImagesList
                            If it.PathTo = file Then IsDouble = True
                        Next
                        If Not IsDouble Then
                            Dim NewImageData As New El_EditLogo.ImageData With {.PathTo = file, .Position = -1}
                            NewImageData.ThisImage = New TCPImage With {.Margin = New Thickness(5, 5, 5, 5)}
                            NewImageData.ThisImage.SetImage(file, DecoderSize)
                            AddHandler NewImageData.ThisImage.MouseRightButtonDown, AddressOf EditImages_MouseRightButtonDown
                            Gen.Children.Add(NewImageData.ThisImage)
                            NewImageData.PositionNew = Gen.Children.Count - 1
                            ImagesList.Add(NewImageData)
                        End If
                    End If
                Loop
                If IsErrFiles Then ErrorText.ShowMessage("Не все изображения были добавлены. Проверьте пути до файлов и помните - размер не должен превышать 5 Мб.", 5)
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 34: Не удалось добавить изображения. " & ex.Message, 1)
            GlobalMessageEl.ShowMessage("Ошибка 34: Не удалось добавить изображения", "Ошибка FS Visio")
        End Try
    End Sub

    ''' <summary>
    ''' Turning the editor on hides the borders and shows the add controls. Turning it off discards
    ''' unsaved edits: the panel is rebuilt from the old images in ImagesList order, new images are
    ''' dropped, and every delete flag is cleared.
    ''' </summary>
    Public Property Editor As Boolean
        Get
            Return EditStatus
        End Get
        Set(value As Boolean)
            EditStatus = value
            If value Then
                For Each AddElements In Gen.Children
                    Dim x As TCPImage = AddElements
                    x.BorderVisible = False
                Next
                ButtonAddScr.Visibility = Visibility.Visible
                ErrorText.Visibility = Visibility.Visible
                DescrText.Visibility = Visibility.Visible
            Else
                Gen.Children.Clear()
                Dim ThisListINT As New List(Of El_EditLogo.ImageData)
                For Each it As El_EditLogo.ImageData In ImagesList
                    If it.isOld Then
                        it.isDelete = False
                        it.ThisImage.BorderVisible = True
                        Gen.Children.Add(it.ThisImage)
                    Else
                        ThisListINT.Add(it)
                    End If
                Next
                ' New entries are collected first and removed afterwards, because the list cannot
                ' change while the loop above is going through it.
                For Each it In ThisListINT
                    ImagesList.Remove(it)
                Next
                ' The delete flags are cleared through indexed write-back so the change stays in
                ' the list.
                For I = 0 To ImagesList.Count - 1
                    Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                    CurTag.isDelete = False
                    ImagesList(I) = CurTag
                Next
                ButtonAddScr.Visibility = Visibility.Collapsed
                ErrorText.Visibility = Visibility.Collapsed
                DescrText.Visibility = Visibility.Collapsed
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends the pending edits to the server and returns False at the first failed request, leaving
    ''' the error shown. It blocks while uploading and touches the UI only through the Dispatcher,
    ''' so it is meant to run off the UI thread.
    ''' </summary>
    Public Function SaveImages() As Boolean
        Dim TCPImages As New List(Of TCPImage)
        ' The current panel order becomes the target: each image's PositionNew is set to its index
        ' in Gen. Images deleted from the panel keep their old value.
        Me.Dispatcher.Invoke(Sub() TCPImages = Gen.Children.OfType(Of TCPImage)().ToList())
        For tc = 0 To TCPImages.Count - 1
            For I = 0 To ImagesList.Count - 1
                If ImagesList(I).ThisImage Is TCPImages(tc) Then
                    Dim a As El_EditLogo.ImageData = ImagesList(I)
                    a.PositionNew = tc
                    ImagesList(I) = a
                    Exit For
                End If
            Next
        Next

        ' Deletions go first, so a later rename can take a freed name. Each request deletes
        ' PrefixImage plus the original Position.
        Dim DeleleImages As New List(Of El_EditLogo.ImageData)
        For Each it As El_EditLogo.ImageData In ImagesList
            If it.isDelete Then DeleleImages.Add(it)
        Next

        Dim icount As Integer = 0
        For Each it In DeleleImages
            icount += 1
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("ElSave", "Удаляем изображение " & icount & "/" & DeleleImages.Count & "...", 250, 235, 255, 240))
            Dim SendCommand As New LoadUpdTCP
            SendCommand.DataQuery.TryAdd("Раздел", Razdel.ToString)
            SendCommand.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            SendCommand.DataQuery.TryAdd("Пользователь", UserID.ToString)
            SendCommand.DataQuery.TryAdd("Код материала", MaterialID.ToString)
            SendCommand.DataQuery.TryAdd("Имя", PrefixImage & it.Position)
            If Not SendCommand.SendQuery("FileDelete") Then
                Me.Dispatcher.Invoke(Sub()
                                         GlobalDownMessageEl.SetMessage("ElSave", "Ошибка удаления изображения!", 3, 255, 180, 180)
                                         GlobalMessageEl.ShowMessage("При удалении изображения материала сервер прислал ошибку:" & vbNewLine & SendCommand.ErrData, "Ошибка FS Visio")
                                     End Sub)
                Console.WriteConsole("Ошибка удаления файла изображения на сервере: " & SendCommand.ErrData, 1)
                Return False
            End If
            ' An NF reply (file not found) is only logged; the entry is still removed, since the
            ' file is gone either way.
            If SendCommand.InDataHash.ContainsKey("NF") Then Console.WriteConsole("Ошибка удаления изображения на сервере, файл не существует.", 1)
            ImagesList.Remove(it)
        Next

        ' Old images whose target index differs from their current one need a rename. The queue is
        ' handled from its head, and handled entries are removed.
        Dim ImagesChangeSort As New List(Of El_EditLogo.ImageData)
        For Each it In ImagesList
            If it.isOld And it.Position <> it.PositionNew Then ImagesChangeSort.Add(it)
        Next
        icount = 0 : Dim allcount = ImagesChangeSort.Count
        Do Until ImagesChangeSort.Count = 0
            icount += 1
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("ElSave", "Меняем порядок изображения " & icount & "/" & allcount & "...", 250, 235, 255, 240))
            Dim curIT = ImagesChangeSort(0)
            Dim SendCommand As New LoadUpdTCP
            SendCommand.DataQuery.TryAdd("Раздел", Razdel.ToString)
            SendCommand.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            SendCommand.DataQuery.TryAdd("Пользователь", UserID.ToString)
            SendCommand.DataQuery.TryAdd("Код материала", MaterialID.ToString)
            ' The "<>" key is sent with the rename. When the reply also contains "<>", the code
            ' treats the two names as swapped and updates both entries.
            SendCommand.DataQuery.TryAdd("<>", "")
            SendCommand.DataQuery.TryAdd("Имя", PrefixImage & curIT.Position)
            SendCommand.DataQuery.TryAdd("Новое имя", PrefixImage & curIT.PositionNew)
            If Not SendCommand.SendQuery("FileRename") Then
                Me.Dispatcher.Invoke(Sub()
                                         GlobalDownMessageEl.SetMessage("ElSave", "Ошибка изменения порядка изображения!", 3, 255, 180, 180)
                                         GlobalMessageEl.ShowMessage("При изменении порядка изображения сервер прислал ошибку:" & vbNewLine & SendCommand.ErrData, "Ошибка FS Visio")
                                     End Sub)
                Console.WriteConsole("Ошибка изменения порядка изображения на сервере: " & SendCommand.ErrData, 1)
                Return False
            End If
            If SendCommand.InDataHash.ContainsKey("NF") Then
                Me.Dispatcher.Invoke(Sub()
                                         GlobalDownMessageEl.SetMessage("ElSave", "Ошибка изменения порядка изображения!", 3, 255, 180, 180)
                                         GlobalMessageEl.ShowMessage("Не найдено изображение на сервере для изменения порядка", "Ошибка изменения изображения")
                                     End Sub)
                Console.WriteConsole("Ошибка изменения порядка изображения на сервере: Не найдено изображение на сервере", 1)
                Return False
            End If
            ImagesChangeSort.Remove(curIT)
            ' After a swap, the renamed entry takes its new index, and the image that held the
            ' target name now sits at curIT.Position. Example: images 0 and 1 trade places, so the
            ' queue is [0→1, 1→0]. Renaming 0→1 sets the first to Position 1. The second now sits
            ' at 0, which is already its PositionNew, so it leaves the queue and one request does
            ' the whole swap.
            If SendCommand.InDataHash.ContainsKey("<>") Then
                For I = 0 To ImagesList.Count - 1
                    If ImagesList(I).isOld Then
                        If ImagesList(I).Position = curIT.Position Then
                            Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                            CurTag.Position = CurTag.PositionNew
                            ImagesList(I) = CurTag
                        ElseIf ImagesList(I).Position = curIT.PositionNew Then
                            ' Queue entries are removed by value, so they match the list entry
                            ' only while their fields are still identical.
                            If ImagesList(I).PositionNew = curIT.Position Then
                                ImagesChangeSort.Remove(ImagesList(I))
                                Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                                CurTag.Position = CurTag.PositionNew
                                ImagesList(I) = CurTag
                                Continue For
                            End If
                            ' The displaced image is not in its final place yet, so its queued
                            ' copy is given its new current index (curIT.Position) before it gets
                            ' its own rename.
                            For II = 0 To ImagesChangeSort.Count - 1
                                If ImagesChangeSort(II).Position = curIT.PositionNew Then
                                    Dim CurTag As El_EditLogo.ImageData = ImagesChangeSort(II)
                                    CurTag.Position = curIT.Position
                                    ImagesChangeSort(II) = CurTag
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                Next
            Else
                ' Without "<>" in the reply, only the renamed entry changes index.
                For I = 0 To ImagesList.Count - 1
                    If ImagesList(I).isOld Then
                        If ImagesList(I).Position = curIT.Position Then
                            Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                            CurTag.Position = CurTag.PositionNew
                            ImagesList(I) = CurTag
                            Exit For
                        End If
                    End If
                Next
            End If
        Loop


        ' The same list is reused for new images that are not yet uploaded; each gets the name
        ' PrefixImage plus its PositionNew.
        DeleleImages.Clear()
        For Each it As El_EditLogo.ImageData In ImagesList
            If Not it.isOld And it.Position = -1 Then DeleleImages.Add(it)
        Next

        icount = 0
        For Each it In DeleleImages
            icount += 1
            Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("ElSave", "Сохраняем изображение " & icount & "/" & DeleleImages.Count & "...", 250, 235, 255, 240))
            ' Send runs asynchronously; the AutoResetEvent blocks this thread until the transfer
            ' signals, so NowStatus can be checked afterwards.
            Dim VDImage As New System.Threading.AutoResetEvent(False)
            Dim ThisSender As New TCPFile(GlobalDownMessageEl) With {.ResetEvent = VDImage}
            ThisSender.Send(BufferTCPFiles, Razdel, Podrazdel, UserID, MaterialID, PrefixImage & it.PositionNew, it.PathTo)
            VDImage.WaitOne()
            If ThisSender.NowStatus = TypeEvent.ErrorExec Then Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.SetMessage("ElSave", "Ошибка сохранения изображения!", 3, 255, 180, 180)) : Console.WriteConsole("Ошибка сохранения изображения материала: " & ThisSender.StatusDescr, 1) : Return False
            For I = 0 To ImagesList.Count - 1
                ' The uploaded entry is found again by Position -1 and path; paths are unique
                ' because duplicates were skipped when adding. Marking it old lets a later save
                ' rename or delete it.
                If ImagesList(I).Position = -1 And ImagesList(I).PathTo = it.PathTo Then
                    Dim CurTag As El_EditLogo.ImageData = ImagesList(I)
                    CurTag.Position = CurTag.PositionNew : CurTag.isOld = True
                    ImagesList(I) = CurTag
                    Exit For
                End If
            Next
        Next
        ' The progress message is removed only when the whole save succeeds.
        Me.Dispatcher.Invoke(Sub() GlobalDownMessageEl.RemoveMessage("ElSave"))
        Return True
    End Function

End Class
