' Shows a material's stored images as an animated, stacked carousel, lets the user edit that set,
' and then applies the edits on the server. Init loads the images into the Gen panel. There,
' z-index 3, 2 and 1 mark the three visible cards from front to back, and z-index 0 plus a Tag
' position marks the hidden rest; the slide buttons rotate these values and SetStoryboard animates
' each move. Setting Editor to True moves the same TCPImage elements into EditImages, where a
' right click marks or drops an entry, dragging reorders and AddImageButton appends local files.
' SaveImages then reads the panel order into ImagesList and sends deletes, renames and uploads in
' that order, using the identifying fields and PrefixImage that Init stored.
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Input
Imports System.Windows.Controls

Public Class El_EditLogo
    Public Sub New()

        ' Этот вызов является обязательным для конструктора.
        InitializeComponent()
        ' Runs after InitializeComponent has created the four text elements, passing each markup
        ' font size through ModFS.getVSize once.
        Me.CountImages.FontSize = ModFS.getVSize(Me.CountImages.FontSize)
        Me.AddImageButton.FontSize = ModFS.getVSize(Me.AddImageButton.FontSize)
        Me.ErrorText.FontSize = ModFS.getVSize(Me.ErrorText.FontSize)
        Me.DescrText.FontSize = ModFS.getVSize(Me.DescrText.FontSize)

    End Sub
    ''' <summary>
    ''' Resets the control and loads ImgCount stored images named NameImg plus a zero-based index,
    ''' e.g. "Logo0" and "Logo1" for the default prefix. Each element access goes through
    ''' Dispatcher.Invoke, which blocks until the UI thread has run it, so Init can be called from a
    ''' worker thread.
    ''' </summary>
    Public Sub Init(R As Byte, PR As Byte, U As Integer, M As Integer, ImgCount As Byte, SizePrew As Integer, Optional NameImg As String = "Logo")

        Me.Razdel = R
        Me.Podrazdel = PR
        Me.UserID = U
        Me.MaterialID = M
        Me.ImageCount = ImgCount
        Me.DecoderSize = SizePrew
        Me.PrefixImage = NameImg
        ' The counter restarts at the first image, which is the element given z-index 3 below.
        Me.SelectedNum = 1
        ImagesList.Clear()
        Me.Dispatcher.Invoke(New Action(Sub()
                                            Me.Gen.Children.Clear()
                                            Me.CountImages.Text = "1/" & ImageCount
                                            Me.General.MinHeight = 1
                                        End Sub))
        ' With no stored images a placeholder goes on top. It has no ImagesList entry, and
        ' entering edit mode clears it from Gen along with everything else.
        If ImgCount = 0 Then
            Dim NoLogo As TCPImage
            Me.Dispatcher.Invoke(New Action(Sub()
                                                NoLogo = New TCPImage
                                                Panel.SetZIndex(NoLogo, 3)
                                                NoLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), Me.DecoderSize)
                                                Me.Gen.Children.Add(NoLogo)
                                            End Sub))
            Return
        End If
        For n As Integer = 0 To ImgCount - 1
            ' Stored images start with Position equal to PositionNew, so SaveImages sees nothing
            ' to rename until the order changes.
            Dim NewData As New ImageData With {.isOld = True, .Position = n, .PositionNew = n}
            Me.Dispatcher.Invoke(New Action(Sub()
                                                NewData.ThisImage = New TCPImage With {.MaxWidth = Me.DecoderSize}
                                                If n = 0 Then NewData.ThisImage.Opacity = 1 Else NewData.ThisImage.Opacity = 0
                                                ' The first three images get z-index 3, 2 and 1. All
                                                ' others share 0 and differ only by Tag, their
                                                ' 1-based place in the sequence, which the slide
                                                ' methods use as a queue position behind the visible
                                                ' cards.
                                                If n < 3 Then Panel.SetZIndex(NewData.ThisImage, 3 - n) Else Panel.SetZIndex(NewData.ThisImage, 0)
                                                NewData.ThisImage.Tag = n + 1
                                                NewData.ThisImage.LoadImage(Me.Razdel, Me.Podrazdel, Me.MaterialID, Me.UserID, NameImg & n, Me.DecoderSize)
                                                Me.ImagesList.Add(NewData)
                                                Me.Gen.Children.Add(NewData.ThisImage)
                                                ' The handler is attached to each image rather than
                                                ' to the panel because
                                                ' EditImages_MouseRightButtonDown casts its sender
                                                ' to TCPImage.
                                                AddHandler NewData.ThisImage.MouseRightButtonDown, AddressOf EditImages_MouseRightButtonDown
                                            End Sub))

        Next
    End Sub
    ''' <summary>
    ''' Backing field of Editor. Assigning it directly changes the flag without moving any elements
    ''' between the panels.
    ''' </summary>
    Public statEdit As Boolean = False 'Статус редактирования
    Public Property Editor As Boolean
        Set(ByVal value As Boolean)
            statEdit = value
            If value Then
                ModFS.A_ShowUI(Me.EditGrid, 0.3, 0)
                Me.ShowGrid.Visibility = Visibility.Collapsed
                For Each el In Me.ImagesList

                    el.ThisImage.Margin = New Thickness(10, 10, 10, 10)
                    el.ThisImage.Opacity = 1
                    el.ThisImage.MaxWidth = Me.DecoderSize
                    ' The element is removed from Gen before being added to EditImages because a
                    ' WPF element can have only one parent panel.
                    Me.Gen.Children.Remove(el.ThisImage)
                    Me.EditImages.Children.Add(el.ThisImage)
                Next
                ' Clears whatever is still in Gen, such as the placeholder, which has no
                ' ImagesList entry.
                Me.Gen.Children.Clear()

                Me.AddImageButton.Visibility = Visibility.Visible
            Else
                ' Leaving edit mode keeps only stored images: additions not yet uploaded are
                ' dropped, and entries marked for deletion are put back and unmarked. Leaving
                ' without SaveImages therefore cancels the pending edits.
                ModFS.A_ShowUI(Me.ShowGrid, 0.3, 0)
                Me.EditGrid.Visibility = Visibility.Collapsed
                Dim Delempty As New List(Of ImageData)
                For Each el In Me.ImagesList
                    If el.isOld Then
                        el.isDelete = False
                        el.ThisImage.Margin = New Thickness(0, 0, 0, 0)
                        ' Z-indices are not changed in edit mode, so the image that was in front
                        ' before editing becomes the visible one again.
                        If Panel.GetZIndex(el.ThisImage) = 3 Then
                            el.ThisImage.Opacity = 1
                        Else
                            el.ThisImage.Opacity = 0
                        End If
                        el.ThisImage.MaxWidth = Me.DecoderSize
                        Me.EditImages.Children.Remove(el.ThisImage)
                        Me.Gen.Children.Add(el.ThisImage)
                    Else
                        ' Unsaved entries are collected here and removed after the loop, since
                        ' changing a List inside its own For Each throws.
                        Delempty.Add(el)
                    End If
                Next
                For Each el In Delempty
                    Me.EditImages.Children.Remove(el.ThisImage)
                    Me.ImagesList.Remove(el)
                Next
                ' ImageData is a structure, so a field change must be made on a copy and written
                ' back by index. Changing a For Each loop variable does not reach the list.
                For n As Integer = 0 To Me.ImagesList.Count - 1
                    Dim ResetEl = Me.ImagesList(n)
                    ResetEl.isDelete = False
                    Me.ImagesList(n) = ResetEl
                Next
                ' If every entry was an unsaved addition, the carousel falls back to the
                ' placeholder.
                If Me.ImagesList.Count = 0 Then
                    Dim NoLogo As New TCPImage
                    Panel.SetZIndex(NoLogo, 3)
                    NoLogo.SetImage(New Uri("/TalmeLin;component/Images/Design/PRData/NoLogo.png", UriKind.Relative), Me.DecoderSize)
                    Me.Gen.Children.Add(NoLogo)
                End If

                Me.AddImageButton.Visibility = Visibility.Collapsed

            End If

        End Set
        Get
            Return statEdit
        End Get
    End Property
    Public ImagesList As New List(Of ImageData)
    ''' <summary>
    ''' One record per image. Because it is a value type, updates everywhere in this class copy an
    ''' item, change it and store it back.
    ''' </summary>
    Public Structure ImageData
        ''' <summary>
        ''' Index in the stored file name as loaded or last saved. The value -1 marks an image added
        ''' from disk and not yet uploaded.
        ''' </summary>
        Dim Position As Integer
        ''' <summary>
        ''' Target index: the element's place in EditImages. SaveImages writes it, and a right-click
        ''' removal shifts it.
        ''' </summary>
        Dim PositionNew As Integer
        ''' <summary>
        ''' True once the image exists on the server, either loaded by Init or uploaded by
        ''' SaveImages.
        ''' </summary>
        Dim isOld As Boolean
        ''' <summary>
        ''' Set by a right click in edit mode. SaveImages deletes the stored file and drops the
        ''' entry.
        ''' </summary>
        Dim isDelete As Boolean
        ''' <summary>
        ''' Local path, set only for files added through AddImageButton. SaveImages uploads from it
        ''' and finds uploaded entries by it.
        ''' </summary>
        Dim PathTo As String
        Dim ThisImage As TCPImage
    End Structure
    ''' <summary>
    ''' Counts entries not marked for deletion, including additions not yet uploaded.
    ''' </summary>
    Public ReadOnly Property Count As Integer
        Get
            Dim i As Integer = 0
            For Each el In ImagesList
                If Not el.isDelete Then i += 1
            Next
            Return i
        End Get
    End Property

    ''' <summary>
    ''' Razdel, Podrazdel, UserID and MaterialID are sent with every load, delete, rename and upload
    ''' request to identify this image set.
    ''' </summary>
    Public Razdel As Byte
    Public Podrazdel As Byte
    ''' <summary>
    ''' Sequence length for the counter and the slide methods; hidden images carry Tags from 4 up to
    ''' this value.
    ''' </summary>
    Public ImageCount As Byte
    Public UserID As Integer
    Public MaterialID As Integer
    ''' <summary>
    ''' File name stem: the stored image at index k is named PrefixImage followed by k.
    ''' </summary>
    Public PrefixImage As String
    ''' <summary>
    ''' Base image width. The visible cards use DecoderSize minus 40, 60 and 80; with 300 that gives
    ''' widths of 260, 240 and 220.
    ''' </summary>
    Public DecoderSize As Integer

    ''' <summary>
    ''' 1-based number of the front image, shown in CountImages as "k/ImageCount".
    ''' </summary>
    Private SelectedNum As Integer = 1
    ''' <summary>
    ''' The counter and the stack rotation stay in step only because both wrap at ImageCount.
    ''' </summary>
    Private Sub LeftSlide_Click(sender As Object) Handles LeftSlide.Click
        UpdateDescrNum(False)
        Select_PrewEl()
    End Sub

    Private Sub RightSlide_Click(sender As Object) Handles RightSlide.Click
        UpdateDescrNum(True)
        Select_NextEl()
    End Sub

    ''' <summary>
    ''' Wraps in both directions. Example with ImageCount 3: forward from 3 gives 4, which resets to
    ''' 1 and shows "1/3"; backward from 1 gives 0, which becomes 3.
    ''' </summary>
    Private Sub UpdateDescrNum(AddNum As Boolean)
        If AddNum Then
            SelectedNum += 1
            If SelectedNum > Me.ImageCount Then SelectedNum = 1
        Else
            SelectedNum -= 1
            If SelectedNum = 0 Then SelectedNum = Me.ImageCount
        End If
        Me.CountImages.Text = CStr(SelectedNum) & "/" & Me.ImageCount
    End Sub

    ''' <summary>
    ''' Rotates the stack one step back. The front card becomes second, second becomes third, third
    ''' becomes hidden with Tag 4, every other hidden Tag goes up by one, and the image with Tag
    ''' equal to ImageCount jumps to the front. Example with five images, Tags 1 to 5: image 3
    ''' becomes hidden Tag 4, image 4 moves to Tag 5, and image 5 comes to the front. Each element
    ''' is visited once, so a Tag changed earlier in the loop is not acted on again.
    ''' </summary>
    Private Sub Select_PrewEl()
        Dim StBrd As New Storyboard
        For Each El As TCPImage In Me.Gen.Children

            Select Case Panel.GetZIndex(El)

                Case 3
                    Panel.SetZIndex(El, 2)
                    SetStoryboard(StBrd, El, 2)
                Case 2
                    ' With two images the second card comes straight to the front instead of
                    ' moving back.
                    Select Case Me.ImageCount
                        Case > 2
                            Panel.SetZIndex(El, 1)
                            SetStoryboard(StBrd, El, 3)
                        Case Else
                            Panel.SetZIndex(El, 3)
                            SetStoryboard(StBrd, El, 1)
                    End Select
                Case 1
                    ' With three images the back card wraps to the front. Type 11 places it there
                    ' at once, fading in from 0 while growing from a width of 50.
                    Select Case Me.ImageCount
                        Case > 3
                            Panel.SetZIndex(El, 0)
                            SetStoryboard(StBrd, El, 4)
                            El.Tag = 4
                        Case Else
                            Panel.SetZIndex(El, 3)
                            SetStoryboard(StBrd, El, 11)
                    End Select
                Case Else
                    ' Hidden images are told apart only by Tag; matching ImageCount finds the last
                    ' one in the sequence.
                    Select Case CInt(El.Tag)
                        Case Me.ImageCount
                            Panel.SetZIndex(El, 3)
                            SetStoryboard(StBrd, El, 12)
                        Case Else
                            Dim i As Integer = CInt(El.Tag) + 1
                            El.Tag = i
                    End Select

            End Select

        Next
        StBrd.Begin()
    End Sub

    ''' <summary>
    ''' Rotates one step forward, the inverse of Select_PrewEl. The front card goes to the end of
    ''' the hidden queue, second and third move up, and the hidden image with Tag 4 becomes third.
    ''' Example with five images: image 1 becomes hidden Tag 5, image 2 comes to the front, image 4
    ''' becomes third and image 5 drops to Tag 4.
    ''' </summary>
    Private Sub Select_NextEl()
        Dim StBrd As New Storyboard

        For Each El As TCPImage In Me.Gen.Children
            Select Case Panel.GetZIndex(El)
                Case 3
                    ' With exactly three images the front card goes straight to the back, its
                    ' width restarting at 100 (type 31). With a single image no case matches and
                    ' nothing moves.
                    Select Case Me.ImageCount
                        Case > 3
                            Panel.SetZIndex(El, 0)
                            SetStoryboard(StBrd, El, 4)
                            El.Tag = Me.ImageCount
                        Case 3
                            Panel.SetZIndex(El, 1)
                            SetStoryboard(StBrd, El, 31)
                        Case 2
                            Panel.SetZIndex(El, 2)
                            SetStoryboard(StBrd, El, 2)
                    End Select
                Case 2
                    Panel.SetZIndex(El, 3)
                    SetStoryboard(StBrd, El, 1)
                Case 1
                    Panel.SetZIndex(El, 2)
                    SetStoryboard(StBrd, El, 2)
                Case Else
                    Select Case CInt(El.Tag)
                        Case 4
                            Panel.SetZIndex(El, 1)
                            SetStoryboard(StBrd, El, 32)
                        Case Else
                            Dim i As Integer = CInt(El.Tag) - 1
                            El.Tag = i
                    End Select
            End Select

        Next
        StBrd.Begin()
    End Sub

    ''' <summary>
    ''' Adds three 0.3-second animations (Margin, Opacity and MaxWidth) for one element to StoryBrd,
    ''' with TypeAnim choosing the target layout. Each uses FillBehavior.Stop, so when it ends the
    ''' property falls back to its local value. The local value is therefore set to the end value
    ''' while the animation is built, and the element stays put afterwards.
    ''' </summary>
    Private Sub SetStoryboard(ByRef StoryBrd As Storyboard, Element As FrameworkElement, TypeAnim As Byte)
        Dim ThickOut As New ThicknessAnimation With {.Duration = New Duration(TimeSpan.FromSeconds(0.3)), .FillBehavior = FillBehavior.Stop}
        Dim opacOut As New DoubleAnimation With {.Duration = New Duration(TimeSpan.FromSeconds(0.3)), .FillBehavior = FillBehavior.Stop}
        Dim MaxWOut As New DoubleAnimation With {.Duration = New Duration(TimeSpan.FromSeconds(0.3)), .FillBehavior = FillBehavior.Stop}
        Dim SkipToTrans, SkipToOpac, SkipToMaxW As Boolean
        SkipToTrans = False : SkipToOpac = False : SkipToMaxW = False

        ' Layouts: 1 is the front card (margin 0, opacity 1); 2 and 3 are the second and third
        ' cards, offset 40 and 80 at opacity 0.5 and 0.25; 4 is hidden (transparent, width 50,
        ' margin kept); 5 is the resting front image at full DecoderSize; 51 is any other image at
        ' rest, moved onto the front one and made transparent.
        Select Case TypeAnim
            Case 1
                ThickOut.To = New Thickness(0, 0, 0, 0)
                opacOut.To = 1
                MaxWOut.To = Me.DecoderSize - 40
            ' Variants 11, 12, 31 and 32 set some From and local values themselves and raise the
            ' matching Skip flags so the generic code below keeps them. A From equal to its To
            ' makes that property jump instead of animate.
            Case 11
                SkipToTrans = True
                SkipToOpac = True
                SkipToMaxW = True
                ThickOut.From = New Thickness(0, 0, 0, 0)
                Element.Margin = New Thickness(0, 0, 0, 0)
                ThickOut.To = New Thickness(0, 0, 0, 0)
                opacOut.From = 0
                Element.Opacity = 1
                opacOut.To = 1
                MaxWOut.From = 50
                Element.MaxWidth = Me.DecoderSize - 40
                MaxWOut.To = Me.DecoderSize - 40
            Case 12
                SkipToTrans = True
                ThickOut.From = New Thickness(0, 0, 0, 0)
                Element.Margin = New Thickness(0, 0, 0, 0)
                ThickOut.To = New Thickness(0, 0, 0, 0)
                opacOut.To = 1
                MaxWOut.To = Me.DecoderSize - 40
            Case 2
                ThickOut.To = New Thickness(40, 0, 0, 40)
                opacOut.To = 0.5
                MaxWOut.To = Me.DecoderSize - 60
            Case 3
                ThickOut.To = New Thickness(80, 0, 0, 80)
                opacOut.To = 0.25
                MaxWOut.To = Me.DecoderSize - 80
            Case 31
                SkipToMaxW = True
                ThickOut.To = New Thickness(80, 0, 0, 80)
                opacOut.To = 0.25
                MaxWOut.From = 100
                Element.MaxWidth = Me.DecoderSize - 80
                MaxWOut.To = Me.DecoderSize - 80
            Case 32
                SkipToTrans = True
                ThickOut.From = New Thickness(80, 0, 0, 80)
                Element.Margin = New Thickness(80, 0, 0, 80)
                ThickOut.To = New Thickness(80, 0, 0, 80)
                opacOut.To = 0.25
                MaxWOut.To = Me.DecoderSize - 80
            Case 4
                SkipToTrans = True
                ThickOut.From = Element.Margin
                ThickOut.To = Element.Margin
                opacOut.To = 0
                MaxWOut.To = 50
            Case 5
                ThickOut.To = New Thickness(0, 0, 0, 0)
                opacOut.To = 1
                MaxWOut.To = Me.DecoderSize
            Case 51
                ThickOut.To = New Thickness(0, 0, 0, 0)
                opacOut.To = 0
                MaxWOut.To = Me.DecoderSize

        End Select
        ' For each property not handled above, the animation starts from the element's current
        ' local value, which is then replaced by the target.
        If Not SkipToTrans Then
            ThickOut.From = Element.Margin
            Element.Margin = ThickOut.To.Value
        End If
        If Not SkipToOpac Then
            opacOut.From = Element.Opacity
            Element.Opacity = opacOut.To.Value
        End If
        If Not SkipToMaxW Then
            MaxWOut.From = Element.MaxWidth
            Element.MaxWidth = MaxWOut.To.Value
        End If
        StoryBrd.Children.Add(ThickOut)
        ' SetTarget binds each animation to the element object itself, so the storyboard needs no
        ' element names.
        Storyboard.SetTarget(ThickOut, Element)
        Storyboard.SetTargetProperty(ThickOut, New PropertyPath(FrameworkElement.MarginProperty))

        StoryBrd.Children.Add(opacOut)
        Storyboard.SetTarget(opacOut, Element)
        Storyboard.SetTargetProperty(opacOut, New PropertyPath(UIElement.OpacityProperty))

        StoryBrd.Children.Add(MaxWOut)
        Storyboard.SetTarget(MaxWOut, Element)
        Storyboard.SetTargetProperty(MaxWOut, New PropertyPath(FrameworkElement.MaxWidthProperty))

    End Sub

    Private Sub Gen_MouseEnter(sender As Object, e As MouseEventArgs) Handles General.MouseEnter
        ' The hover controls appear only when there is more than one image to cycle. The fade
        ' starts from the current opacity so an interrupted fade-out turns around smoothly, and
        ' the local value is set because FillBehavior.Stop would otherwise drop it back.
        If Me.ImageCount > 1 Then


            GenControl.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(GenControl.Opacity, 1, New Duration(TimeSpan.FromSeconds(0.3))) With {.FillBehavior = FillBehavior.Stop})
            GenControl.Opacity = 1
            ShowAnimation()

        End If
    End Sub

    Private Sub Gen_MouseLeave(sender As Object, e As MouseEventArgs) Handles General.MouseLeave
        ' Mirror of Gen_MouseEnter: fades the controls out and collapses the stack to the single
        ' front image.
        If Me.ImageCount > 1 Then


            GenControl.BeginAnimation(UIElement.OpacityProperty, New DoubleAnimation(GenControl.Opacity, 0, New Duration(TimeSpan.FromSeconds(0.3))) With {.FillBehavior = FillBehavior.Stop})
            GenControl.Opacity = 0
            HideAnimation()
        End If

    End Sub

    ''' <summary>
    ''' Fans the three visible cards out into their carousel layouts. Hidden images get no animation
    ''' and stay transparent.
    ''' </summary>
    Private Sub ShowAnimation()
        Dim StBrd As New Storyboard
        For Each El As TCPImage In Me.Gen.Children
            Select Case Panel.GetZIndex(El)
                Case 3
                    SetStoryboard(StBrd, El, 1)
                Case 2
                    SetStoryboard(StBrd, El, 2)
                Case 1
                    SetStoryboard(StBrd, El, 3)
            End Select
        Next
        StBrd.Begin()
    End Sub

    ''' <summary>
    ''' Brings the front image to full width and moves every other image onto it while fading it
    ''' out, which matches the resting layout Init sets up.
    ''' </summary>
    Private Sub HideAnimation()
        Dim StBrd As New Storyboard
        For Each El As TCPImage In Me.Gen.Children
            Dim zIndex As Integer = Panel.GetZIndex(El)

            Select Case zIndex

                Case 3
                    SetStoryboard(StBrd, El, 5)
                Case Else
                    SetStoryboard(StBrd, El, 51)
            End Select

        Next
        StBrd.Begin()
    End Sub

    Private Sub Gen_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Gen.SizeChanged
        ' MinHeight only grows, so the outer container keeps the tallest height seen while cards
        ' shrink during animation. Init resets it to 1.
        If Me.General.MinHeight < Me.Gen.ActualHeight Then Me.General.MinHeight = Me.Gen.ActualHeight
    End Sub

    Private Sub Gen_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Gen.MouseDown
        Dim el As TCPImage
        el = TryCast(e.Source, TCPImage)

        ' Opens the shared image viewer with every Gen element and the clicked one. Elements with
        ' an empty PathToPic are ignored.
        If el IsNot Nothing AndAlso Not String.IsNullOrEmpty(el.PathToPic) Then
            ModFS.GlobalImageShowerEl.Show(Me.Gen.Children, el)
        End If
    End Sub

    ''' <summary>
    ''' A right click removes an image from the edit panel. Its entry is found by its TCPImage
    ''' instance.
    ''' </summary>
    Private Sub EditImages_MouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Not Me.Editor Then Return

        Dim theElem As TCPImage = CType(sender, TCPImage)
        ' The index is read before removal and serves as the threshold for shifting later
        ' PositionNew values.
        Dim NumInCont As Integer = Me.EditImages.Children.IndexOf(theElem)
        Dim ImageData_rem As Integer = -1
        For n As Integer = 0 To Me.ImagesList.Count - 1
            If Me.ImagesList(n).ThisImage Is theElem Then
                Dim EditEl = Me.ImagesList(n)

                ' Position -1 means the file was never uploaded, so the entry is dropped outright.
                ' A stored image is only marked, so SaveImages can delete its server file.
                If EditEl.Position = -1 Then
                    ImageData_rem = n
                Else
                    EditEl.isDelete = True
                End If
                Me.ImagesList(n) = EditEl

            End If
        Next
        If Not ImageData_rem = -1 Then
            Me.ImagesList.RemoveAt(ImageData_rem)
        End If

        ' Entries after the removed one move up by one. Example: removing index 1 of four turns
        ' PositionNew 2 and 3 into 1 and 2.
        For nm As Integer = 0 To Me.ImagesList.Count - 1
            If Me.ImagesList(nm).PositionNew > NumInCont Then
                Dim EditEl = Me.ImagesList(nm)
                EditEl.PositionNew -= 1
                Me.ImagesList(nm) = EditEl
            End If
        Next
        Me.EditImages.Children.Remove(theElem)
    End Sub

    Private Sub EditImages_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles EditImages.MouseLeftButtonDown
        If Not Me.Editor OrElse TypeOf e.Source IsNot TCPImage Then Return
        ' The TCPImage itself is the payload. DragEnter finds it in the panel with IndexOf, so it
        ' relies on getting the same instance back.
        Dim dataObject = New DataObject(System.Windows.DataFormats.Serializable, CType(e.Source, TCPImage))
        ' DoDragDrop returns only when the drag ends; the actual reordering happens in
        ' EditImages_DragEnter while the drag is in progress.
        DragDrop.DoDragDrop(CType(e.Source, DependencyObject), dataObject, DragDropEffects.Move)

    End Sub

    ''' <summary>
    ''' Reorders live as the dragged image passes over another: it is taken out of its index and
    ''' inserted at the target's. Example: dragging index 0 over index 2 leaves it at 2, and the
    ''' former items 1 and 2 move to 0 and 1. SaveImages reads the final order straight from the
    ''' panel.
    ''' </summary>
    Private Sub EditImages_DragEnter(sender As Object, e As DragEventArgs) Handles EditImages.DragEnter
        If Not Me.Editor Then Return
        Dim dragImage As TCPImage = CType(e.Data.GetData(DataFormats.Serializable), TCPImage)
        Dim targetIndex As Integer = Me.EditImages.Children.IndexOf(CType(e.Source, UIElement))
        Dim DragN As Integer = Me.EditImages.Children.IndexOf(dragImage)
        If DragN = targetIndex Then Return

        Me.EditImages.Children.RemoveAt(DragN)
        Me.EditImages.Children.Insert(targetIndex, dragImage)
        Return

    End Sub

    Private Sub AddImageButton_Click(sender As Object, e As RoutedEventArgs) Handles AddImageButton.Click
        Try
            ' Each chosen file is added as a new, unsaved entry at the end of EditImages. An empty
            ' path in the returned queue marks a file that was not accepted, and only raises the
            ' warning below.
            Dim lst As Queue(Of String) = ModFilesData.MFD_SelectImagesDialog(0)
            If lst.Count <= 0 Then Return
            Dim WarningFind As Boolean = False
            While lst.Count > 0
                Dim fn As String = lst.Dequeue

                If String.IsNullOrEmpty(fn) Then
                    WarningFind = True
                Else
                    Dim FindIsFile As Boolean = False
                    ' A path already in the list is skipped silently, which keeps PathTo unique
                    ' for the upload matching in SaveImages.
                    For Each el In Me.ImagesList
                        If el.PathTo = fn Then FindIsFile = True

                    Next
                    If Not FindIsFile Then
                        Dim ThisImg As New ImageData
                        ThisImg.PathTo = fn
                        ' Position -1 together with the default isOld False marks the entry for
                        ' upload; PositionNew is its panel index right after adding.
                        ThisImg.Position = -1
                        ThisImg.ThisImage = New TCPImage With {.Margin = New Thickness(10, 10, 10, 10)}
                        ThisImg.ThisImage.SetImage(fn, Me.DecoderSize)
                        ThisImg.ThisImage.MaxHeight = Me.DecoderSize
                        AddHandler ThisImg.ThisImage.MouseRightButtonDown, AddressOf EditImages_MouseRightButtonDown
                        Me.EditImages.Children.Add(ThisImg.ThisImage)
                        ThisImg.PositionNew = Me.EditImages.Children.Count - 1

                        Me.ImagesList.Add(ThisImg)
                    End If
                End If
            End While
            If WarningFind Then
                ' The warning says that not all images were added and that file paths and the 5 MB
                ' size limit should be checked.
                Me.ErrorText.ShowMessage("Не все изображения были добавлены. Проверьте пути до файлов и помните - размер не должен превышать 5 Мб.", 5, Nothing)
            End If
        Catch ex As Exception
            ' Any exception is logged and reported as error 34. Images added before it stay in the
            ' panel and the list.
            ModFS.Console.WriteConsole("Ошибка 34: Не удалось добавить изображения. " & ex.Message, 1, 0)
            ModFS.GlobalMessageEl.ShowMessage("Ошибка 34: Не удалось добавить изображения", "Ошибка FS Visio", 1, 0, "", 0)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the edits in three phases: delete, rename, upload. It returns False at the first
    ''' failed request, with ImagesList reflecting only the steps already done. Every UI access goes
    ''' through Dispatcher.Invoke, so it can run on a worker thread, where its blocking requests and
    ''' waits do not hold up the UI.
    ''' </summary>
    Public Function SaveImages() As Boolean
        Dim EditList As New List(Of TCPImage)
        ' The final order comes from EditImages: each entry's PositionNew becomes its element's
        ' index there. Entries no longer in the panel keep their old value.
        Me.Dispatcher.Invoke(New Action(Sub() EditList = Me.EditImages.Children.OfType(Of TCPImage)().ToList))
        For n As Integer = 0 To EditList.Count - 1
            For o As Integer = 0 To Me.ImagesList.Count - 1
                If Me.ImagesList(o).ThisImage Is EditList(n) Then
                    Dim Editem As ImageData = Me.ImagesList(o)
                    Editem.PositionNew = n
                    Me.ImagesList(o) = Editem

                    Exit For
                End If
            Next
        Next


        'Удаляем при необходимости
        Dim newFiles As New List(Of ImageData)
        For Each el As ImageData In Me.ImagesList
            If el.isDelete Then newFiles.Add(el)
        Next
        Dim countFn As Integer = 0
        ' Marked files are deleted under their current name; for example, prefix "Logo" with
        ' Position 2 gives "Logo2".
        For Each el In newFiles
            countFn += 1
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Удаляем логотип " & countFn & "/" & newFiles.Count & "...", 250, 235, 255, 240))
            Dim Upd As New LoadUpdTCP
            Upd.DataQuery.TryAdd("Раздел", Me.Razdel.ToString)
            Upd.DataQuery.TryAdd("Подраздел", Me.Podrazdel.ToString)
            Upd.DataQuery.TryAdd("Пользователь", Me.UserID.ToString)
            Upd.DataQuery.TryAdd("Код материала", Me.MaterialID.ToString)
            Upd.DataQuery.TryAdd("Имя", Me.PrefixImage & el.Position)
            ' A failed request stops the save, and files deleted before it stay deleted. An "NF"
            ' reply only means the file was already gone, so it is logged and the loop continues.
            If Not Upd.SendQuery("FileDelete") Then
                Me.Dispatcher.Invoke(Sub()
                                         ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка удаления логотипа!", 3, 255, 180, 180)
                                         ModFS.GlobalMessageEl.ShowMessage("При удалении логотипа материала сервер прислал ошибку:" & vbCrLf & Upd.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                     End Sub)
                ModFS.Console.WriteConsole("Ошибка удаления файла логотипа на сервере: " & Upd.ErrData, 1, 0)
                Return False
            Else
                If Upd.InDataHash.ContainsKey("NF") Then ModFS.Console.WriteConsole("Ошибка удаления логотипа на сервере, файл не существует.", 1, 0)
            End If
            ' List.Remove compares structure fields, so it removes the list entry equal to this
            ' copy.
            Me.ImagesList.Remove(el)
        Next


        Dim newImg As New List(Of ImageData)
        For Each el In Me.ImagesList
            ' Only stored images whose index changed need a rename. The queue holds copies, which
            ' the swap handling below adjusts.
            If el.isOld And Not el.Position = el.PositionNew Then newImg.Add(el)
        Next

        'изменяем текущие

        Dim countUpd As Integer = 0
        Dim countAll As Integer = newImg.Count
        ' Renames are taken one at a time from the head of the queue, and an item may leave early
        ' when a swap has already put its file in place. Example: A goes 0→1 and B goes 1→0.
        ' Renaming "Logo0" to "Logo1" swaps the files and the reply carries "<>"; A commits
        ' Position 1, B already matches, so only one request is sent.
        While newImg.Count <> 0

            countUpd += 1

            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Меняем порядок логотипа " & countUpd & "/" & countAll & "...", 250, 235, 255, 240))
            Dim No = newImg.Item(0)
            Dim Upd As New LoadUpdTCP
            Upd.DataQuery.TryAdd("Раздел", Me.Razdel.ToString)
            Upd.DataQuery.TryAdd("Подраздел", Me.Podrazdel.ToString)
            Upd.DataQuery.TryAdd("Пользователь", Me.UserID.ToString)
            Upd.DataQuery.TryAdd("Код материала", Me.MaterialID.ToString)
            ' The "<>" key is sent with an empty value; the reply may carry the same key, which is
            ' handled below.
            Upd.DataQuery.TryAdd("<>", "")
            Upd.DataQuery.TryAdd("Имя", Me.PrefixImage & No.Position)
            Upd.DataQuery.TryAdd("Новое имя", Me.PrefixImage & No.PositionNew)

            If Not Upd.SendQuery("FileRename") Then
                Me.Dispatcher.Invoke(Sub()
                                         ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка изменения порядка логотипа!", 3, 255, 180, 180)
                                         ModFS.GlobalMessageEl.ShowMessage("При изменении порядка логотипа сервер прислал ошибку:" & vbCrLf & Upd.ErrData, "Ошибка FS Visio", 1, 0, "", 0)
                                     End Sub)
                ModFS.Console.WriteConsole("Ошибка изменения порядка логотипа на сервере: " & Upd.ErrData, 1, 0)
                Return False
            End If
            ' Here "NF" means the source file was missing, and unlike during deletion it aborts
            ' the save.
            If Upd.InDataHash.ContainsKey("NF") Then
                Me.Dispatcher.Invoke(Sub()
                                         ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка изменения порядка логотипа!", 3, 255, 180, 180)
                                         ModFS.GlobalMessageEl.ShowMessage("Не найден логотип на сервере для изменения порядка", "Ошибка изменения изображения", 1, 0, "", 0)
                                     End Sub)
                ModFS.Console.WriteConsole("Ошибка изменения порядка логотипа на сервере: Не найдено изображение на сервере", 1, 0)
                Return False

            End If

            newImg.Remove(No)
            ' A "<>" key in the reply means the file that held the target name now carries No's
            ' old name. If that entry already wants No's old index, it leaves the queue as done.
            ' Otherwise its pending copy gets Position = No.Position, so its own rename starts
            ' from the new name.
            If Upd.InDataHash.ContainsKey("<>") Then
                For k As Integer = 0 To Me.ImagesList.Count - 1
                    If Me.ImagesList(k).isOld Then
                        ' This is the renamed entry itself; its Position now matches its target.
                        If Me.ImagesList(k).Position = No.Position Then
                            Dim El1 = Me.ImagesList(k)
                            El1.Position = El1.PositionNew
                            Me.ImagesList(k) = El1
                        ElseIf Me.ImagesList(k).Position = No.PositionNew Then
                            If Me.ImagesList(k).PositionNew = No.Position Then
                                ' Remove compares by value, so it finds the queued copy only while
                                ' that copy still equals the list entry.
                                newImg.Remove(Me.ImagesList(k))
                                Dim El1 = Me.ImagesList(k)
                                El1.Position = El1.PositionNew
                                Me.ImagesList(k) = El1
                            Else
                                For n As Integer = 0 To newImg.Count - 1
                                    If newImg.Item(n).Position = No.PositionNew Then
                                        Dim Chng = newImg.Item(n)
                                        Chng.Position = No.Position
                                        newImg.Item(n) = Chng
                                        Exit For
                                    End If
                                Next
                            End If

                        End If
                    End If

                Next
            Else
                ' Without a swap only the renamed entry changes; Exit For stops at the first
                ' stored entry with that Position.
                For k As Integer = 0 To Me.ImagesList.Count - 1
                    If Me.ImagesList(k).isOld Then
                        If Me.ImagesList(k).Position = No.Position Then
                            Dim El1 = Me.ImagesList(k)
                            El1.Position = El1.PositionNew
                            Me.ImagesList(k) = El1
                            Exit For
                        End If
                    End If

                Next
            End If

        End While

        'Делаем новые
        newFiles.Clear()
        ' Entries still at Position -1 are the additions not yet uploaded; each is sent under its
        ' final index.
        For Each el In Me.ImagesList
            If Not el.isOld And el.Position = -1 Then
                newFiles.Add(el)
            End If
        Next
        countUpd = 0

        For Each el In newFiles
            countUpd += 1
            Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Сохраняем логотип " & countUpd & "/" & newFiles.Count & "...", 250, 235, 255, 240))
            Dim sendDone As New System.Threading.AutoResetEvent(False)
            ' The transfer reports through sendDone, passed in as its ResetEvent; after the wait,
            ' NowStatus tells success from failure.
            Dim Snd As New FileWorkTCP.TCPFile(ModFS.GlobalDownMessageEl) With {.ResetEvent = sendDone}
            Snd.Send(ModFS.BufferTCPFiles, Me.Razdel, Me.Podrazdel, Me.UserID, Me.MaterialID, Me.PrefixImage & el.PositionNew, el.PathTo)
            ' Blocks until sendDone is set.
            sendDone.WaitOne()
            If Snd.NowStatus = FileWorkTCP.TypeEvent.ErrorExec Then
                Me.Dispatcher.Invoke(Sub()
                                         ModFS.GlobalDownMessageEl.SetMessage("ElSave", "Ошибка сохранения логотипа!", 3, 255, 180, 180)
                                     End Sub)
                ModFS.Console.WriteConsole("Ошибка сохранения логотипа материала: " & Snd.StatusDescr, 1, 0)
                Return False

            Else
                For k As Integer = 0 To Me.ImagesList.Count - 1
                    ' Matching by PathTo works because AddImageButton_Click never adds the same
                    ' path twice. The entry becomes a stored image at its new index, so a later
                    ' SaveImages call will not upload it again.
                    If Me.ImagesList(k).Position = -1 And Me.ImagesList(k).PathTo = el.PathTo Then
                        Dim El_1 = Me.ImagesList(k)
                        El_1.Position = El_1.PositionNew
                        El_1.isOld = True
                        Me.ImagesList(k) = El_1
                        Exit For
                    End If

                Next

            End If


        Next

        ' The progress message is removed only on full success; failure paths leave an error
        ' message under the same "ElSave" key.
        Me.Dispatcher.Invoke(Sub() ModFS.GlobalDownMessageEl.RemoveMessage("ElSave"))

        Return True
    End Function
End Class
