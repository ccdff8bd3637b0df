' Shows the overall sync state as the background colour and tooltip of a Border, and runs the
' client-settings sync with the server. The Status property maps a code to a colour. Per-sync
' states are kept in a concurrent dictionary written through the default indexed property, which
' raises ChangeSyncStatus. StartSync_all runs the settings sync when it is enabled, then shows an
' error if any recorded sync is in state 3. SyncSettingData compares the newest shared-setting
' change time with the server's. When they differ, it asks the user whether to download the server
' copy or upload the local one. CheckContinue runs after each server round trip and stops the run
' if the authorization or the user changed.
Imports System.Windows.Controls, System.Windows.Media
Public Class TopSyncStatusEl
    Inherits Border
    ''' <summary>
    ''' This code writes only the key "setting", with 1 running, 2 success and 3 failure.
    ''' </summary>
    Public StatusSyncs As New Concurrent.ConcurrentDictionary(Of String, Byte) 'String - имя синхронизации, Byte - статус от 0 до 4
    ''' <summary>
    ''' Writing the field directly skips the colour and tooltip update done by Status.
    ''' </summary>
    Public myStatusSync As Byte = 0
    Public Sub New()
        Me.BorderBrush = Brushes.Black
        Me.Background = Brushes.Gray
    End Sub
    ''' <summary>
    ''' Every change goes through the dispatcher, so Status can be set from any thread. Any code
    ''' above 2 shows green, so both 3 (a different user logged in, set by CheckContinue) and 4
    ''' (success) look successful.
    ''' </summary>
    Public Property Status As Byte
        Get
            Return myStatusSync
        End Get
        Set(value As Byte)
            myStatusSync = value
            Select Case myStatusSync
                Case 0 'нет подключения
                    Me.Dispatcher.Invoke(Sub() Background = Brushes.Gray)
                    Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Статус синхронизации: нет подключения")
                Case 1 'есть подключение, но нет авторизации пользователя
                    Me.Dispatcher.Invoke(Sub() Background = Brushes.Yellow)
                    Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Статус синхронизации: нет авторизации")
                Case 2 'есть ошибки синхронизации
                    Me.Dispatcher.Invoke(Sub() Background = Brushes.Red)
                    Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Статус синхронизации: ошибка!")
                Case Else 'идеально и успешно синхронизировались
                    Me.Dispatcher.Invoke(Sub() Background = Brushes.Green)
                    Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Статус синхронизации: успешно!")
            End Select
        End Set
    End Property
    Public Sub StartSync_all()
        ' The user ID is captured once, so CheckContinue can tell whether the user changed during
        ' the run.
        Dim IDSync = UserClient.myID

        'если настройки синхронизируются
        If Parameters.Item("sync_settings").Value = 1 Then SyncSettingData(IDSync)

        'setting требуется синхронизация, setting 1 - сейчас идет синхр, setting 2 - синхр успешна, 3-ошибка при синхр
        If StatusSyncs.Values.Contains(3) Then Status = 2 '2-ошибка при синхр

    End Sub
    ''' <summary>
    ''' A name that was never set reads as 0. Setting a name adds or overwrites it, and
    ''' ChangeSyncStatus is raised on every set, even when the value is unchanged.
    ''' </summary>
    Default Public Property StatusSyncFromName(NameSync As String) As Byte
        Get
            If StatusSyncs.ContainsKey(NameSync) Then
                Return StatusSyncs.Item(NameSync)
            Else
                Return 0
            End If
        End Get
        Set(value As Byte)
            If Not StatusSyncs.ContainsKey(NameSync) Then
                StatusSyncs.TryAdd(NameSync, value)
            Else
                StatusSyncs.Item(NameSync) = value
            End If
            RaiseEvent ChangeSyncStatus(NameSync, value)
        End Set
    End Property
    Public Event ChangeSyncStatus(NameOfSync As String, StatusSynk As Byte)
    Private statNowSync As Boolean = False
#Region "Настройки"
    Public Function SyncSettingData(IDSync As Integer) As Boolean
        Try
            If CheckContinue(IDSync) = False Then Return False
            If statNowSync = True Then Return False
            statNowSync = True
            ' Aqua marks a running sync. It is not one of the colours used by Status.
            Me.Dispatcher.Invoke(Sub() Background = Brushes.Aqua)
            Console.WriteConsole("Начало синхронизации настроек клиента '" & UserClient.myNick & "'...", 0, 0)
            Me.Dispatcher.Invoke(Sub() Me.ToolTip = "Статус синхронизации: выполняется...")
            Me("setting") = 1
            ' Newest change time across non-local parameters. It stays 0 when none exist.
            Dim MaxDateChangedLocally As Double
            For Each pr In Parameters
                If pr.Value.isLocal = False Then
                    If MaxDateChangedLocally < pr.Value.DateChanged Then MaxDateChangedLocally = pr.Value.DateChanged
                End If
            Next
            Dim ClientTCPSyncSetts As New LoadUpdTCP
            ClientTCPSyncSetts.DataQuery.TryAdd("Тип", "Параметры")
            ClientTCPSyncSetts.DataQuery.TryAdd("ID", IDSync.ToString())
            ' Asks the server for its newest change time. On failure the server's error text is
            ' logged, "setting" becomes 3 and the indicator turns red.
            If Not ClientTCPSyncSetts.SendQuery("GetSyncUTime") Then
                statNowSync = False
                Console.WriteConsole("Ошибка синхронизации. Cервер прислал ошибку - " & ClientTCPSyncSetts.InDataHash("Ошибка"), 0, 0)
                Me("setting") = 3 'ошибка синхронизации
                Status = 2 '2-ошибка при синхр
                Return False
            End If
            If CheckContinue(IDSync) = False Then
                statNowSync = False
                Return False
            End If
            Dim toServerMaxTime As Double
            ' If parsing fails, toServerMaxTime stays 0. The run then goes to the prompt unless
            ' the local maximum is also 0.
            Double.TryParse(ClientTCPSyncSetts.InDataHash("Дата"), Globalization.NumberStyles.AllowDecimalPoint, ICult, toServerMaxTime)
            ' Equal times count as already in sync and go straight to success.
            If MaxDateChangedLocally <> toServerMaxTime Then
                Dispatcher.Invoke(Sub() GlobalMessageEl.ShowMessage("Вы зашли с клиента, настройки которого отличаются от ваших. " & vbCrLf & "Оставить настройки этого клиента (ДА) или вернуть ваши, которые были синхронизированы ранее? (НЕТ)",
                                                                    "Синхронизация настроек",
                                                                    2, 2, "", 0))
                ' The answer is read right after the synchronous dispatcher call returns. Result 1
                ' resets local parameters and loads the server's; any other result uploads the
                ' local ones.
                Dim btn As Byte = GlobalMessageEl.lastResult
                If btn = 1 Then
                    ResetParameters()

                    ClientTCPSyncSetts = New LoadUpdTCP
                    ClientTCPSyncSetts.DataQuery.TryAdd("ID", IDSync.ToString())
                    If Not ClientTCPSyncSetts.SendQuery("GetSyncSettingData") Then 'нет подключения
                        statNowSync = False
                        Console.WriteConsole("Ошибка синхронизации. Cервер прислал ошибку - " & ClientTCPSyncSetts.InDataHash("Ошибка"), 0, 0)
                        Me("setting") = 3 'ошибка синхронизации
                        Status = 2 '2-ошибка при синхр
                        Return False
                    End If
                    If CheckContinue(IDSync) = False Then
                        statNowSync = False
                        Return False
                    End If

                    If Not String.IsNullOrEmpty(ClientTCPSyncSetts.InDataHash("Данные")) Then
                        Me.Dispatcher.Invoke(Sub() Background = Brushes.MediumAquamarine)
                        ' Each record from the server carries a name, a value and a change date.
                        ' The updated item is written back under the same name. A date that fails
                        ' Double.Parse ends in the Catch block as a sync error.
                        For Each parr In getBlockFromMessages(ClientTCPSyncSetts.InDataHash("Данные"), Chr(3))
                            Dim param = Parameters.Item(parr.Item("Переменная"))
                            param.Value = parr.Item("Значение")
                            param.DateChanged = Double.Parse(parr.Item("Дата изменения"), ICult)
                            Parameters.Item(parr.Item("Переменная")) = param
                        Next

                    End If
                Else
                    ' The upload contains every parameter with a nonzero change date, local ones
                    ' included. Its fields are separated by Chr(3) and each record ends with
                    ' Chr(2).
                    Dim toServer As String = ""
                    For Each pr In Parameters
                        If pr.Value.DateChanged <> 0 Then
                            setAMETHYSTMessage("Переменная", pr.Key, toServer, Chr(3))
                            setAMETHYSTMessage("Значение", pr.Value.Value.ToString, toServer, Chr(3))
                            setAMETHYSTMessage("Дата изменения", pr.Value.DateChanged.ToString(ICult), toServer, Chr(3))
                            toServer += Chr(2)

                        End If
                        ' The length is checked after a record is appended, so the payload can
                        ' pass 65536 characters by one record. Any parameters after that point are
                        ' not sent.
                        If toServer.Length > 65536 Then
                            Exit For
                        End If
                    Next
                    ClientTCPSyncSetts = New LoadUpdTCP
                    ClientTCPSyncSetts.DataQuery.TryAdd("Данные", toServer)
                    ClientTCPSyncSetts.DataQuery.TryAdd("ID", IDSync.ToString())
                    If Not ClientTCPSyncSetts.SendQuery("SetSyncSettingData") Then 'нет подключения
                        statNowSync = False
                        Console.WriteConsole("Ошибка синхронизации. Cервер прислал ошибку - " & ClientTCPSyncSetts.InDataHash("Ошибка"), 0, 0)
                        Me("setting") = 3 'ошибка синхронизации
                        Status = 2 '2-ошибка при синхр
                        Return False
                    End If
                End If

            End If

            ' Success records "setting" as 2 and sets Status 4, which shows green.
            statNowSync = False
            Me("setting") = 2
            Status = 4 'если всё хорошо
            Return True
        Catch ex As Exception
            ' The full exception text is logged, and the run ends in the same error state as a
            ' failed server reply.
            Console.WriteConsole("Ошибка 183: Синхронизация настроек завершилась с ошибкой. Причина - " & ex.ToString, 1, 0)
            statNowSync = False
            Me("setting") = 3 'ошибка синхронизации
            Status = 2 '2-ошибка при синхр
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Returns False when the client is not authorized; Status becomes 1 if still connected, 0
    ''' otherwise. It also returns False when the user ID differs from IDSync. For example, a sync
    ''' started for ID 5 that sees ID 7 sets Status 3, while ID 0 only logs and leaves Status alone.
    ''' Callers then clear statNowSync but leave "setting" at 1.
    ''' </summary>
    Private Function CheckContinue(IDSync As Integer) As Boolean
        If UserClient.AutorizationStatus = False Then
            If UserClient.ConnectStatus = True Then Status = 1 Else Status = 0
            Console.WriteConsole("Синхронизация не закончена, причина - изменение статуса авторизации", 0, 0)
            Return False
        End If

#Disable Warning BC42016
        ' Warning BC42016 about implicit conversion is turned off only for this comparison.
        If UserClient.myID <> IDSync Then
#Enable Warning BC42016
            If UserClient.myID <> 0 Then
                Console.WriteConsole("Пользователь изменен, начата новая синхронизация!", 0, 0)
                Status = 3 'пользователь изменен, начата новая синхр
            Else
                Console.WriteConsole("Синхронизация не закончена, причина - отключение пользователя", 0, 0)
            End If

            Return False
        End If
        Return True
    End Function
End Class
