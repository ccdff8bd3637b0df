' A WPF control that shows one link of a material: a collapsed header with number, moderation and
' local-save markers, expandable rows with editor data, screenshots and the path, and icons to
' open, pay for, edit, save and delete the link. Init fills it from a string dictionary, or starts
' an empty new link, and on its first call creates a section-specific editor element that is
' reached only by member name through MaterialDirector. Network work runs on thread-pool threads,
' and each touch of the UI is marshalled back with Dispatcher.Invoke. StatusNowSave acts as a busy
' flag shared by paying, saving and deleting. Saving posts the editor data, uploads a
' server-stored file and the screenshots, then reloads the link from the server and runs Init
' again.
Imports System.IO.Path
Imports System.Threading
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Net.Mail
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent

''' <summary>
''' Before the first Init the caller must assign ScrPanel, because Init uses it without a null
''' check. DopLink must also be set by then, since Init picks the editor type and the ColorLink
''' setter picks the gradients from it.
''' </summary>
Public Class LinkEl : Inherits UserControl
    ''' <summary>
    ''' Set by the first Init so the editor element in DataEl is created only once per control;
    ''' later Init calls reuse it and only reload the data.
    ''' </summary>
    Dim FirstInit As Boolean = False
    ''' <summary>
    ''' Section-specific editor element. This class only calls it by member name through
    ''' MaterialDirector (CommonClass, CompareEl, Init, SetEditor, GetData), so renaming those
    ''' members in an editor type breaks this control at run time rather than at compile time.
    ''' </summary>
    Dim DataEl As FrameworkElement
    'Color
    Dim ColorBorder, ColorBorderOpen As GradientStopCollection
    ''' <summary>
    ''' Backing value of ColorLink; Init sets it only when the section number changes.
    ''' </summary>
    Dim ColorLinkProperty As Byte
    'Status
    Public StatusOpen As Boolean = False
    Public StatusEdit As Boolean = False
    ''' <summary>
    ''' Busy flag shared by the open/pay, save and delete handlers. Each one returns early while it
    ''' is set and clears it when its background work ends. SetEditor also reads it, to skip the
    ''' cancel prompt and its own reload while a save is running.
    ''' </summary>
    Public StatusNowSave As Boolean = False
    ''' <summary>
    ''' True from the creation of an empty link until the server accepts its first save. While set,
    ''' cancelling the editor removes the whole control from its StackPanel, and the delete icon
    ''' stays hidden in editor mode.
    ''' </summary>
    Public StatusNewLink As Boolean = False
    Public Property DopLink As Boolean
    'Data
    Public Razdel, Podrazdel As Byte
    Public MaterialID, UserID As Integer
    ''' <summary>
    ''' All values of the link as strings under Russian keys. A new link starts with only the number
    ''' "0", so a Count of 1 or less marks a link that was never saved, and OpenCloseBlock refuses
    ''' to toggle it.
    ''' </summary>
    Public LinkData As ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Shown in NumLink with a trailing ")" when an existing link is loaded. After the first
    ''' successful save of a new link it becomes "+++", which then shows as "+++)".
    ''' </summary>
    Dim VisibleNumberLink As String = "Новая ссылка"
    Public Property NameFile As String
    ''' <summary>
    ''' Screenshot panel supplied from outside; Init, OpenCloseBlock and the save path use its
    ''' Count, Editor, PrefixImage, Init and SaveImages.
    ''' </summary>
    Public ScrPanel As El_ScreenPanel

    ''' <summary>
    ''' The control starts closed: rows 1 to 3 get zero height until a click or a new-link Init
    ''' expands them. Each font size and icon height set in markup is passed through getVSize.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        General.RowDefinitions(1).Height = New GridLength(0)
        General.RowDefinitions(2).Height = New GridLength(0)
        General.RowDefinitions(3).Height = New GridLength(0)
        NumLink.FontSize = getVSize(NumLink.FontSize)
        OwnLink.FontSize = getVSize(OwnLink.FontSize)
        ModerCheck.FontSize = getVSize(ModerCheck.FontSize)
        tb4.FontSize = getVSize(tb4.FontSize)
        ClickCount.FontSize = getVSize(ClickCount.FontSize)
        DateAddLink.FontSize = getVSize(DateAddLink.FontSize)
        LinkImg.Height = getVSize(LinkImg.Height)
        EditImg.Height = getVSize(EditImg.Height)
        DeleteImg.Height = getVSize(DeleteImg.Height)
        ErrBlock.FontSize = getVSize(ErrBlock.FontSize)
    End Sub
    ''' <summary>
    ''' Инициализация элемента
    ''' </summary>
    Public Sub Init(R As Byte, PR As Byte, MID As Integer, UID As Integer, Optional VisibleLinkNum As String = "", Optional LData As ConcurrentDictionary(Of String, String) = Nothing, Optional UpdateImagesPanel As Boolean = False)
        ' Runs only when the section changes. Razdel starts at 0, so a first Init with section 0
        ' never builds the gradients, and a later Init with the same section keeps them.
        If Razdel <> R Then Me.Dispatcher.Invoke(Sub() Me.ColorLink = R)
        Razdel = R

        Podrazdel = PR
        MaterialID = MID
        UserID = UID
        ' An empty argument keeps the current number, while SetEditor, the save path and the
        ' loyalty reward pass VisibleNumberLink back unchanged when they reload.
        If Not String.IsNullOrEmpty(VisibleLinkNum) Then
            VisibleNumberLink = VisibleLinkNum
        End If
        Try
            If FirstInit = False Then
                Dim DataType As Type
                FirstInit = True
                ' The editor type is chosen only on the first Init, so DopLink must already be set
                ' by then. For example, section 2 and subsection 3 resolve to
                ' "TalmeLin.R2P3_LinkData". Type.GetType returns Nothing for an unknown name,
                ' and Activator.CreateInstance then throws, which lands in the Catch as error 58.
                If DopLink Then
                    DataType = Type.GetType("TalmeLin.RPDop_LinkData")
                Else
                    DataType = Type.GetType("TalmeLin.R" + Razdel.ToString + "P" + Podrazdel.ToString + "_LinkData")
                End If
                Me.Dispatcher.Invoke(Sub() DataEl = CType(Activator.CreateInstance(DataType), FrameworkElement))
                ' Hands this control to the editor through its CommonClass property before
                ' CompareEl and the editor's Init run.
                MaterialDirector.ChangePropertyValue(DataEl, "CommonClass", Me)
                Me.Dispatcher.Invoke(Sub() MaterialDirector.InvokeMethod(DataEl, "CompareEl", Nothing))
            End If

            ' Nothing for LData means a brand-new link; any dictionary, even an empty one, is
            ' treated as an existing link.
            If LData Is Nothing Then
                '------------------ Новая ссылка ---------------------
                LinkData = New ConcurrentDictionary(Of String, String)
                ' The number "0" is the only key of an unsaved link; the server assigns the real
                ' number on the first save.
                LinkData.TryAdd("Номер ссылки", "0")
                ' The panel is prepared with no images and an empty prefix, because the link has
                ' no number yet; the save path sets PrefixImage once the server returns one.
                Me.Dispatcher.Invoke(Sub() ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, 0, 160, ""))
                ' The editor's Init gets True for a new link, while the load of an existing link
                ' passes False.
                MaterialDirector.InvokeMethod(DataEl, "Init", New Object() {True})

                ' Read by SetEditor and the save path; it stays True until the server accepts the
                ' link.
                StatusNewLink = True

                ' A new link has no click count or date from the server, so the info grid is
                ' hidden and the local time is shown as its date.
                Me.Dispatcher.Invoke(Sub()
                                         NumLink.Text = "Новая ссылка:"
                                         DateAddLink.Text = Date.Now.ToString
                                         LinkImg.Visibility = Visibility.Visible
                                         EditImg.Visibility = Visibility.Visible
                                         InfoGrid.Visibility = Visibility.Hidden
                                     End Sub)

                Me.Dispatcher.Invoke(Sub()
                                         General.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
                                         General.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Auto)
                                         General.RowDefinitions(3).Height = New GridLength(1, GridUnitType.Auto)
                                     End Sub)

                ' StatusOpen is set before UpdateColor so the open gradient is applied at once.
                StatusOpen = True

                Me.Dispatcher.Invoke(Sub() UpdateColor())
                ' StatusEdit is False here, so the toggle enters editor mode directly and no
                ' cancel prompt appears.
                Me.Dispatcher.Invoke(Sub() EditStartOrCancel())
            Else
                '------------------ Загрузка существующей ссылки ---------------------
                LinkData = LData
                ' The number is written before the empty check, so even an empty dictionary leaves
                ' a visible number in the header.
                Me.Dispatcher.Invoke(Sub() NumLink.Text = VisibleNumberLink + ")")
                ' An empty dictionary, for example the one Links_GetLinkData returns on failure,
                ' shows a message and leaves Init early, before ErrBlock is cleared.
                If LinkData.Count = 0 Then
                    Me.Dispatcher.Invoke(Sub() Me.ErrBlock.ShowMessage("Не найдено информации о ссылке", 0, Nothing))
                    Exit Sub
                End If
                '----------- Общая информация ---------
                If UserClient.myPrivilegies >= 30 Then
                    ' For privilege 30 and above the local-save marker appears only when the
                    ' server sent the "Локально" key; below that, its visibility is left as it
                    ' was.
                    If LinkData.ContainsKey("Локально") Then
                        Me.Dispatcher.Invoke(Sub() LocalSave_Mod.Visibility = Visibility.Visible)
                        Me.Dispatcher.Invoke(Sub() LocalSavedSet = LinkData.Item("Локально"))
                    Else
                        Me.Dispatcher.Invoke(Sub() LocalSave_Mod.Visibility = Visibility.Hidden)
                    End If
                End If
                ' A missing key throws KeyNotFoundException and lands in the Catch as error 58;
                ' the same holds for every other direct key read in this branch.
                If UserClient.myID = CInt(LinkData("Код добавившего")) Then
                    Me.Dispatcher.Invoke(Sub() OwnLink.Visibility = Visibility.Visible)
                Else
                    Me.Dispatcher.Invoke(Sub() OwnLink.Visibility = Visibility.Hidden)
                End If

                ' Both buttons are hidden first, so a reload after a change of privilege or author
                ' does not leave them visible. The loyalty button also needs an author code other
                ' than 1, and a granted reward sets exactly that code.
                Me.Dispatcher.Invoke(Sub() ButtonPanel.Visibility = Visibility.Hidden)
                Me.Dispatcher.Invoke(Sub() ButtonLoyal.Visibility = Visibility.Hidden)
                ' The moderator button needs privilege 30 or more; the loyalty button needs
                ' strictly more than 30.
                If UserClient.myPrivilegies >= 30 Then
                    Me.Dispatcher.Invoke(Sub() ButtonPanel.Visibility = Visibility.Visible)
                    If UserClient.myPrivilegies > 30 AndAlso CInt(LinkData("Код добавившего")) <> 1 Then
                        Me.Dispatcher.Invoke(Sub() ButtonLoyal.Visibility = Visibility.Visible)
                    End If
                End If
                ' Условная переменная ссылки проверена или нет
                Me.Dispatcher.Invoke(Sub() ModerCheckSet = CByte(LinkData("Проверено")))
                '--------- Оплата ссылки ----------
                If String.IsNullOrEmpty(LinkData("Цена")) Then '---- Дополнительно оплата не нужна ----
                    ' An empty price means a free link: no price marker, no pay overlay, and
                    ' LinkImg opens the link directly.
                    Me.Dispatcher.Invoke(Sub() PayLink.Visibility = Visibility.Hidden)
                    Me.Dispatcher.Invoke(Sub() LinkGoPay.Visibility = Visibility.Hidden)
                    Me.Dispatcher.Invoke(Sub() LinkImg.Visibility = Visibility.Visible)
                Else '---- Дополнительно нужно оплатить ----
                    Me.Dispatcher.Invoke(Sub() PayLink.Visibility = Visibility.Visible)
                    ' The author always gets LinkImg. Any other user gets the pay overlay when
                    ' "Срок" is empty or its OADate is earlier than now; for example, a "Срок"
                    ' that decodes to yesterday shows LinkGoPay and hides LinkImg.
                    If CInt(LinkData("Код добавившего")) <> UserClient.myID AndAlso (String.IsNullOrEmpty(LinkData("Срок")) OrElse Date.Compare(Date.FromOADate(Double.Parse(LinkData("Срок"), ICult)), Date.Now) < 0) Then '---- Доступ к файлу закончился или его не существует ----
                        Me.Dispatcher.Invoke(Sub() LinkGoPay.Visibility = Visibility.Visible) ' Кликнув на эту часть будет обращение к оплате
                        Me.Dispatcher.Invoke(Sub() LinkImg.Visibility = Visibility.Hidden)    ' Кликнув сюда ничего не произойдет
                    Else   '---- Доступ есть ----
                        Me.Dispatcher.Invoke(Sub() LinkGoPay.Visibility = Visibility.Hidden)
                        Me.Dispatcher.Invoke(Sub() LinkImg.Visibility = Visibility.Visible)
                    End If
                End If
                '--------- Данные редактора ----------
                MaterialDirector.InvokeMethod(DataEl, "Init", New Object() {False})
                '----------- Текстовая информация ---------
                Me.Dispatcher.Invoke(Sub()
                                         ' The add date is stored as an OLE Automation date number
                                         ' and parsed with the ICult provider, not the current
                                         ' culture, before it is shown in the local format.
                                         DateAddLink.Text = Date.FromOADate(Double.Parse(LinkData.Item("Дата добавления"), ICult)).ToString
                                         ClickCount.Text = LinkData.Item("Переходов")  ' Количество переходов по ссылке
                                         InfoGrid.Visibility = Visibility.Visible
                                     End Sub)
                '----------- Изображения ---------
                If LinkData.Item("Количество скриншотов") = "0" Then
                    ' A count of "0" hides the panel. Otherwise, with UpdateImagesPanel the images
                    ' load now; without it the panel gets count 0 and only the prefix, and the
                    ' real load waits until the user expands the block in OpenCloseBlock.
                    Me.Dispatcher.Invoke(Sub() ScrPanel.Visibility = Visibility.Hidden)
                ElseIf UpdateImagesPanel Then
                    ' Prefixes follow one pattern: link number 12 gives "LD12_" for an extra link
                    ' and "L12_" for a normal one.
                    If DopLink Then
                        Me.ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, CByte(LinkData("Количество скриншотов")), 160, "LD" + LinkData("Номер ссылки") + "_")
                    Else
                        Me.ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, CByte(LinkData("Количество скриншотов")), 160, "L" + LinkData("Номер ссылки") + "_")
                    End If
                Else
                    If DopLink Then
                        Me.ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, 0, 160, "LD" + LinkData("Номер ссылки") + "_")
                    Else
                        Me.ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, 0, 160, "L" + LinkData("Номер ссылки") + "_")
                    End If
                End If
                '----------- Ссылка и путь ---------
                Me.Dispatcher.Invoke(Sub() Me.LinkPathData.Init(LinkData("Имя"), LinkData("Ссылка")))

                ' LinkImg shows the link's name as its tooltip, and Link_RightClick copies that
                ' tooltip text.
                Me.Dispatcher.Invoke(Sub() LinkImg.ToolTip = LinkData("Имя"))
                ' A non-null Tag makes OpenCloseBlock mark clicks on this icon as handled, so they
                ' do not also toggle the block open or closed.
                Me.Dispatcher.Invoke(Sub() LinkImg.Tag = LinkData("Ссылка"))
                '----------- Изменить могут только админы ---------
                If LinkData("Редактор") = "1" Then
                    ' Only the value "1" shows the edit icon; any other value leaves its
                    ' visibility as it already was.
                    Me.Dispatcher.Invoke(Sub() EditImg.Visibility = Visibility.Visible)
                End If
            End If

            ' Clears any message left in ErrBlock, such as "Сохраняем данные...", once loading
            ' finishes without an exception.
            Me.Dispatcher.Invoke(Sub() Me.ErrBlock.StopMessage())
        Catch ex As Exception
            ' Every exception in Init ends here, including an editor type that cannot be created
            ' or a missing ScrPanel. The control is then left filled only up to the failing step.
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 58: " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
            Console.WriteConsole("Ошибка 58: " + ex.Message, 1, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Setting a section rebuilds both gradients. Sections 1 and 5, 2 and 6, 3 and 7, and 4 and 8
    ''' share a palette, and DopLink overrides the section entirely. Any other value leaves the
    ''' previous collections in place, which are Nothing if none was ever built.
    ''' </summary>
    Public Property ColorLink As Byte
        Get
            Return ColorLinkProperty
        End Get
        Set(value As Byte)
            ColorLinkProperty = value
            ' DopLink is read at the time of setting, so changing it later does not recolour the
            ' border until ColorLink is set again.
            If DopLink Then
                ColorBorder = New GradientStopCollection From {
                    New GradientStop(Color.FromRgb(75, 45, 0), 0),
                    New GradientStop(Color.FromRgb(40, 40, 40), 0.75),
                    New GradientStop(Colors.Black, 1)
                }
                ColorBorderOpen = New GradientStopCollection From {
                    New GradientStop(Color.FromRgb(240, 180, 100), 0),
                    New GradientStop(Color.FromRgb(100, 150, 50), 0.75),
                    New GradientStop(Color.FromRgb(120, 120, 120), 1)
                }
            Else
                ' The closed gradients differ only in the first stop; the 0.75 and 1 stops are the
                ' same dark grey and black for every section.
                Select Case ColorLinkProperty
                    Case 1, 5
                        ColorBorder = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(85, 0, 0), 0),
                            New GradientStop(Color.FromRgb(40, 40, 40), 0.75),
                            New GradientStop(Colors.Black, 1)
                        }
                        ColorBorderOpen = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(250, 140, 90), 0),
                            New GradientStop(Color.FromRgb(150, 100, 150), 0.75),
                            New GradientStop(Color.FromRgb(120, 120, 120), 1)
                        }
                    Case 2, 6
                        ColorBorder = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(85, 85, 20), 0),
                            New GradientStop(Color.FromRgb(40, 40, 40), 0.75),
                            New GradientStop(Colors.Black, 1)
                        }
                        ColorBorderOpen = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(240, 220, 90), 0),
                            New GradientStop(Color.FromRgb(150, 100, 150), 0.75),
                            New GradientStop(Color.FromRgb(120, 120, 120), 1)
                        }
                    Case 3, 7
                        ColorBorder = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(0, 93, 17), 0),
                            New GradientStop(Color.FromRgb(40, 40, 40), 0.75),
                            New GradientStop(Colors.Black, 1)
                        }
                        ColorBorderOpen = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(100, 240, 180), 0),
                            New GradientStop(Color.FromRgb(50, 100, 150), 0.75),
                            New GradientStop(Color.FromRgb(120, 120, 120), 1)
                        }
                    Case 4, 8
                        ColorBorder = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(0, 45, 85), 0),
                            New GradientStop(Color.FromRgb(40, 40, 40), 0.75),
                            New GradientStop(Colors.Black, 1)
                        }
                        ColorBorderOpen = New GradientStopCollection From {
                            New GradientStop(Color.FromRgb(100, 180, 240), 0),
                            New GradientStop(Color.FromRgb(50, 150, 100), 0.75),
                            New GradientStop(Color.FromRgb(120, 120, 120), 1)
                        }
                End Select
            End If
            ' The new gradients are applied at once, with the same choice UpdateColor makes; this
            ' setter has to run on the UI thread, which is why Init sets it through the
            ' Dispatcher.
            If StatusOpen Then
                CType(BorderColor.Stroke, LinearGradientBrush).GradientStops = ColorBorderOpen
            Else
                CType(BorderColor.Stroke, LinearGradientBrush).GradientStops = ColorBorder
            End If
        End Set
    End Property
    ''' <summary>
    ''' Выставление проверки ссылки модератором
    ''' </summary>
    Public WriteOnly Property ModerCheckSet As Byte
        Set(value As Byte)
            ' Returns silently if the named element has not been created yet. Values 0, 1 and 2
            ' map to unchecked, checked and rejected, going by the tooltips; any other value
            ' leaves the marker unchanged.
            If ModerCheck Is Nothing Then Exit Property
            Select Case value
                Case 0
                    ModerCheck.Text = "U"
                    ModerCheck.ToolTip = "Ссылка не проверялась модераторами"
                    ModerCheck.Foreground = New LinearGradientBrush With {.GradientStops = New GradientStopCollection From {
                        New GradientStop(Color.FromRgb(90, 90, 90), 0),
                        New GradientStop(Color.FromRgb(220, 220, 230), 0.65),
                        New GradientStop(Color.FromRgb(90, 90, 90), 1)
                    }}
                Case 1
                    ModerCheck.Text = "5"
                    ModerCheck.ToolTip = "Ссылка проверена модераторами"
                    ModerCheck.Foreground = New LinearGradientBrush With {.GradientStops = New GradientStopCollection From {
                        New GradientStop(Color.FromRgb(0, 93, 17), 0),
                        New GradientStop(Color.FromRgb(127, 255, 151), 0.67),
                        New GradientStop(Color.FromRgb(0, 100, 20), 1)
                    }}
                Case 2
                    ModerCheck.Text = "6"
                    ModerCheck.ToolTip = "Ссылка отклонена модераторами!"
                    ModerCheck.Foreground = New LinearGradientBrush With {.GradientStops = New GradientStopCollection From {
                        New GradientStop(Color.FromRgb(85, 0, 0), 0),
                        New GradientStop(Color.FromRgb(40, 40, 40), 0.75),
                        New GradientStop(Colors.Black, 1)
                    }}
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Выставление статуса загрузки материала локально
    ''' </summary>
    Public WriteOnly Property LocalSavedSet As String
        Set(value As String)
            ' Returns silently if the named element has not been created yet.
            If LocalSave_Mod Is Nothing Then Exit Property
            ' An empty value means the link was not saved locally and gets a grey marker; anything
            ' else puts the value into the tooltip with a blue marker.
            If String.IsNullOrEmpty(value) Then
                LocalSave_Mod.ToolTip = "Ссылка не была загружена локально"
                LocalSave_Mod.Foreground = New LinearGradientBrush With {.GradientStops = New GradientStopCollection From {
                    New GradientStop(Color.FromRgb(150, 150, 150), 0.3),
                    New GradientStop(Color.FromRgb(85, 85, 85), 1)
                }}
            Else
                LocalSave_Mod.ToolTip = "Ссылка загружена локально! Данные пути:" & vbNewLine & value
                LocalSave_Mod.Foreground = New LinearGradientBrush With {.GradientStops = New GradientStopCollection From {
                    New GradientStop(Color.FromRgb(95, 142, 229), 0.3),
                    New GradientStop(Color.FromRgb(0, 70, 183), 1)
                }}
            End If
        End Set
    End Property
    ''' <summary>
    ''' Обновление цвета в зависимости от статуса элемента
    ''' </summary>
    Public Sub UpdateColor()
        ' Requires that ColorLink was set at least once; before that the collection assigned here
        ' may still be Nothing.
        If StatusOpen Then
            CType(BorderColor.Stroke, LinearGradientBrush).GradientStops = ColorBorderOpen
        Else
            CType(BorderColor.Stroke, LinearGradientBrush).GradientStops = ColorBorder
        End If
    End Sub
    ''' <summary>
    ''' Hover lightens the background slightly; an open block keeps a faint tint both on hover and
    ''' after the mouse leaves.
    ''' </summary>
    Private Sub ElLinks_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        If StatusOpen Then
            Me.Background = New SolidColorBrush(Color.FromRgb(5, 10, 10))
        Else
            Me.Background = New SolidColorBrush(Color.FromRgb(10, 10, 10))
        End If
    End Sub
    ''' <summary>
    ''' Restores the resting background: black for a closed block, a faint tint for an open one.
    ''' </summary>
    Private Sub ElLinks_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        If StatusOpen Then
            Me.Background = New SolidColorBrush(Color.FromRgb(0, 5, 5))
        Else
            Me.Background = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        End If
    End Sub
    ''' <summary>
    ''' Обработчик события левого клика мыши на ссылке. Идет подсчет переходов по ссылке и открытие самой ссылки в браузере
    ''' </summary>
    Public Sub Link_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles LinkPathData.MouseLeftButtonDown
        ' Ignored in editor mode, where LinkImg serves as the accept button. GoLinkOrSave also
        ' calls this method from a pool thread after a paid access is confirmed.
        If StatusEdit Then Exit Sub
        ' Opening runs on a pool thread because Links_Open can block on dialogs and downloads. The
        ' path is read from LinkPathData.Tag through the Dispatcher, since that element belongs to
        ' the UI thread.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Dim LinkPath As String = ""
                                         Me.Dispatcher.Invoke(Sub() LinkPath = LinkPathData.Tag.ToString)
                                         Links_Open(LinkPath, NameFile)
                                     End Sub)
        ' Counting the click is a separate work item and does not wait for the open to succeed.
        ThreadPool.QueueUserWorkItem(Sub() Links_AddClick(CInt(LinkData("Номер ссылки"))))
    End Sub
    ''' <summary>
    ''' Обработчик события правого клика мыши по ссылке. Копирование ссылки в буфер обмена
    ''' </summary>
    Public Sub Link_RightClick(sender As Object, e As System.Windows.RoutedEventArgs) Handles LinkImg.MouseRightButtonDown, LinkPathData.MouseRightButtonDown
        Try
            ' Copies the sender's tooltip text with "$FTPSERVER$" replaced by the srv_ftp
            ' parameter. Any failure, such as a missing tooltip or a busy clipboard, is reported
            ' as error 21.
            Clipboard.SetDataObject(CType(sender, FrameworkElement).ToolTip.ToString.Replace("$FTPSERVER$", Parameters.Item("srv_ftp").StrValue))
            ' A tooltip opened at the mouse position that closes again on the next click
            ' elsewhere.
            Dim CopyMessage As New ToolTip With {
                       .IsOpen = True,
                       .Content = "Ссылка скопирована в буфер обмена!",
                       .Placement = System.Windows.Controls.Primitives.PlacementMode.Mouse,
                       .StaysOpen = False
                   }
            Console.WriteConsole("Копирование ссылки - " + CType(sender, FrameworkElement).ToolTip.ToString.Replace("$FTPSERVER$", Parameters.Item("srv_ftp").StrValue), 0, 0)
        Catch ex As Exception
            GlobalMessageEl.ShowMessage("Ошибка 21: " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0)
            Console.WriteConsole("Ошибка 21: " + ex.Message, 1, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Переход по ссылке или загрузка файла ссылки с сервера
    ''' </summary>
    ''' <param name="LinkPath">Путь ссылки</param>
    ''' <param name="NameFile">Имя файла для сохранения</param>
    Public Function Links_Open(LinkPath As String, NameFile As String) As Byte
        ' Becomes True only when the user chose to save a copy already in the local cache; in that
        ' case the network download is skipped.
        Dim AlreadyLoaded As Boolean
        Console.WriteConsole("Переход по ссылке - " + LinkPath, 0, 0)
        Try
            ' Paths that carry the server-file placeholder token are downloaded through the file
            ' service; every other path goes to the web-address branch below. The method returns 2
            ' for an opened web address, 1 when a cached copy was saved, and 0 in every other
            ' case, including a completed download.
            If LinkPath.Contains("$AMETHYSTSERVER$") Then
                ' Downloads need an active connection; without one, a notice is shown and 0 is
                ' returned.
                If UserClient.ConnectStatus Then
                    Dim LocalFile As String = ""
                    Dim Extention As String = ""
                    ' File names on the server combine this prefix with the link number, for
                    ' example "L12" or "LD12".
                    Dim FilePrefix As String = If(DopLink, "LD", "L")
                    If FileWorkTCP.FileExist(Razdel, Podrazdel, UserID, MaterialID, FilePrefix + LinkData("Номер ссылки")) Then
                        ' Per the message text, a LastResult of 0 means saving the cached copy,
                        ' and any other result means downloading it again.
                        Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Файл уже был загружен ранее." & vbNewLine & "Выберите путь для сохранения этого файла (ДА) или загрузить повторно (НЕТ)?", "FS Visio " + Version, 3, 2, "", 0))
                        If GlobalMessageEl.LastResult = 0 Then
                            LocalFile = FileWorkTCP.GetPath_FromFileData(Razdel, Podrazdel, UserID, MaterialID, FilePrefix + LinkData("Номер ссылки"))
                            ' The extension comes from the CacheFiles entry whose key is the ID of
                            ' an LFData built from the same five values used for the lookup.
                            Extention = CacheFiles(New FileWorkTCP.TCPFile.LFData(Razdel, Podrazdel, UserID, MaterialID, FilePrefix + LinkData("Номер ссылки")).ID).Extention
                            AlreadyLoaded = True
                        End If
                    End If
                    ' With no cached copy chosen, the extension is asked from the server; an empty
                    ' "Расширение" means the server holds no file, and the method stops.
                    If String.IsNullOrEmpty(LocalFile) Then
                        Dim GetExtention As New LoadUpdTCP
                        GetExtention.DataQuery.TryAdd("Раздел", Razdel.ToString)
                        GetExtention.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                        GetExtention.DataQuery.TryAdd("Код материала", MaterialID.ToString)
                        GetExtention.DataQuery.TryAdd("Имя", FilePrefix + LinkData("Номер ссылки"))
                        If Not GetExtention.SendQuery("GetExtentionFile") Then
                            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка загрузки файла. Сервер прислал: " + GetExtention.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                            Return 0
                        End If
                        If String.IsNullOrEmpty(GetExtention.InDataHash.Item("Расширение")) Then
                            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("На сервере нет данных о файле, загрузка невозможна", "Ошибка FS Visio", 1, 0, "", 0))
                            Console.WriteConsole("Ошибка 12: нет данных файла на сервере", 1, 0)
                            Return 0
                        End If
                        Extention = GetExtention.InDataHash.Item("Расширение")
                    End If
                    ' With no name given, link 12 becomes "Link 12". Otherwise every character
                    ' other than Latin or Cyrillic letters, digits, hyphen, dot and whitespace is
                    ' stripped, so "Report: v2/final" becomes "Report v2final".
                    If String.IsNullOrEmpty(NameFile) Then
                        NameFile = "Link " + LinkData("Номер ссылки")
                    Else
                        NameFile = Regex.Replace(NameFile, "[^a-zA-Zа-яА-ЯёЁ0-9-\.\s]", "")
                    End If
                    ' A WPF dialog must be created and shown on the UI thread, not on this pool thread.
                    Dim SaveDialog As Microsoft.Win32.SaveFileDialog = Nothing
                    ' The save dialog is created and shown on the UI thread, while this method
                    ' runs on a pool thread.
                    Me.Dispatcher.Invoke(Sub() SaveDialog = New Microsoft.Win32.SaveFileDialog With {.Filter = "Выберите путь сохранения | *" + Extention, .FileName = NameFile})
                    Dim DialogResult As Boolean? = Me.Dispatcher.Invoke(Function() SaveDialog.ShowDialog())
                    ' A cancelled or closed dialog gives False or Nothing, both of which skip
                    ' saving and fall through to the final Return 0.
                    If DialogResult = True Then
                        ' A cached copy is copied straight to the chosen file, overwriting it, and
                        ' the method returns 1 without any network traffic.
                        If AlreadyLoaded Then
                            FileIO.FileSystem.CopyFile(LocalFile, SaveDialog.FileName, True)
                            SelectFileInFolder(SaveDialog.FileName)
                            Return 1
                        End If
                        ' The event is handed to the TCPFile, and this pool thread blocks until it
                        ' is signalled before reading NowStatus.
                        Dim are As New AutoResetEvent(False)
                        Dim MyFile As New FileWorkTCP.TCPFile(ErrBlock) With {.ResetEvent = are}
                        MyFile.Load(BufferTCPFiles, Razdel, Podrazdel, UserID, MaterialID, FilePrefix + LinkData("Номер ссылки"), False)
                        are.WaitOne()
                        ' Any status other than ErrorExec counts as a success; the downloaded
                        ' local file is then copied over the chosen path.
                        If MyFile.NowStatus <> FileWorkTCP.TypeEvent.ErrorExec Then
                            Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Файл загружен!", 3, Nothing))
                            FileIO.FileSystem.CopyFile(MyFile.FData.LocalPathFile, SaveDialog.FileName, True)
                            ' The first-download tip appears while manual is 1 and manual_loadlink
                            ' is 0. The answer stores load_openafter as 1 for yes and 0 for no,
                            ' and manual_loadlink is set to 1 so the tip is not shown again.
                            If Parameters.Item("manual").Value = 1 AndAlso Parameters.Item("manual_loadlink").Value = 0 Then
                                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы загрузили первый файл!" & vbNewLine &
                                                                                       "Знайте, что все загруженные файлы в этом клиенте будут доступны вам автономно. Даже при отключенном интернет соединении :)" & vbNewLine &
                                                                                       "Желаете открыть окно с загруженным файлом?", "Справочная информация", 3, 2, "", 0))
                                ' SelectFileInFolder opens Explorer only when load_openafter is 1,
                                ' so answering no here also stops the folder from opening on later
                                ' downloads.
                                If GlobalMessageEl.LastResult = 0 Then
                                    If Parameters.Item("load_openafter").Value = 0 Then
                                        SetParameter("load_openafter", 1, "")
                                    End If
                                    SelectFileInFolder(SaveDialog.FileName)
                                Else
                                    If Parameters.Item("load_openafter").Value = 1 Then
                                        SetParameter("load_openafter", 0, "")
                                    End If
                                End If
                                SetParameter("manual_loadlink", 1, "")
                            Else
                                SelectFileInFolder(SaveDialog.FileName)
                            End If
                        Else
                            Return 0
                        End If
                    End If
                    ' Reached after a completed download as well as after a cancelled dialog.
                    Return 0
                End If
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Файл можно будет скачать при активном соединении с сервером." & vbNewLine &
                                                                       "На данный момент подключение отсутствует.", "Ссылки FS Visio " + Version, 2, 0, "", 0))
                Return 0
            End If
            ' A non-server path has "$FTPSERVER$" replaced first and must then parse as an
            ' absolute http, https or ftp URI. Local paths, relative strings and other schemes are
            ' refused with error 12 and never reach Process.Start.
            Dim TargetUri As Uri = Nothing
            If Not Uri.TryCreate(LinkPath.Replace("$FTPSERVER$", Parameters.Item("srv_ftp").StrValue), UriKind.Absolute, TargetUri) OrElse
               Not (TargetUri.Scheme = Uri.UriSchemeHttp OrElse TargetUri.Scheme = Uri.UriSchemeHttps OrElse TargetUri.Scheme = Uri.UriSchemeFtp) Then
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 12: ссылка не является веб-адресом и не может быть открыта", "Ошибка FS Visio", 1, 0, "", 0))
                Console.WriteConsole("Ошибка 12: ссылка не является веб-адресом - " + LinkPath, 1, 0)
                Return 0
            End If
            Process.Start(TargetUri.AbsoluteUri)
            Return 2
        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 12: " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
            Console.WriteConsole("Ошибка 12: " + ex.Message, 1, 0)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Clicks anywhere on the control expand or collapse it, except clicks that belong to its
    ''' active parts.
    ''' </summary>
    Private Sub OpenCloseBlock_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        ' Clicks on an element that carries a Tag, such as LinkImg after Init, or on an element
        ' inside a TCPImage, are marked handled and do not toggle the block.
        If CType(e.OriginalSource, FrameworkElement).Tag IsNot Nothing OrElse TypeOf (CType(VisualTreeHelper.GetParent(CType(e.OriginalSource, FrameworkElement)), FrameworkElement)).Parent Is TCPImage Then
            e.Handled = True
        Else
            ' While editing, the block stays as it is, and so does an unsaved link whose
            ' dictionary holds only its number.
            If StatusEdit Then Exit Sub

            If LinkData.Count <= 1 Then Exit Sub

            If LinkData.Count <= 1 Then Exit Sub

            ' Toggles the state, recolours the border, and then sets the three detail rows to zero
            ' or auto height to match.
            StatusOpen = Not StatusOpen
            UpdateColor()
            If StatusOpen = False Then
                General.RowDefinitions(1).Height = New GridLength(0)
                General.RowDefinitions(2).Height = New GridLength(0)
                General.RowDefinitions(3).Height = New GridLength(0)
            Else
                General.RowDefinitions(1).Height = New GridLength(1, GridUnitType.Auto)
                General.RowDefinitions(2).Height = New GridLength(1, GridUnitType.Auto)
                General.RowDefinitions(3).Height = New GridLength(1, GridUnitType.Auto)
                ' Lazy load of screenshots: it runs only when the data reports images and the
                ' panel is still empty, so expanding again does not reload them. It makes the same
                ' ScrPanel.Init call that Init makes when UpdateImagesPanel is set.
                If ScrPanel IsNot Nothing Then
                    Dim i = ScrPanel.Count
                    If LinkData.Item("Количество скриншотов") <> "0" And ScrPanel.Count = 0 Then
                        ThreadPool.QueueUserWorkItem(Sub()
                                                         If DopLink Then
                                                             Me.ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, CByte(LinkData("Количество скриншотов")), 160, "LD" + LinkData("Номер ссылки") + "_")
                                                         Else
                                                             Me.ScrPanel.Init(Razdel, Podrazdel, UserID, MaterialID, CByte(LinkData("Количество скриншотов")), 160, "L" + LinkData("Номер ссылки") + "_")
                                                         End If
                                                     End Sub)
                    End If
                End If
            End If
        End If
    End Sub
    '------------------------------------------------ Редактор и сохранение ссылки -------------------------------------------------
    Private Sub EditStartOrCancel() Handles EditImg.MouseLeftButtonDown
        ' Toggles editor mode; the save path also calls it, with StatusNowSave still set, to leave
        ' editor mode without a prompt.
        SetEditor(Not StatusEdit)
    End Sub
    Private Sub SetEditor(StatusEditor As Boolean)
        ' A prompt appears only when leaving editor mode outside a save. A LastResult of 1 keeps
        ' the user in the editor.
        If StatusEditor = False AndAlso Not StatusNowSave Then
            If StatusNewLink Then
                GlobalMessageEl.ShowMessage("Отменить изменения и удалить ссылку?", "Редактор ссылки", 2, 2, "", 0)
                If GlobalMessageEl.LastResult = 1 Then Exit Sub
                ' Confirming the cancel of a never-saved link removes the whole control; the
                ' parent must be a StackPanel, or the cast throws.
                CType(Me.Parent, StackPanel).Children.Remove(Me)
                Exit Sub
            End If
            GlobalMessageEl.ShowMessage("Отменить изменения?", "Редактор ссылки", 2, 2, "", 0)
            If GlobalMessageEl.LastResult = 1 Then Exit Sub
        End If
        ' Editor state changes only after the prompts pass; the editor element, ScrPanel and
        ' LinkPathData then follow it.
        StatusEdit = StatusEditor

        MaterialDirector.InvokeMethod(DataEl, "SetEditor", New Object() {StatusEdit})
        If StatusEdit = False Then
            EditImg.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Elements/EditIco.png", UriKind.Relative))
            LinkImg.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Elements/LinkIco.png", UriKind.Relative))
            EditImg.ToolTip = "Изменить ссылку"
            ' The delete icon is shown only for saved links in editor mode and is hidden again
            ' when leaving it.
            If StatusNewLink = False Then
                DeleteImg.Visibility = Visibility.Hidden
            End If

            ' Leaving without saving reruns Init on a pool thread from the unchanged LinkData,
            ' which restores the displayed values; during a save this step is skipped because the
            ' save path reloads on its own.
            If StatusNowSave = False Then
                ThreadPool.QueueUserWorkItem(Sub() Init(Razdel, Podrazdel, MaterialID, UserID, VisibleNumberLink, LinkData, False))
            End If
        Else
            EditImg.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Elements/CancelIco.png", UriKind.Relative))
            LinkImg.Source = New BitmapImage(New Uri("/TalmeLin;component/Images/Elements/AcceptIco.png", UriKind.Relative))
            EditImg.ToolTip = "Отменить изменения"
            LinkImg.ToolTip = "Применить изменения"
            If StatusNewLink = False Then
                DeleteImg.Visibility = Visibility.Visible
            End If

            ' The screenshot panel is always shown in editor mode, even if Init hid it for a link
            ' with no images, so images can be added.
            If Me.ScrPanel IsNot Nothing Then ScrPanel.Visibility = Visibility.Visible
        End If
        If Me.ScrPanel IsNot Nothing Then ScrPanel.Editor = StatusEdit
        LinkPathData.Editor = StatusEdit
    End Sub
    ''' <summary>
    ''' LinkImg and LinkGoPay share this handler: outside editor mode it opens the link, paying
    ''' first if needed, and in editor mode LinkImg saves the edits.
    ''' </summary>
    Private Sub GoLinkOrSave(sender As Object, e As RoutedEventArgs) Handles LinkImg.MouseLeftButtonDown, LinkGoPay.MouseLeftButtonDown
        If StatusEdit = False Then
            'Элемент не в состоянии редактора - ссылка переходит
            If StatusNowSave Then Exit Sub
            ' Set before queuing, so a second click is ignored until the Finally clears it.
            StatusNowSave = True
            ThreadPool.QueueUserWorkItem(Sub()
                                             Try
                                                 ' Payment is needed when the link has a price, the
                                                 ' user is not its author, and "Срок" is empty or
                                                 ' more than 30 days past. For example, a "Срок" 10
                                                 ' days ago plus 30 days lies 20 days ahead, so the
                                                 ' link opens directly, while one 40 days ago starts
                                                 ' payment.
                                                 If Not String.IsNullOrEmpty(LinkData("Цена")) AndAlso (CInt(LinkData("Код добавившего")) <> UserClient.myID AndAlso (String.IsNullOrEmpty(LinkData("Срок")) OrElse Date.Compare(Date.FromOADate(Double.Parse(LinkData("Срок"), ICult)).AddDays(30), Date.Now) < 0)) Then 'Доступа к файлу нет
                                                     Dim UsersBalance As LoadUpdTCP
                                                     Me.Dispatcher.Invoke(New Action(Sub() GlobalDownMessageEl.SetMessage("PayLink", "Подождите...", 250, 235, 255, 240)))
                                                     ' Anonymous users are refused. Exit Sub inside the
                                                     ' Try still runs the Finally, so the waiting message
                                                     ' and the busy flag are cleared on every exit path.
                                                     If UserClient.AutorizationStatus = False Then
                                                         Console.WriteConsole("Невозможно перейти по платной ссылке - нет авторизации.", 1, 0)
                                                         Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Получить платный материал могут только зарегистрированные пользователи", "Информация FS Visio", 2, 0, "", 0)))
                                                         Exit Sub
                                                     Else
                                                         UsersBalance = New LoadUpdTCP
                                                         ' Balance is fetched first, and an error from the
                                                         ' server stops the flow before any payment.
                                                         If Not UsersBalance.SendQuery("getBalance") Then
                                                             Console.WriteConsole("Ошибка получения информации баланса: " + UsersBalance.InDataHash.Item("Ошибка"), 1, 0)
                                                             Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Ошибка получения информации о балансе. " + UsersBalance.InDataHash.Item("Ошибка"), "Ошибка FS Visio", 1, 0, "", 0)))
                                                             Exit Sub
                                                         Else
                                                             ' Starts at 255 so that only an explicit 0 returned
                                                             ' by the dialog counts as yes.
                                                             Dim MyAnswer As Byte = 255
                                                             ' Предупреждаем пользователя о том, что средств недостаточно
                                                             ' Не хватает средств - останавливаем и предлагаем перейти на страницу пополнения
                                                             If CInt(LinkData("Цена")) > CInt(UsersBalance.InDataHash.Item("Баланс")) Then
                                                                 ' Both values go through CInt: a price of "50"
                                                                 ' against a balance of "30" shows the top-up prompt,
                                                                 ' and a 0 answer opens the balance page. Non-numeric
                                                                 ' text throws and is reported as error 76.
                                                                 Console.WriteConsole("Недостаточно средств для доступа к платной ссылке (" + LinkData("Цена") + " / " + UsersBalance.InDataHash.Item("Баланс") + ")", 1, 0)
                                                                 Me.Dispatcher.Invoke(New Action(Sub()
                                                                                                     MyAnswer = GlobalMessageEl.ShowMessage("У вас недостаточно средств." & vbNewLine & "Для получения доступа к скачиванию этого материала необходимо " + LinkData("Цена") + " FS-Coins." & vbNewLine &
                                                                                                                                            "Ваш текущий баланс: " & UsersBalance.InDataHash.Item("Баланс") & " FS-Coins" & vbNewLine & vbNewLine &
                                                                                                                                            "Желаете перейти на страницу пополнения баланса?", "Доступ к скачиванию", 2, 2, "", 0)
                                                                                                 End Sub))
                                                                 If MyAnswer = 0 Then GlobalMainWindow.BeginLoadOptionPR("Личный кабинет", "Баланс FS-Coins", "")
                                                                 Exit Sub
                                                             Else

                                                                 Me.Dispatcher.Invoke(New Action(Sub()
                                                                                                     MyAnswer = GlobalMessageEl.ShowMessage("Доступ к файлу будет действителен в течение 30 дней после приобретения." & vbNewLine &
                                                                                                                                            "Стоимость доступа: " + LinkData("Цена") + " FS-Coins." & vbNewLine &
                                                                                                                                            "Ваш текущий баланс: " & UsersBalance.InDataHash.Item("Баланс") & " FS-Coins" & vbNewLine & vbNewLine &
                                                                                                                                            "Желаете получить доступ к загружаемому файлу?", "Доступ к скачиванию", 3, 2, "", 0)
                                                                                                 End Sub))
                                                                 ' Only an answer of 0 sends SetPayment; DopLink goes
                                                                 ' to the server as "True" or "False".
                                                                 If MyAnswer = 0 Then
                                                                     UsersBalance = New LoadUpdTCP
                                                                     UsersBalance.DataQuery.TryAdd("Раздел", Razdel.ToString)
                                                                     UsersBalance.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                                                                     UsersBalance.DataQuery.TryAdd("Код материала", MaterialID.ToString)
                                                                     UsersBalance.DataQuery.TryAdd("Ссылка", LinkData("Номер ссылки"))
                                                                     UsersBalance.DataQuery.TryAdd("Допссылка", DopLink.ToString)
                                                                     If Not UsersBalance.SendQuery("SetPayment") Then
                                                                         Console.WriteConsole("Не удалось приобрести доступ к материалу. Причина - " + UsersBalance.ErrData, 1, 0)
                                                                         Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Не удалось приобрести доступ к материалу. Причина - " + UsersBalance.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                                                                         Exit Sub
                                                                     Else
                                                                         ' A "Повтор" key means the link was paid for before;
                                                                         ' its OADate value is shown as the access end date
                                                                         ' in the "f" format.
                                                                         If UsersBalance.InDataHash.ContainsKey("Повтор") Then Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы ранее приобретали доступ к этому материалу! Повторной оплаты не требуется." + vbNewLine + "Материал будет доступен до " + Date.FromOADate(Double.Parse(UsersBalance.InDataHash.Item("Повтор"), ICult)).ToString("f"), "Информация FS Visio", 3, 0, "", 0))
                                                                         ' The overlay is swapped for the normal icon before
                                                                         ' the link opens through the same Link_Click path
                                                                         ' used for free links.
                                                                         Me.Dispatcher.Invoke(Sub() LinkGoPay.Visibility = Visibility.Hidden)
                                                                         Me.Dispatcher.Invoke(Sub() LinkImg.Visibility = Visibility.Visible)
                                                                         Me.Dispatcher.Invoke(New Action(Sub() GlobalDownMessageEl.SetMessage("PayLink", "Доступ получен!", 3, 235, 255, 240)))
                                                                         Link_Click(sender, e)
                                                                     End If
                                                                 Else
                                                                     Exit Sub
                                                                 End If
                                                             End If
                                                         End If
                                                     End If
                                                 Else
                                                     Link_Click(sender, e)
                                                 End If
                                             Catch ex As Exception
                                                 Console.WriteConsole("Ошибка 76: Не удалось скачать платный материал. Причина - " + ex.Message, 1, 0)
                                                 Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 76: Не удалось скачать платный материал. Причина - " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                             Finally
                                                 ' Runs after every outcome, including early exits
                                                 ' and exceptions, and releases the busy flag taken
                                                 ' when the click started.
                                                 Me.Dispatcher.Invoke(New Action(Sub() GlobalDownMessageEl.RemoveMessage("PayLink")))
                                                 StatusNowSave = False
                                             End Try
                                         End Sub)
        Else
            ' Save branch: one pool thread runs the steps in order, first the metadata, then the
            ' file, the screenshots, leaving editor mode, and the reload.
            If StatusNowSave = False Then
                StatusNowSave = True
                Dim ChangedData As New ConcurrentDictionary(Of String, String)

                ErrBlock.ShowMessage("Сохраняем данные...", 0, Nothing)
                ThreadPool.QueueUserWorkItem(Sub() 'Отправка на сервер
                                                 Dim SendServer As LoadUpdTCP = Nothing
                                                 Me.Dispatcher.Invoke(Sub() SendServer = New LoadUpdTCP)
                                                 SendServer.DataQuery.TryAdd("Раздел", Razdel.ToString)
                                                 SendServer.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                                                 SendServer.DataQuery.TryAdd("Код материала", MaterialID.ToString)
                                                 Dim SharedMaterialStatus As Boolean
                                                 ' Without the sharing status the save stops before
                                                 ' anything is sent, and the busy flag is released
                                                 ' here.
                                                 If SendServer.SendQuery("GetSharedStatus") Then
                                                     SharedMaterialStatus = CBool(SendServer.InDataHash.Item("Статус"))
                                                 Else
                                                     Console.WriteConsole("Не удалось получить статус общего доступа материала. Причина - " + SendServer.ErrData, 1, 0)
                                                     Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Не удалось получить статус общего доступа материала. Причина - " + SendServer.ErrData, 4, Nothing))
                                                     StatusNowSave = False
                                                     Exit Sub
                                                 End If

                                                 ' Shared materials and users below privilege 30
                                                 ' always send "Проверено" as "0". Otherwise
                                                 ' in_modautoset 0 asks the user, with 0 meaning
                                                 ' checked, and any other setting sends "1" without
                                                 ' asking.
                                                 If SharedMaterialStatus OrElse UserClient.myPrivilegies < 30 Then
                                                     SendServer.DataQuery.TryAdd("Проверено", "0")
                                                 Else
                                                     If Parameters("in_modautoset").Value = 0 Then
                                                         Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Сохранить с проверкой модератора?", "Редактор материала", 2, 2, "", 0))
                                                         If GlobalMessageEl.LastResult = 0 Then
                                                             SendServer.DataQuery.TryAdd("Проверено", "1")
                                                         Else
                                                             SendServer.DataQuery.TryAdd("Проверено", "0")
                                                         End If
                                                     Else
                                                         SendServer.DataQuery.TryAdd("Проверено", "1")
                                                     End If
                                                 End If


                                                 ' TryAdd never overwrites a key, so values added
                                                 ' here win over any key of the same name the
                                                 ' editor's GetData adds after them.
                                                 SendServer.DataQuery.TryAdd("Номер ссылки", LinkData("Номер ссылки"))

                                                 ' GetData and the reads below run on the UI thread,
                                                 ' where the editor's and LinkPathData's controls
                                                 ' live.
                                                 Me.Dispatcher.Invoke(Sub() MaterialDirector.InvokeMethod(DataEl, "GetData", New Object() {SendServer.DataQuery}))
                                                 Me.Dispatcher.Invoke(Sub()
                                                                          SendServer.DataQuery.TryAdd("Количество скриншотов", ScrPanel.Count.ToString)
                                                                          SendServer.DataQuery.TryAdd("Имя", LinkPathData.LName.Text)
                                                                          ' A server-stored file is sent as the "<A>" marker
                                                                          ' instead of a path; the file itself is uploaded
                                                                          ' only after the server accepts the metadata. A
                                                                          ' non-empty result from CheckFileAgain is shown as a
                                                                          ' warning.
                                                                          If LinkPathData.isAmethystFile Then
                                                                              SendServer.DataQuery.TryAdd("Ссылка", "<A>") ' Проверяем
                                                                              Dim NotUpdatedData As String = LinkPathData.CheckFileAgain()
                                                                              If Not String.IsNullOrEmpty(NotUpdatedData) Then
                                                                                  Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage(NotUpdatedData, 7, Nothing))
                                                                              End If
                                                                          Else
                                                                              SendServer.DataQuery.TryAdd("Ссылка", LinkPathData.LPath.Text)
                                                                          End If
                                                                      End Sub)

                                                 Dim MssgQuery As String
                                                 ' Normal and extra links differ only in the query
                                                 ' name and in the file and image prefix.
                                                 If DopLink Then
                                                     MssgQuery = "SetDopLinkData"
                                                 Else
                                                     MssgQuery = "SetLinkData"
                                                 End If

                                                 If SendServer.SendQuery(MssgQuery) Then
                                                     ' Only "Обновлена" means an existing link was
                                                     ' updated; any other status is taken as a newly
                                                     ' added link.
                                                     If SendServer.InDataHash.Item("Статус") = "Обновлена" Then
                                                         Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Изменения в ссылке сохранены!", 2, Nothing))
                                                     Else
                                                         Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Ссылка добавлена!", 2, Nothing))
                                                         ' The new number has to be stored before the upload
                                                         ' and image save, because both build their names
                                                         ' from it: a returned "15" gives file "L15" and
                                                         ' image prefix "L15_".
                                                         LinkData("Номер ссылки") = SendServer.InDataHash.Item("Номер ссылки")
                                                         If DopLink Then
                                                             ScrPanel.PrefixImage = "LD" + LinkData("Номер ссылки") + "_"
                                                         Else
                                                             ScrPanel.PrefixImage = "L" + LinkData("Номер ссылки") + "_"
                                                         End If
                                                         VisibleNumberLink = "+++"

                                                     End If
                                                     ' Cleared before EditStartOrCancel runs, so leaving
                                                     ' editor mode no longer removes the control.
                                                     StatusNewLink = False

                                                     If LinkPathData.isAmethystFile Then
                                                         ' The file is uploaded under the current user's ID,
                                                         ' and this thread blocks until the transfer signals
                                                         ' the event.
                                                         Dim are As New AutoResetEvent(False)
                                                         Dim MyFile As New FileWorkTCP.TCPFile(ErrBlock) With {.ResetEvent = are}
                                                         If DopLink Then
                                                             MyFile.Send(BufferTCPFiles, Razdel, Podrazdel, UserClient.myID, MaterialID, "LD" + LinkData("Номер ссылки"), LinkPathData.LocalPath) 'Дополнительная ссылка от обычной отличается только приставкой в названии файла
                                                         Else
                                                             MyFile.Send(BufferTCPFiles, Razdel, Podrazdel, UserClient.myID, MaterialID, "L" + LinkData("Номер ссылки"), LinkPathData.LocalPath)
                                                         End If

                                                         are.WaitOne()
                                                         ' An upload error leaves editor mode on and clears
                                                         ' the busy flag, so the user can press accept again.
                                                         If MyFile.NowStatus = FileWorkTCP.TypeEvent.ErrorExec Then
                                                             Me.Dispatcher.Invoke(New Action(Sub() GlobalDownMessageEl.SetMessage("SaveFile", "Ошибка отправки файла.", 3, 235, 255, 240)))
                                                             Console.WriteConsole("Ошибка сохранения файла ссылки", 1, 0)
                                                             StatusNowSave = False
                                                             Exit Sub
                                                         End If
                                                     End If

                                                     Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Сохраняем изображения...", 0, Nothing))
                                                     ' Screenshots are saved after the file, under the
                                                     ' prefix updated above; failure also keeps editor
                                                     ' mode for a retry.
                                                     If Not ScrPanel.SaveImages() Then 'Подгрузка скриншотов
                                                         Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Ошибка сохранения изображений!", 5, Nothing))
                                                         StatusNowSave = False
                                                         Exit Sub
                                                     End If
                                                     ' StatusNowSave is still True here, so SetEditor
                                                     ' leaves editor mode without a prompt and without
                                                     ' its own reload.
                                                     Me.Dispatcher.Invoke(New Action(Sub() EditStartOrCancel()))

                                                     Dim errText As String = ""
                                                     ' The server copy replaces LinkData; on error that
                                                     ' copy is the empty dictionary Links_GetLinkData
                                                     ' returns, and only the message is shown.
                                                     LinkData = Links_GetLinkData(CInt(LinkData("Номер ссылки")), errText)
                                                     If Not String.IsNullOrEmpty(errText) Then
                                                         Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage(errText, 0, Nothing))
                                                     Else
                                                         ' Reloaded with UpdateImagesPanel True, so the saved
                                                         ' screenshots appear without expanding the block
                                                         ' again.
                                                         Init(Razdel, Podrazdel, MaterialID, UserID, VisibleNumberLink, LinkData, True)
                                                     End If
                                                 Else
                                                     ' A rejected save leaves editor mode with the flag
                                                     ' still set, so there is no prompt, no reload, and a
                                                     ' new link is not removed.
                                                     Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage(SendServer.ErrData, 4, Nothing))
                                                     Me.Dispatcher.Invoke(New Action(Sub() EditStartOrCancel()))
                                                 End If
                                                 ' Reached after both a successful save and a
                                                 ' rejected one; the early exits above clear the flag
                                                 ' themselves.
                                                 StatusNowSave = False
                                             End Sub)
            End If
        End If
    End Sub
    Private Sub DeleteImg_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles DeleteImg.MouseLeftButtonDown
        ' Shares the busy flag with saving and paying, so a delete cannot start while one of them
        ' runs.
        If StatusNowSave Then Exit Sub
        StatusNowSave = True
        ErrBlock.ShowMessage("Удаляем ссылку...", 0, Nothing)
        ThreadPool.QueueUserWorkItem(Sub()
                                         If Links_DeleteLink(CInt(LinkData("Номер ссылки"))) Then
                                             Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Ссылка удалена!", 0, Nothing))
                                             ' Keeps the confirmation visible for two seconds
                                             ' before the control removes itself from its
                                             ' StackPanel.
                                             Thread.Sleep(2000)
                                             Me.Dispatcher.Invoke(Sub() CType(Me.Parent, StackPanel).Children.Remove(Me))
                                         Else
                                             Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Ссылка не удалена.", 2, Nothing))
                                             StatusNowSave = False
                                         End If
                                     End Sub)
    End Sub
    ''' <summary>
    ''' Удаление ссылки из БД
    ''' </summary>
    Public Function Links_DeleteLink(LinkNum As Integer) As Boolean
        ' Runs on a pool thread and shows the confirmation through the Dispatcher; a LastResult of
        ' 1 cancels.
        Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы действительно желаете удалить эту ссылку?" + vbNewLine +
                                                               "Восстановить ссылку после удаления невозможно.", "Редактор ссылки", 2, 2, "", 0))
        If GlobalMessageEl.LastResult = 1 Then Return False

        ' Number 0 marks an unsaved link, which has nothing to delete on the server.
        If LinkNum = 0 Then
            Console.WriteConsole("Ошибка 103: Невозможно удалить ссылку без ее порядкового номера.", 1, 0)
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 103: Невозможно удалить ссылку без ее порядкового номера.", "Ошибка FS Visio", 1, 0, "", 0))
            Return False
        End If
        If MaterialID = 0 Then
            Console.WriteConsole("Ошибка 104: Невозможно удалить ссылку без кода материала.", 1, 0)
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 103: Невозможно удалить ссылку без кода материала.", "Ошибка FS Visio", 1, 0, "", 0))
            Return False
        End If


        Try
            Dim deleteQuery As LoadUpdTCP
            deleteQuery = New LoadUpdTCP()
            deleteQuery.DataQuery.TryAdd("Раздел", Razdel.ToString)
            deleteQuery.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            deleteQuery.DataQuery.TryAdd("Код материала", MaterialID.ToString)
            deleteQuery.DataQuery.TryAdd("Номер ссылки", LinkNum.ToString)
            deleteQuery.DataQuery.TryAdd("Дополнительная", CStr(DopLink))
            ' Success returns True through the final Return; an empty reply body is not checked.
            If deleteQuery.SendQuery("DeleteLinkData") Then
            Else
                Console.WriteConsole("Ссылка не удалена. " + deleteQuery.ErrData, 1, 0)
                Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ссылка не удалена. " + deleteQuery.ErrData, "Ошибка FS Visio", 1, 0, "", 0))
                Return False
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 105: Попытка удалить ссылку завершилось с ошибкой. Причина - " + ex.Message, 1, 0)
            Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 105: Попытка удалить ссылку завершилось с ошибкой. Причина - " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The moderator button only shows a notice for now.
    ''' </summary>
    Private Sub ButtonPanel_Click(sender As Object, e As RoutedEventArgs) Handles ButtonPanel.Click
        GlobalMessageEl.ShowMessage("Панель модератора в разработке.", "Уведомление", 2, 0, "", 0)
    End Sub
    Private Sub ButtonLoyal_Click(sender As Object, e As RoutedEventArgs) Handles ButtonLoyal.Click
        ' Privilege is checked again here because the button's visibility is set only when Init
        ' runs.
        If UserClient.myPrivilegies > 30 Then
            Dim LoyaltyPanel As LoyaltyWi = New LoyaltyWi With {.Owner = My.Application.MainWindow}
            LoyaltyPanel.Init(Razdel, Podrazdel, UserID, MaterialID, CInt(LinkData("Номер ссылки")), DopLink)
            LoyaltyPanel.ShowDialog()
            ' A returned value of 0 means nothing to send; the dialog's values are read into
            ' locals before the work item is queued.
            If LoyaltyPanel.returnFCoins <> 0 Then
                GlobalDownMessageEl.SetMessage("Loyalty", "Запрос на вознаграждение", 250, 235, 255, 240)
                Dim RewardCoins As Byte = LoyaltyPanel.returnFCoins
                Dim RewardMessage As String = LoyaltyPanel.returnMessage
                ThreadPool.QueueUserWorkItem(Sub()
                                                 Try
                                                     Dim UpdateSQL As LoadUpdTCP = New LoadUpdTCP
                                                     UpdateSQL.DataQuery.TryAdd("Раздел", Razdel.ToString)
                                                     UpdateSQL.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                                                     UpdateSQL.DataQuery.TryAdd("Материал", MaterialID.ToString)
                                                     UpdateSQL.DataQuery.TryAdd("Ссылка", LinkData("Номер ссылки"))
                                                     UpdateSQL.DataQuery.TryAdd("Тип", DopLink.ToString)
                                                     UpdateSQL.DataQuery.TryAdd("Награда", RewardCoins.ToString)
                                                     UpdateSQL.DataQuery.TryAdd("Сообщение", RewardMessage)
                                                     If UpdateSQL.SendQuery("SetLoyalty") Then
                                                         ' The author code is set to "1" locally and Init
                                                         ' runs again on the pool thread, which hides the
                                                         ' loyalty button through its author check and shows
                                                         ' OwnLink only to the user whose ID is 1.
                                                         LinkData("Код добавившего") = "1"
                                                         Init(Razdel, Podrazdel, MaterialID, UserID, VisibleNumberLink, LinkData, True)
                                                     Else
                                                         ' A server refusal is turned into an exception so it
                                                         ' shares the error-57 report with network failures.
                                                         Throw New Exception(UpdateSQL.InDataHash.Item("Ошибка"))
                                                     End If
                                                 Catch ex As Exception
                                                     Console.WriteConsole("Ошибка 57: Не удалось присвоить награду за ссылку пользователя. Причина: " + ex.Message, 1, 0)
                                                     Me.Dispatcher.Invoke(New Action(Sub() GlobalMessageEl.ShowMessage("Ошибка 57: Награда за ссылку не назначена. Причина - " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0)))
                                                 End Try
                                                 ' Removes the waiting message after both success and
                                                 ' failure.
                                                 Me.Dispatcher.Invoke(New Action(Sub() GlobalDownMessageEl.RemoveMessage("Loyalty")))
                                             End Sub)
            End If
        End If
    End Sub

    ''' <summary>
    ''' -- 1 -- Добавление перехода по ссылке для конкретной ссылки
    ''' </summary>
    Public Function Links_AddClick(LinkID As Integer) As Boolean
        ' Nothing is sent without a connection, and the displayed counter stays unchanged.
        If UserClient.ConnectStatus Then
            Dim CountClicks As LoadUpdTCP
            CountClicks = New LoadUpdTCP()
            CountClicks.DataQuery.TryAdd("Раздел", Razdel.ToString)
            CountClicks.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            CountClicks.DataQuery.TryAdd("Материал", MaterialID.ToString)
            CountClicks.DataQuery.TryAdd("Номер ссылки", LinkID.ToString)
            CountClicks.DataQuery.TryAdd("Доп", DopLink.ToString)

            If CountClicks.SendQuery("AddLinkClick") Then
            Else
                Console.WriteConsole("Ошибка 38: переход по ссылке не зарегистрирован сервером. " + CountClicks.ErrData, 1, 0)
                Return False
            End If
        Else
            Return False
        End If
        ' The counter is raised locally instead of reloaded, so "7" becomes "8", and it flashes
        ' green; non-numeric text would throw here.
        Me.Dispatcher.Invoke(Sub() ClickCount.Text = (CInt(ClickCount.Text) + 1).ToString)
        Me.Dispatcher.Invoke(Sub() ClickCount.DataCount.Background = A_FlashSolidColorBrushUI(Colors.LightGreen, Colors.Transparent, 0.5))
        Return True
    End Function
    ''' <summary>
    ''' Открываем проводник в указанной директории с выделением указанного файла
    ''' </summary>
    ''' <param name="FullNameFile">Полный путь к файлу</param>
    Public Sub SelectFileInFolder(FullNameFile As String)
        Try
            ' Explorer opens only while load_openafter is 1; the "/select," argument opens the
            ' folder with the file highlighted. Failures are only logged as error 18.
            If Parameters.Item("load_openafter").Value = 1 Then
                Dim proc As New Process()
                proc.StartInfo.FileName = "explorer.exe"
                proc.StartInfo.Arguments = "/select, " & FullNameFile
                proc.Start()
            End If
        Catch ex As Exception
            Console.WriteConsole("Ошибка 18: Не удалось отобразить файл в указанной директории - " + FullNameFile, 2, 0)
        End Try
    End Sub
    ''' <summary>
    ''' Загрузка данных по ссылке
    ''' </summary>
    ''' <param name="LinkNum">Номер ссылки</param>
    Public Function Links_GetLinkData(LinkNum As Integer, ByRef ErrorStatus As String) As ConcurrentDictionary(Of String, String)
        ' Always returns a dictionary, empty on any failure; ErrorStatus is empty only after a
        ' successful query.
        Dim LData As ConcurrentDictionary(Of String, String)
        LData = New ConcurrentDictionary(Of String, String)
        If Not UserClient.ConnectStatus Then
            ErrorStatus = "Нет подключения к серверу. Ссылка не загружена."
            Return LData
        Else
            Dim GetSQL As LoadUpdTCP
            GetSQL = New LoadUpdTCP
            ' Extra links are requested by number alone, without section and subsection.
            If Not DopLink Then
                GetSQL.DataQuery.TryAdd("Раздел", Razdel.ToString)
                GetSQL.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
            End If
            GetSQL.DataQuery.TryAdd("Ссылка", LinkNum.ToString)

            Dim MssgQuery As String
            If DopLink Then
                MssgQuery = "GetDopLinkData"
            Else
                MssgQuery = "GetLinkData"
            End If

            If Not GetSQL.SendQuery(MssgQuery) Then
                ErrorStatus = GetSQL.ErrData
                Return LData
            Else
                ' The "Данные" field is split into key/value pairs by getDataFromMessages, with
                ' ChrW(3) passed as the delimiter argument.
                LData = getDataFromMessages(GetSQL.InDataHash.Item("Данные"), ChrW(3))
                ErrorStatus = ""
                Return LData
            End If
        End If
    End Function
    ''' <summary>
    ''' Смена статуса локального сохранения материалов
    ''' </summary>
    Private Sub LocalSave_Mod_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles LocalSave_Mod.MouseLeftButtonDown
        ' Only saved links whose data carries the "Локально" key can change their local-save
        ' status.
        If LinkData.Item("Номер ссылки") <> "0" AndAlso LinkData.ContainsKey("Локально") Then
            GlobalMessageEl.ShowMessage("Укажите название сохраненной папки (для удобного поиска)", "Выставление статуса локального сохранения", 3, 1, "Отсутствие текста сбросит статус локальной загрузки", 0)
            ' A change is sent only when the user confirms with 0 and the folder text differs from
            ' the stored value; an empty answer resets the status.
            If GlobalMessageEl.LastResult = 0 AndAlso GlobalMessageEl.LastAnswer <> LinkData.Item("Локально") Then 'Процедура изменения статуса локальной загрузки
                ThreadPool.QueueUserWorkItem(Sub()
                                                 Try
                                                     Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Изменяем статус...", 0, Nothing))
                                                     Dim SendData As LoadUpdTCP = New LoadUpdTCP
                                                     SendData.DataQuery.TryAdd("Раздел", Razdel.ToString)
                                                     SendData.DataQuery.TryAdd("Подраздел", Podrazdel.ToString)
                                                     SendData.DataQuery.TryAdd("Материал", MaterialID.ToString)
                                                     SendData.DataQuery.TryAdd("Ссылка", LinkData.Item("Номер ссылки"))
                                                     If DopLink Then
                                                         SendData.DataQuery.TryAdd("ДопСсылка", "1")
                                                     Else
                                                         SendData.DataQuery.TryAdd("ДопСсылка", "0")
                                                     End If

                                                     ' GlobalMessageEl.LastAnswer is read again inside
                                                     ' the work item rather than captured before it is
                                                     ' queued.
                                                     SendData.DataQuery.TryAdd("Папка", GlobalMessageEl.LastAnswer)
                                                     If Not SendData.SendQuery("ChangeLocalSaveLink") Then
                                                         Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage(SendData.ErrData, 5, Nothing))
                                                     Else
                                                         ' LinkData keeps the raw answer, which the next
                                                         ' comparison checks, while the tooltip shows the
                                                         ' answer followed by the date in "dd MMMM yyyy"
                                                         ' form.
                                                         LinkData.Item("Локально") = GlobalMessageEl.LastAnswer
                                                         If String.IsNullOrEmpty(GlobalMessageEl.LastAnswer) Then
                                                             Me.Dispatcher.Invoke(Sub() LocalSavedSet = "")
                                                         Else
                                                             Me.Dispatcher.Invoke(Sub() LocalSavedSet = GlobalMessageEl.LastAnswer + vbNewLine + "[ " + Date.Now.ToString("dd MMMM yyyy") + " ]")
                                                         End If
                                                         Me.Dispatcher.Invoke(Sub() ErrBlock.ShowMessage("Статус успешно изменен!", 3, Nothing))
                                                     End If
                                                 Catch ex As Exception
                                                     Console.WriteConsole("Ошибка 77: Не удалось изменить статус локальной загрузки. Причина: " + ex.Message, 1, 0)
                                                     Me.Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Ошибка 77: Не удалось изменить статус локальной загрузки. Причина - " + ex.Message, "Ошибка FS Visio", 1, 0, "", 0))
                                                 End Try

                                             End Sub)
            End If
        End If
    End Sub

End Class
