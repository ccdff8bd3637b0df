Partial Public Class MainWindow

#Region "Навигация по разделам"
    ''' <summary>
    ''' The one navigation step: section R, sub-section PR, menu M. GoToRPM(0, 0, "") is the title
    ''' page. Panels are re-initialised only when the section or sub-section changes.
    ''' </summary>
    Friend Sub GoToRPM(R As Byte, PR As Byte, M As String)
        ' Both change flags are taken before GlobalRPM is overwritten below; comparing afterwards
        ' would always find no change. PRChanged includes RChanged, so going from (1, 2) to (2, 2)
        ' counts as a sub-section change even though the number stays 2.
        Dim RChanged As Boolean = R <> GlobalRPM.Razdel
        Dim PRChanged As Boolean = RChanged OrElse PR <> GlobalRPM.Podrazdel
        GlobalRPM.Razdel = R
        GlobalRPM.Podrazdel = PR
        GlobalRPM.Menu = M
        ' Every navigation step clears the selected material, so no material stays selected across
        ' a move.
        GlobalRPM.MaterialID = 0
        GlobalColor = R
        ' The path is refreshed only after all fields of GlobalRPM are set, so it shows section,
        ' sub-section and menu of the same step.
        GlobalRPM.UpdatePath()
        If RChanged Then ping_RazdelChecked(R)
        If PRChanged Then ping_PodrazdelChecked(PR)

        ' A new section, or no sub-section, rebuilds the picker; otherwise the existing picker
        ' only marks PR. For example, going from (3, 1) to (3, 2) calls AutoSelectPR(2).
        If RChanged OrElse PR = 0 Then PRSelectPanel.Init() Else PRSelectPanel.AutoSelectPR(PR)
        If PRChanged Then
            ' Page loads of the previous sub-section stop, and its page bar goes
            System.Threading.Interlocked.Increment(PageLoadNumber)
            Razdel_StackTopPagesEl.Init(0, 0)
            Razdel_MenuPanel.Init(R, PR)
            ' Without a sub-section the search bar collapses itself
            Razdel_StackTopSearchEl.Init(R, PR)
        End If
        Razdel_MultiCenterContent.ChildrenMulti.Clear()
        ' Sections 4 and 7 have a landing page until a sub-section is picked
        If PR = 0 AndAlso (R = 4 OrElse R = 7) Then
            ' The landing element replaces whatever content the previous step left behind.
            Razdel_MultiCenterContent.Type = 1
            Razdel_MultiCenterContent.ChildrenMulti.Clear()
            If R = 4 Then Razdel_MultiCenterContent.ChildrenMulti.Add(New R4_Descr) Else Razdel_MultiCenterContent.ChildrenMulti.Add(New R7_Descr)
        End If

        ' Only the title page hides the picker and brings the title back; Title_HideOrShow also
        ' restarts the title music.
        If R = 0 Then
            PRSelectPanel.HidePanel(Nothing, Nothing)
            Title_HideOrShow(True)
            Console.WriteConsole("Переход на титульную")
        End If
        ' Raised after GlobalRPM and the panels are updated, so handlers read the new state.
        RaiseEvent RPMChanged(Me)
        ' A page number is reported only with a menu. For example, GoToRPM(2, 3, "") sends "2",
        ' "3", "" and "".
        statiscticSend_Go(CStr(R), CStr(PR), M, If(String.IsNullOrEmpty(M), "", CStr(Razdel_StackTopPagesEl.Page)))

        ' The first-visit help applies only when a different, real section is entered without a
        ' sub-section, which is the step EnterRazdel makes.
        If RChanged AndAlso R <> 0 AndAlso PR = 0 Then
            ' The message shows while "manual" is 1 and "manual_razdel" is still 0. Setting
            ' "manual_razdel" to 1 keeps it from showing on later visits.
            If Parameters("manual").Value = 1 AndAlso Parameters("manual_razdel").Value = 0 Then
                GlobalMessageEl.ShowMessage("Вы впервые открыли раздел!" & vbNewLine &
                                            "Чтобы выбрать подраздел, наведите курсор на синие лучи вверху. Кристаллы по бокам переключают разделы, а центральная кнопка панели подразделов возвращает на титульную страницу.", "Справочная информация", 3, 0, "", 0)
                ' Off the UI thread: the server is told too when authorised
                System.Threading.ThreadPool.QueueUserWorkItem(Sub() SetParameter("manual_razdel", 1, ""))
            End If
            ' The picker animation hint depends only on "manual_rtopanim", not on the first-visit
            ' flag.
            If Parameters("manual_rtopanim").Value = 1 Then Help_SetPR.Show()
        End If
        ' A menu picked in the menu panel has already loaded its page (its Page = 1 raises PageCheck)
        If PRChanged AndAlso GlobalRPM.Podrazdel <> 0 AndAlso Not String.IsNullOrEmpty(GlobalRPM.Menu) Then LoadRPMPage()
    End Sub

    ''' <summary>
    ''' Opens sub-section PR of the current section (from the picker or a section landing page).
    ''' </summary>
    Friend Sub BeginLoadPR(PR As Byte, Optional Menu As String = "")
        ' The section is kept, so RChanged is false and only a different PR re-initialises the
        ' panels.
        GoToRPM(GlobalRPM.Razdel, PR, Menu)
    End Sub

    ''' <summary>
    ''' Leaves the title page (or the current section) for section R; a section without
    ''' sub-sections is not entered.
    ''' </summary>
    Private Sub EnterRazdel(R As Byte)
        ' A section is entered only if GlobalPodrazdelsData lists at least one sub-section for it.
        ' Otherwise a notice is shown and the current view stays.
        If Not GlobalPodrazdelsData.Exists(Function(thisPR) thisPR.Razdel = R) Then
            GlobalMessageEl.ShowMessage("Этот раздел недоступен в текущей версии клиента: в нём пока нет подразделов.", "Информация FS Visio", 2, 0, "", 0)
            Exit Sub
        End If
        ' GoToRPM hides nothing when R is not 0, so the title is hidden here before the move.
        Title_HideOrShow(False)
        GoToRPM(R, 0, "")
    End Sub

    Friend Sub Title_HideOrShow(Show As Boolean)
        ' The 0.5 s fade goes together with the title music. Because MediaEnded restarts that
        ' music, Stop is the only thing that ends the loop.
        If Show Then
            A_ShowUI(Index_Grid, 0.5)
            FoneMediaPlayer.Play()
        Else
            A_HideUI(Index_Grid, 0.5)
            FoneMediaPlayer.Stop()
        End If
    End Sub

    Friend Sub About_HideOrShow(Show As Boolean)
        ' The About layer fades in and out over the same 0.5 s as the title.
        If Show Then A_ShowUI(Option_Grid, 0.5) Else A_HideUI(Option_Grid, 0.5)
    End Sub

    ''' <summary>
    ''' Section number (1-8) of a title or side crystal: its place in these lists.
    ''' </summary>
    Private Function CrystalRazdel(sender As Object) As Byte
        ' Slot 0 of each list is Nothing, so IndexOf > 0 rejects both "not found" (-1) and that
        ' slot. The title list runs to About at 8, while the side lists end at 7. For example,
        ' Razdel_CrystalSoftR gives 5.
        For Each Crystals As Object() In {New Object() {Nothing, Title_CrystalMusic, Title_CrystalBooks, Title_CrystalDesign, Title_CrystalXFiles, Title_CrystalSoft, Title_CrystalPicture, Title_CrystalGames, Title_CrystalAbout},
                                          New Object() {Nothing, Razdel_CrystalMusicL, Razdel_CrystalBooksL, Razdel_CrystalDesignL, Razdel_CrystalXFilesL, Razdel_CrystalSoftL, Razdel_CrystalPictureL, Razdel_CrystalGamesL},
                                          New Object() {Nothing, Razdel_CrystalMusicR, Razdel_CrystalBooksR, Razdel_CrystalDesignR, Razdel_CrystalXFilesR, Razdel_CrystalSoftR, Razdel_CrystalPictureR, Razdel_CrystalGamesR}}
            If Array.IndexOf(Crystals, sender) > 0 Then Return Array.IndexOf(Crystals, sender)
        Next
        ' A sender found in no list gives 0.
        Return 0
    End Function
