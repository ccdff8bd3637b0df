' Displays a full-screen gallery of the images carried by TCPImage elements, with a strip of
' thumbnails under a main stage. Show collects the picture paths on the UI thread, then a
' thread-pool worker builds one thumbnail in PrewPanel and one stage image in ImageStack per path,
' so both panels share the same child order. The shared Position field is the 1-based index of the
' image on show in both panels, and LoadStatus makes GoNext and GoPrew return early until the
' worker has filled them. Arrow clicks and the mouse wheel step through the set, and a click on
' the stage calls Close.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class El_ImageShower
    ''' <summary>
    ''' Set to True before the worker is queued and cleared only after the last image is added;
    ''' navigation returns early while it is True.
    ''' </summary>
    Dim LoadStatus As Boolean
    ''' <summary>
    ''' 1-based index of the current image; the child at index Position - 1 in both ImageStack and
    ''' PrewPanel is the one shown.
    ''' </summary>
    Dim Position As Integer = 1
    ''' <summary>
    ''' Both panels are cleared before the new set is built. Children of Images that are not
    ''' TCPImage, or have an empty PathToPic, are skipped, and duplicate paths are kept as separate
    ''' entries.
    ''' </summary>
    Public Sub Show(ByVal Images As UIElementCollection, Optional SelectedImage As TCPImage = Nothing)
        DescrLoad.Opacity = 1
        GlobalMainWindow.AllBlurGrid.Show(TimeSpan.FromSeconds(0.3))
        A_ShowUI(Me, 0.3)
        A_ShowUI(PrewPanel, 0.3)
        ImageStack.Children.Clear()
        PrewPanel.Children.Clear()
        Dim LoadImages As New List(Of String)
        Dim SelectImage As String = ""
        For Each NewImage As TCPImage In Images.OfType(Of TCPImage)
            If Not String.IsNullOrEmpty(NewImage.PathToPic) Then
                LoadImages.Add(NewImage.PathToPic)
            End If
        Next
        LoadStatus = True
        ' The loop below runs off the UI thread. Element creation and property changes go through
        ' Dispatcher.Invoke, while SetImage is called directly on the worker.
        ThreadPool.QueueUserWorkItem(Sub()
                                         LoadStatus = True
                                         ' A selected image counts only when it has a path;
                                         ' otherwise the fallback below picks the first path.
                                         If SelectedImage IsNot Nothing AndAlso Not String.IsNullOrEmpty(SelectedImage.PathToPic) Then SelectImage = SelectedImage.PathToPic
                                         ' LoadImages.FirstOrDefault gives Nothing if no TCPImage
                                         ' with a path was passed in, and the loop adds nothing.
                                         If String.IsNullOrEmpty(SelectImage) Then SelectImage = LoadImages.FirstOrDefault
                                         ' Position counts up to the selected entry as the loop
                                         ' runs. With paths a, b, c and b selected, a raises it to
                                         ' 2, b sets KeyFoundLoad, and c leaves it at 2.
                                         Position = 1
                                         Dim KeyFoundLoad As Boolean
                                         For Each ImagePath In LoadImages
                                             Dim NewImage As TCPImage = Nothing
                                             ' NewImage is declared outside the lambdas so that
                                             ' the instance created on the UI thread can be used
                                             ' afterwards on the worker.
                                             Dispatcher.Invoke(Sub() NewImage = New TCPImage)
                                             ' Thumbnails get SetImage with 80 and a fixed width
                                             ' of 80 pixels, the same step the strip offset
                                             ' formula uses.
                                             NewImage.SetImage(ImagePath, 80)
                                             Dispatcher.Invoke(Sub() NewImage.Width = 80)

                                             ' Only the first entry whose path equals SelectImage
                                             ' is treated as selected; later duplicates are not.
                                             If SelectImage = ImagePath AndAlso Not KeyFoundLoad Then
                                                 Dispatcher.Invoke(Sub() NewImage.BorderVisible = True)
                                             Else
                                                 Dispatcher.Invoke(Sub() NewImage.Opacity = 0.5)
                                             End If

                                             Dispatcher.Invoke(Sub() PrewPanel.Children.Add(NewImage))
                                             ' The same variable is reused for the stage image, so
                                             ' the thumbnail reference is dropped once it is in
                                             ' PrewPanel. Each path adds one child to each panel,
                                             ' which keeps the indexes aligned.
                                             Dispatcher.Invoke(Sub() NewImage = New TCPImage)
                                             Dispatcher.Invoke(Sub() ImageStack.Children.Add(NewImage))

                                             If SelectImage = ImagePath AndAlso Not KeyFoundLoad Then
                                                 NewImage.SetImage(ImagePath, 0)
                                                 Dispatcher.Invoke(Sub()
                                                                       ' The offset Position * -80 + 40 brings the centre
                                                                       ' of thumbnail Position to the strip's origin. For
                                                                       ' Position 2 the thumbnail spans 80 to 160 with its
                                                                       ' centre at 120, and a margin of -120 moves that
                                                                       ' centre to 0.
                                                                       PrewPanel.Margin = New Thickness(Position * -80 + 40, 0, 0, 0)
                                                                       DescrLoad.BeginAnimation(TextBlock.OpacityProperty, New DoubleAnimation With {.From = DescrLoad.Opacity, .To = 0, .Duration = TimeSpan.FromSeconds(0.2), .FillBehavior = FillBehavior.Stop})
                                                                       ' The value is set after the fade starts because
                                                                       ' FillBehavior.Stop returns the property to its base
                                                                       ' value when the animation ends.
                                                                       DescrLoad.Opacity = 0
                                                                       ' The grow-in starts at two thirds of its target. On
                                                                       ' a 900-pixel stage with a larger MaxWidth it runs
                                                                       ' from 600 to 900, then MaxWidth returns to its base
                                                                       ' value when the animation stops.
                                                                       If NewImage.MaxWidth > ImageStack.ActualWidth Then
                                                                           NewImage.BeginAnimation(TCPImage.MaxWidthProperty, New DoubleAnimation With {.From = ImageStack.ActualWidth / 1.5, .To = ImageStack.ActualWidth, .Duration = TimeSpan.FromSeconds(0.2), .FillBehavior = FillBehavior.Stop})
                                                                       Else
                                                                           NewImage.BeginAnimation(TCPImage.MaxWidthProperty, New DoubleAnimation With {.From = NewImage.MaxWidth / 1.5, .To = NewImage.MaxWidth, .Duration = TimeSpan.FromSeconds(0.2), .FillBehavior = FillBehavior.Stop})
                                                                       End If
                                                                   End Sub)
                                                 KeyFoundLoad = True
                                             Else
                                                 NewImage.SetImage(ImagePath, 0)
                                                 ' Only entries before the first match raise
                                                 ' Position. Stage images other than the selected one
                                                 ' stay at opacity 0 until navigation shows them.
                                                 If KeyFoundLoad = False Then Position += 1
                                                 Dispatcher.Invoke(Sub() NewImage.Opacity = 0)
                                             End If
                                         Next
                                         ' Clearing the flag only after the last child is added is
                                         ' what lets GoNext and GoPrew run.
                                         LoadStatus = False
                                     End Sub)
    End Sub
    ''' <summary>
    ''' Only stage images that are still visible are animated. Each MaxWidth shrinks by a factor of
    ''' 1.25 over 0.3 seconds, for example from 1200 to 960, and then returns to its base value.
    ''' </summary>
    Public Sub Close()
        GlobalMainWindow.AllBlurGrid.Hide(TimeSpan.FromSeconds(0.2))
        A_HideUI(Me, 0.2)
        For Each NewImage As TCPImage In ImageStack.Children.OfType(Of TCPImage)
            If NewImage.Opacity > 0 Then
                NewImage.BeginAnimation(TCPImage.MaxWidthProperty, New DoubleAnimation With {.From = NewImage.MaxWidth, .To = NewImage.MaxWidth / 1.25, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop})
            End If
        Next
    End Sub
    Private Sub ImageStack_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles ImageStack.MouseLeftButtonDown
        Close()
    End Sub
    Private Sub GoNext()
        ' Nothing happens while loading or on the last image. Otherwise Position moves up by one
        ' and the outgoing and incoming stage images and thumbnails swap state.
        If LoadStatus = True Then Return
        If Position < ImageStack.Children.Count Then
            Position += 1
            ' The slide distance is a third of the stage width, so a 900-pixel stage moves images
            ' by 300 pixels.
            Dim SizeAnimFrame As Double = ImageStack.ActualWidth / 3
            ' After the increment, Position - 2 is the old image and Position - 1 the new one as
            ' zero-based child indexes. Stepping from 2 to 3 hides child 1 and shows child 2.
            Dim OpenImage As TCPImage = ImageStack.Children(Position - 2)
            Dim ShowImage As TCPImage = ImageStack.Children(Position - 1)
            PrewPanel.Children(Position - 2).Opacity = 0.5
            PrewPanel.Children(Position - 1).Opacity = 1
            CType(PrewPanel.Children(Position - 2), TCPImage).BorderVisible = False
            CType(PrewPanel.Children(Position - 1), TCPImage).BorderVisible = True
            ' Animations play only when the in_quality parameter is 3. For any other value, the
            ' final margins and opacities below are applied at once.
            If Parameters("in_quality").Value = 3 Then
                PrewPanel.BeginAnimation(StackPanel.MarginProperty, New ThicknessAnimation With {.From = PrewPanel.Margin, .To = New Thickness(Position * -80 + 40, 0, 0, 0), .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
                OpenImage.BeginAnimation(TCPImage.MarginProperty, New ThicknessAnimation With {.From = OpenImage.Margin, .To = New Thickness(-SizeAnimFrame, 0, SizeAnimFrame, 0), .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
                ' The base value is set right after the animation starts because FillBehavior.Stop
                ' drops the animated value at the end, and the element would snap back without it.
                OpenImage.Margin = New Thickness(-SizeAnimFrame, 0, SizeAnimFrame, 0)
                OpenImage.BeginAnimation(TCPImage.OpacityProperty, New DoubleAnimation With {.From = OpenImage.Opacity, .To = 0, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CubicEase() With {.EasingMode = EasingMode.EaseOut}})
                ShowImage.BeginAnimation(TCPImage.MarginProperty, New ThicknessAnimation With {.From = New Thickness(SizeAnimFrame, 0, -SizeAnimFrame, 0), .To = New Thickness(0, 0, 0, 0), .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
                ShowImage.Margin = New Thickness(0, 0, 0, 0)
                ShowImage.BeginAnimation(TCPImage.OpacityProperty, New DoubleAnimation With {.From = ShowImage.Opacity, .To = 1, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CubicEase() With {.EasingMode = EasingMode.EaseOut}})
                ' Flashes the right arrow's first gradient stop from white to black as click
                ' feedback.
                CType(ArrowRight.Background, RadialGradientBrush).GradientStops.Item(0).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation With {.From = Color.FromRgb(255, 255, 255), .To = Colors.Black, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
            End If
            ' These final values are applied on both paths, so the state after a step is the same
            ' with or without animation.
            PrewPanel.Margin = New Thickness(Position * -80 + 40, 0, 0, 0)
            OpenImage.Opacity = 0
            ShowImage.Opacity = 1
        End If
    End Sub
    ''' <summary>
    ''' Works like GoNext in reverse. Nothing happens while loading or on the first image; otherwise
    ''' Position moves down by one and the images slide the other way.
    ''' </summary>
    Private Sub GoPrew()
        If LoadStatus = True Then Return
        If Position > 1 Then
            Position -= 1
            Dim SizeAnimFrame As Double = ImageStack.ActualWidth / 3
            ' After the decrement, Position is the zero-based index of the image being left and
            ' Position - 1 is the one coming in. Going from 3 to 2 hides child 2 and shows child
            ' 1.
            Dim OpenImage As TCPImage = ImageStack.Children(Position)
            Dim HideImage As TCPImage = ImageStack.Children(Position - 1)
            PrewPanel.Children(Position).Opacity = 0.5
            PrewPanel.Children(Position - 1).Opacity = 1
            CType(PrewPanel.Children(Position), TCPImage).BorderVisible = False
            CType(PrewPanel.Children(Position - 1), TCPImage).BorderVisible = True
            If Parameters("in_quality").Value = 3 Then
                PrewPanel.BeginAnimation(StackPanel.MarginProperty, New ThicknessAnimation With {.From = PrewPanel.Margin, .To = New Thickness(Position * -80 + 40, 0, 0, 0), .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
                OpenImage.BeginAnimation(TCPImage.MarginProperty, New ThicknessAnimation With {.From = OpenImage.Margin, .To = New Thickness(SizeAnimFrame, 0, -SizeAnimFrame, 0), .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
                OpenImage.Margin = New Thickness(SizeAnimFrame, 0, -SizeAnimFrame, 0)
                OpenImage.BeginAnimation(TCPImage.OpacityProperty, New DoubleAnimation With {.From = OpenImage.Opacity, .To = 0, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CubicEase() With {.EasingMode = EasingMode.EaseOut}})
                HideImage.BeginAnimation(TCPImage.MarginProperty, New ThicknessAnimation With {.From = New Thickness(-SizeAnimFrame, 0, SizeAnimFrame, 0), .To = New Thickness(0, 0, 0, 0), .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
                HideImage.Margin = New Thickness(0, 0, 0, 0)
                HideImage.BeginAnimation(TCPImage.OpacityProperty, New DoubleAnimation With {.From = HideImage.Opacity, .To = 1, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CubicEase() With {.EasingMode = EasingMode.EaseOut}})
                CType(ArrowLeft.Background, RadialGradientBrush).GradientStops.Item(0).BeginAnimation(GradientStop.ColorProperty, New ColorAnimation With {.From = Color.FromRgb(255, 255, 255), .To = Colors.Black, .Duration = TimeSpan.FromSeconds(0.3), .FillBehavior = FillBehavior.Stop, .EasingFunction = New CircleEase() With {.EasingMode = EasingMode.EaseOut}})
            End If
            PrewPanel.Margin = New Thickness(Position * -80 + 40, 0, 0, 0)
            OpenImage.Opacity = 0
            HideImage.Opacity = 1
        End If
    End Sub
    Private Sub Arrows_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles ArrowLeft.MouseEnter, ArrowRight.MouseEnter
        ' Each channel is Int(Rnd() * 200 + 55), which ranges from 55 to 254, so no channel of the
        ' hover tint drops below 55.
        CType(CType(sender, Button).Background, RadialGradientBrush).GradientStops.Item(0).Color = Color.FromRgb(Int(Rnd() * 200 + 55), Int(Rnd() * 200 + 55), Int(Rnd() * 200 + 55))
    End Sub
    Private Sub Arrows_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles ArrowLeft.MouseLeave, ArrowRight.MouseLeave
        CType(CType(sender, Button).Background, RadialGradientBrush).GradientStops.Item(0).Color = Colors.Black
    End Sub
    Private Sub Arrows_Click(sender As Object, e As RoutedEventArgs) Handles ArrowLeft.Click, ArrowRight.Click
        ' A Tag of "N" steps forward, and any other tag steps back.
        If CType(sender, Button).Tag.ToString = "N" Then
            GoNext()
        Else
            GoPrew()
        End If
    End Sub
    Private Sub El_ImageShower_MouseWheel(sender As Object, e As Input.MouseWheelEventArgs) Handles Me.MouseWheel
        ' A wheel turned away from the user (positive Delta) goes back, and a zero or negative
        ' Delta goes forward.
        If e.Delta > 0 Then
            GoPrew()
        Else
            GoNext()
        End If
    End Sub
End Class
