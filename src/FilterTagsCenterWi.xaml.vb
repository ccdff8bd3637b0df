' Lets the user edit two comma-separated tag lists, shown and excluded topics for the central
' section, kept in the shared Parameters dictionary. Loading and saving both run on thread-pool
' threads, and every control access is marshalled back through Dispatcher.Invoke. Saving
' normalises each list, writes both entries as local parameters, persists them with
' SaveUserParameters, shows progress through ModFS.GlobalDownMessageEl and then closes the window.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media.Animation
Public Class FilterTagsCenterWi


    Private Sub FilterTagsCenterWi_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Parameters is read off the UI thread, so opening the window does not wait on it.
        ThreadPool.QueueUserWorkItem(AddressOf Load_OneWay)
    End Sub

    ''' <summary>
    ''' The lists live in local parameters (no server query carries them).
    ''' </summary>
    Private Sub Load_OneWay(obj As Object)
        If Parameters.ContainsKey("r9_whitetags") Then Dispatcher.Invoke(Sub() WhiteFilter.Text = Parameters("r9_whitetags").StrValue)
        If Parameters.ContainsKey("r9_blacktags") Then Dispatcher.Invoke(Sub() BlackFilter.Text = Parameters("r9_blacktags").StrValue)
    End Sub


    Private Sub CloseInfo_Click(sender As Object, e As RoutedEventArgs) Handles CloseInfo.Click
        ' The animation runs from the panel's current rendered height down to zero over 0.4
        ' seconds. Once finished, it keeps the panel at height 0.
        Dim anim As New DoubleAnimation(0, TimeSpan.FromSeconds(0.4)) With {.From = InfoPanel.ActualHeight}
        InfoPanel.BeginAnimation(HeightProperty, anim)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        ThreadPool.QueueUserWorkItem(AddressOf Save_OneWay)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. Dispatcher.Invoke is synchronous, so the arrays filled inside
    ''' the lambdas are ready on the next line.
    ''' </summary>
    Private Sub Save_OneWay(obj As Object)
        Dim WhiteTags As String()
        Dim BlackTags As String()

        Dispatcher.Invoke(Sub()
                              ModFS.GlobalDownMessageEl.SetMessage("FilterTagCenter", "Сохранение фильтра тематик...", 30, 235, 255, 240)
                          End Sub)
        Dispatcher.Invoke(Sub()
                              WhiteTags = WhiteFilter.Text.Split(","c)
                          End Sub)
        ' Each entry is trimmed and cut to 50 characters. Empty entries are kept in place, so " a
        ' , ,b" becomes "a", "" and "b" and is saved as "a,,b".
        For i = 0 To WhiteTags.Length - 1
            Dim WhiteTag As String = WhiteTags(i)
            If Not String.IsNullOrEmpty(WhiteTag) Then
                WhiteTag = WhiteTag.Trim()
                If WhiteTag.Length > 50 Then
                    WhiteTag = WhiteTag.Substring(0, 50)
                End If
            End If
            WhiteTags(i) = WhiteTag
        Next
        Dispatcher.Invoke(Sub()
                              ModFS.GlobalDownMessageEl.SetMessage("FilterTagCenter", "Сохранение фильтра исключенных тематик...", 30, 235, 255, 240)
                          End Sub)
        Dispatcher.Invoke(Sub()
                              BlackTags = BlackFilter.Text.Split(","c)
                          End Sub)
        For i = 0 To BlackTags.Length - 1
            Dim BlackTag As String = BlackTags(i)
            If Not String.IsNullOrEmpty(BlackTag) Then
                BlackTag = BlackTag.Trim()
                If BlackTag.Length > 50 Then
                    BlackTag = BlackTag.Substring(0, 50)
                End If
            End If
            BlackTags(i) = BlackTag
        Next
        ' Both entries are replaced whole, flagged isLocal, and then written out by
        ' SaveUserParameters on this worker thread.
        Parameters("r9_whitetags") = New ParametersDataStructure With {.StrValue = String.Join(",", WhiteTags), .isLocal = True, .Descr = "Показывать тематики центрального раздела"}
        Parameters("r9_blacktags") = New ParametersDataStructure With {.StrValue = String.Join(",", BlackTags), .isLocal = True, .Descr = "Исключить тематики центрального раздела"}
        SaveUserParameters()
        Dispatcher.Invoke(Sub()
                              ModFS.GlobalDownMessageEl.SetMessage("FilterTagCenter", "Сохранение фильтра тематик завершено!", 1, 235, 255, 240)
                          End Sub)
        ' Closing must happen on the UI thread, so it is dispatched after the final status
        ' message.
        Dispatcher.Invoke(Sub()
                              Me.Close()
                          End Sub)


    End Sub
End Class