#End Region

#Region "Титульная страница"
    Private Sub TitlePage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The file names are appended with no separator of their own.
        MediaPlayer.Source = New Uri(PathOfTempFiles & "Sounds\CrystalLight.mp3")
        FoneMediaPlayer.Source = New Uri(PathOfTempFiles & "Sounds\StartTitle.mp3")
        ' The music starts only if the window opens on the title page.
        If GlobalRPM.Razdel = 0 Then FoneMediaPlayer.Play()
        ' Side crystals rest dimmed; hover lights them
        For Each Crystal As Image In StackPanel1.Children.OfType(Of Image).Concat(StackPanel2.Children.OfType(Of Image))
            Crystal.Opacity = 0.6
        Next
    End Sub
    ' The title music repeats while the title page is shown
    Private Sub FoneMediaPlayer_MediaEnded(sender As Object, e As RoutedEventArgs) Handles FoneMediaPlayer.MediaEnded
        ' The position is reset first, so Play starts the track over from the beginning.
        FoneMediaPlayer.Position = TimeSpan.Zero
        FoneMediaPlayer.Play()
    End Sub

    Private Sub Title_Crystal_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Title_CrystalMusic.MouseDown, Title_CrystalBooks.MouseDown, Title_CrystalDesign.MouseDown, Title_CrystalXFiles.MouseDown, Title_CrystalSoft.MouseDown, Title_CrystalPicture.MouseDown, Title_CrystalGames.MouseDown
        ' The About crystal is left out of this handler and has its own below.
        EnterRazdel(CrystalRazdel(sender))
    End Sub
    Private Sub Title_CrystalAbout_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Title_CrystalAbout.MouseDown
        ' Opens the About layer and its sub-section picker, and reports section "8" with no
        ' sub-section or menu.
        SetVisibleAbout(True)
        PROptionSelectGrid.Init()
        PROptionSelectGrid.ShowPanel()
        statiscticSend_Go("8", "", "", "")
    End Sub

    Private Sub Title_Crystal_MouseEnter(sender As Object, e As MouseEventArgs) Handles Title_CrystalMusic.MouseEnter, Title_CrystalBooks.MouseEnter, Title_CrystalDesign.MouseEnter, Title_CrystalXFiles.MouseEnter, Title_CrystalSoft.MouseEnter, Title_CrystalPicture.MouseEnter, Title_CrystalGames.MouseEnter, Title_CrystalAbout.MouseEnter
        Dim R As Byte = CrystalRazdel(sender)
        ' R indexes the same order as CrystalRazdel's title list.
        A_ShowUI(TitleMiniText(R), 0.3)
        A_ShowUI(Title_CrystalColorLeft, 0.3)
        A_ShowUI(Title_CrystalColorRight, 0.3)
        ' Section 3 is written as "DESIGN"; every other section uses its name in capitals.
        Title_CrystalDescr.Text = "Раздел " & If(R = 3, "DESIGN", getNameRorPR(R).ToUpper)
        Title_CrystalDescrData.Text = ""
        For Each thisPR In GlobalPodrazdelsData.Where(Function(p) p.Razdel = R)
            ' Each sub-section of R adds one "name - description" line.
            Title_CrystalDescrData.Text &= thisPR.NamePR & " - " & thisPR.Descr & vbNewLine
        Next
        ' Empty text means R has no sub-sections, the same case in which EnterRazdel refuses to
        ' enter.
        If Title_CrystalDescrData.Text = "" Then Title_CrystalDescrData.Text = "Раздел недоступен в текущей версии клиента."
        MediaPlayer.Stop()
        ' Stop before Play restarts the hover sound on each hover, even if it is still playing.
        MediaPlayer.Play()
    End Sub
    Private Sub Title_Crystal_MouseLeave(sender As Object, e As MouseEventArgs) Handles Title_CrystalMusic.MouseLeave, Title_CrystalBooks.MouseLeave, Title_CrystalDesign.MouseLeave, Title_CrystalXFiles.MouseLeave, Title_CrystalSoft.MouseLeave, Title_CrystalPicture.MouseLeave, Title_CrystalGames.MouseLeave, Title_CrystalAbout.MouseLeave
        ' Undoes the three fades of MouseEnter and clears both texts.
        A_HideUI(TitleMiniText(CrystalRazdel(sender)), 0.3)
        A_HideUI(Title_CrystalColorLeft, 0.3)
        A_HideUI(Title_CrystalColorRight, 0.3)
        Title_CrystalDescr.Text = ""
        Title_CrystalDescrData.Text = ""
    End Sub
    Private Function TitleMiniText(R As Byte) As Image
        ' Index 0 is Nothing, to match the numbering of CrystalRazdel.
        Return {Nothing, Title_CrystalMusicMiniText, Title_CrystalBooksMiniText, Title_CrystalDesignMiniText, Title_CrystalVFilesMiniText, Title_CrystalSoftMiniText, Title_CrystalPictureMiniText, Title_CrystalGamesMiniText, Title_CrystalAboutMiniText}(R)
    End Function
