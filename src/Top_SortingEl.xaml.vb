' Provides a sort-order picker whose drop-down list depends on the current Razdel and Podrazdel
' values, and reports the user's choice through the SelectedSort event. Init rebuilds the list
' whenever the section changes, the client connects or the client is disposed. The chosen item's
' Tag is copied into GlobalSortSelected before the event is raised. A narrow layout hides the
' description label, and the popup message closes on mouse leave or click.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class Top_SortingEl
    Public Event SelectedSort()
    ''' <summary>
    ''' Remembers whether Descr is already hidden, so its visibility is only set when the width
    ''' crosses the 220 threshold.
    ''' </summary>
    Private IsRestructable As Boolean = False
    ''' <summary>
    ''' Set while the code itself picks a fallback item, so that selection updates
    ''' GlobalSortSelected without raising SelectedSort.
    ''' </summary>
    Private NonReloadFlag As Boolean = False
    ''' <summary>
    ''' These four items are created once and reused: Init inserts and removes these same instances,
    ''' and their Tag strings become GlobalSortSelected.
    ''' </summary>
    Private ReadOnly ChoiseGV As TextBlock
    Private ReadOnly ChoiseGV2 As TextBlock
    Private ReadOnly ChoiseZ As TextBlock
    Private ReadOnly ChoiseZ2 As TextBlock

    Public Sub New()
        InitializeComponent()
        ' Each size is passed through getVSize to rescale it before the control is shown.
        Descr.FontSize = getVSize(Descr.FontSize)
        SortBox.FontSize = getVSize(SortBox.FontSize)
        PopupMessage.Width = getVSize(PopupMessage.Width)
        MessageDescr.FontSize = getVSize(MessageDescr.FontSize)
        ChoiseGV = New TextBlock With {.Tag = "ГВ+"}
        ChoiseGV2 = New TextBlock With {.Tag = "ГВ-"}
        ChoiseGV.Inlines.Add(New Run("Дата выхода "))
        ChoiseGV.Inlines.Add(New Run("▼") With {.Foreground = New SolidColorBrush(Color.FromRgb(135, 216, 127))})
        ChoiseGV2.Inlines.Add(New Run("Дата выхода "))
        ChoiseGV2.Inlines.Add(New Run("▲") With {.Foreground = New SolidColorBrush(Color.FromRgb(135, 216, 127))})

        ChoiseZ = New TextBlock With {.Tag = "З+"}
        ChoiseZ2 = New TextBlock With {.Tag = "З-"}
        ChoiseZ.Inlines.Add(New Run("Загрузок "))
        ChoiseZ.Inlines.Add(New Run("▼") With {.Foreground = New SolidColorBrush(Color.FromRgb(135, 216, 127))})
        ChoiseZ2.Inlines.Add(New Run("Загрузок "))
        ChoiseZ2.Inlines.Add(New Run("▲") With {.Foreground = New SolidColorBrush(Color.FromRgb(135, 216, 127))})

        AddHandler PodrazdelChecked, AddressOf OnPodrazdelChecked
        AddHandler RazdelChecked, AddressOf OnRazdelChecked
        AddHandler UserClient.Disposed, AddressOf OnUserClientDisposed
        AddHandler UserClient.ConnectToServer, Sub()
                                                   Init(GlobalRPM.Razdel, GlobalRPM.Podrazdel)
                                               End Sub
    End Sub

    ''' <summary>
    ''' All list changes go through Dispatcher.Invoke, so this can be called from any thread, such
    ''' as the ConnectToServer handler.
    ''' </summary>
    Public Sub Init(Razdel As Byte, Podrazdel As Byte)
        Try
            ' A zero in either value hides the control and leaves the list as it is.
            If Razdel = 0 Or Podrazdel = 0 Then
                Me.Dispatcher.Invoke(Sub()
                                         Me.Visibility = Visibility.Collapsed
                                     End Sub)
                Exit Sub
            Else
                Me.Dispatcher.Invoke(Sub()
                                         Me.Visibility = Visibility.Visible
                                     End Sub)
            End If

            ' This first resets the list to a base state: the Z pair is present and the GV pair is
            ' absent. Inserting ChoiseZ2 and then ChoiseZ at index 8 leaves ChoiseZ at 8 and
            ' ChoiseZ2 at 9. The list needs at least 8 items already, or the insert throws and the
            ' Catch reports error 52.
            Me.Dispatcher.Invoke(Sub()
                                     If SortBox.Items.Contains(ChoiseZ) = False Then
                                         SortBox.Items.Insert(8, ChoiseZ2)
                                         SortBox.Items.Insert(8, ChoiseZ)
                                     End If
                                     If SortBox.Items.Contains(ChoiseGV) = True Then
                                         SortBox.Items.Remove(ChoiseGV2)
                                         SortBox.Items.Remove(ChoiseGV)
                                     End If
                                 End Sub)

            ' The key is built as text, so Razdel 7 with Podrazdel 1 gives "7.1" and adds the GV
            ' pair at positions 4 and 5.
            Select Case $"{Razdel}.{Podrazdel}"
                Case "2.3"
                    Me.Dispatcher.Invoke(Sub()
                                             If SortBox.Items.Contains(ChoiseZ) = True Then
                                                 SortBox.Items.Remove(ChoiseZ2)
                                                 SortBox.Items.Remove(ChoiseZ)
                                             End If
                                         End Sub)
                Case "7.1"
                    Me.Dispatcher.Invoke(Sub()
                                             If SortBox.Items.Contains(ChoiseGV) = False Then
                                                 SortBox.Items.Insert(4, ChoiseGV2)
                                                 SortBox.Items.Insert(4, ChoiseGV)
                                             End If
                                         End Sub)
            End Select

        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub()
                                     GlobalMessageEl.ShowMessage($"Ошибка 52: Инициализация сортировщика не удалась. Причина - {ex.Message}", "Поиск FS Visio", 1, 0, "", 0)
                                 End Sub)
            Console.WriteConsole($"Ошибка 52: Инициализация сортировщика не удалась. Причина - {ex.Message}", 1, 0)
        End Try

    End Sub


    Private Sub Top_SortingEl_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        If (ActualWidth < 220) Then
            If IsRestructable = False Then
                Descr.Visibility = Visibility.Collapsed
                IsRestructable = True
            End If
        Else
            If IsRestructable = True Then
                Descr.Visibility = Visibility.Visible
                IsRestructable = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' If Init removes the selected item, SelectedItem becomes Nothing and index 0 is selected.
    ''' That nested change runs this handler again with NonReloadFlag set, so GlobalSortSelected is
    ''' updated but SelectedSort is not raised.
    ''' </summary>
    Private Sub SortBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SortBox.SelectionChanged
        If SortBox.SelectedItem Is Nothing Then
            NonReloadFlag = True
            SortBox.SelectedIndex = 0
            NonReloadFlag = False
        Else
            ' Picking the item that is already the global sort does nothing.
            If GlobalSortSelected <> CType(SortBox.SelectedItem, TextBlock).Tag.ToString Then
                GlobalSortSelected = CType(SortBox.SelectedItem, TextBlock).Tag.ToString
                If NonReloadFlag = True Then
                    NonReloadFlag = False
                Else
                    RaiseEvent SelectedSort()
                End If
            Else
                Exit Sub
            End If
        End If
    End Sub


    Private Sub PopupMessage_MouseLeave(sender As Object, e As MouseEventArgs) Handles PopupMessage.MouseLeave
        PopupMessage.IsOpen = False
    End Sub

    Private Sub PopupMessage_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles PopupMessage.MouseDown
        PopupMessage.IsOpen = False
    End Sub

    Private Sub OnPodrazdelChecked()
        Init(GlobalRPM.Razdel, GlobalRPM.Podrazdel)
    End Sub

    Private Sub OnRazdelChecked()
        ' Hidden keeps the control's layout space, while Init's Collapsed does not.
        Me.Visibility = Visibility.Hidden
    End Sub

    Private Sub OnUserClientDisposed()
        Init(GlobalRPM.Razdel, GlobalRPM.Podrazdel)
    End Sub


End Class