#End Region

#Region "Кристаллы разделов и выбор подраздела"
    Private Sub Razdel_Crystal_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Razdel_CrystalMusicL.MouseDown, Razdel_CrystalBooksL.MouseDown, Razdel_CrystalDesignL.MouseDown, Razdel_CrystalXFilesL.MouseDown, Razdel_CrystalGamesL.MouseDown, Razdel_CrystalPictureL.MouseDown, Razdel_CrystalSoftL.MouseDown,
                                                                                                Razdel_CrystalMusicR.MouseDown, Razdel_CrystalBooksR.MouseDown, Razdel_CrystalDesignR.MouseDown, Razdel_CrystalXFilesR.MouseDown, Razdel_CrystalGamesR.MouseDown, Razdel_CrystalPictureR.MouseDown, Razdel_CrystalSoftR.MouseDown
        ' Left and right crystals of a section map to the same number through CrystalRazdel.
        EnterRazdel(CrystalRazdel(sender))
    End Sub
    Private Sub Razdel_Crystal_MouseEnter(sender As Object, e As MouseEventArgs) Handles Razdel_CrystalMusicL.MouseEnter, Razdel_CrystalBooksL.MouseEnter, Razdel_CrystalDesignL.MouseEnter, Razdel_CrystalXFilesL.MouseEnter, Razdel_CrystalGamesL.MouseEnter, Razdel_CrystalPictureL.MouseEnter, Razdel_CrystalSoftL.MouseEnter,
                                                                                           Razdel_CrystalMusicR.MouseEnter, Razdel_CrystalBooksR.MouseEnter, Razdel_CrystalDesignR.MouseEnter, Razdel_CrystalXFilesR.MouseEnter, Razdel_CrystalGamesR.MouseEnter, Razdel_CrystalPictureR.MouseEnter, Razdel_CrystalSoftR.MouseEnter
        A_OpacityUI(sender, 0.2, 1)
    End Sub
    Private Sub Razdel_Crystal_MouseLeave(sender As Object, e As MouseEventArgs) Handles Razdel_CrystalMusicL.MouseLeave, Razdel_CrystalBooksL.MouseLeave, Razdel_CrystalDesignL.MouseLeave, Razdel_CrystalXFilesL.MouseLeave, Razdel_CrystalGamesL.MouseLeave, Razdel_CrystalPictureL.MouseLeave, Razdel_CrystalSoftL.MouseLeave,
                                                                                           Razdel_CrystalMusicR.MouseLeave, Razdel_CrystalBooksR.MouseLeave, Razdel_CrystalDesignR.MouseLeave, Razdel_CrystalXFilesR.MouseLeave, Razdel_CrystalGamesR.MouseLeave, Razdel_CrystalPictureR.MouseLeave, Razdel_CrystalSoftR.MouseLeave
        ' The 0.6 here matches the resting opacity set in TitlePage_Loaded.
        A_OpacityUI(sender, 0.4, 0.6)
    End Sub

    ''' <summary>
    ''' The blue rays: the sub-section picker of the current section (built by GoToRPM).
    ''' </summary>
    Private Sub BallsLight_MouseEnter(sender As Object, e As MouseEventArgs) Handles BallsLight.MouseEnter
        ' On the title page, section 0, there is no section picker to show.
        If GlobalRPM.Razdel <> 0 Then PRSelectPanel.ShowPanel()
    End Sub
    Private Sub OptionBallsLight_MouseEnter(sender As Object, e As MouseEventArgs) Handles OptionBallsLight.MouseEnter
        ' The About picker opens on hover whatever section is current.
        PROptionSelectGrid.ShowPanel()
    End Sub
#End Region

End Class
