' Builds the preview element for the material held in MDClass, in the same steps as
' MaterialDirector.CreatePreview. It finds the type from the section numbers, creates the element,
' passes MDClass, calls Init and adjusts the margin. The result is stored in MDClass.PrewEl and
' also returned.
Imports System.Windows
Imports System.Windows.Controls

Public Class PrewEl : Inherits UserControl

    '----------PROPERTY--------------
    Public Property MDClass As MaterialDirector
    ''' <summary>
    ''' MDClass must be set before the call. Creation and Init go through this control's own
    ''' Dispatcher, so the preview shares its UI thread. Returns Nothing on empty Data or when
    ''' InvokeMethod reports a missing Init.
    ''' </summary>
    Public Function CreatePreview() As FrameworkElement
        If MDClass.Data Is Nothing OrElse MDClass.Data.Count = 0 Then
            'ошибка 200
            Return Nothing
        End If

        'Инициализируем данные материала
        Dim PrewElClass As Type
        'Пробуем создать класс превью для указанного раздела/подраздела
        PrewElClass = Type.GetType("TalmeLin.R" & MDClass.Razdel.ToString & "P" & MDClass.Podrazdel.ToString & "_Prew")
        Dispatcher.Invoke(Sub()
                              MDClass.PrewEl = Activator.CreateInstance(PrewElClass)
                          End Sub)

        '-Передаем объект материал(MDClass) в элемент-
        MaterialDirector.ChangePropertyValue(MDClass.PrewEl, "MDClass", MDClass)

        '-Инициализируем элемент наполнением данными-
        Dim Err As String = ""
        Dispatcher.Invoke(Sub()
                              Err = MaterialDirector.InvokeMethod(MDClass.PrewEl, "Init")
                          End Sub)
        '--Обрабатываем ошибки--
        If Not String.IsNullOrEmpty(Err) Then Return Nothing
        '-------------------------------------
        Select Case MDClass.Razdel.ToString & MDClass.Podrazdel.ToString
            ' Uses the same margin rule keyed on the joined numbers, e.g. Razdel 7 and Podrazdel 2
            ' give "72".
            Case "12", "41", "42", "71", "72"
                Dispatcher.Invoke(Sub()
                                      MDClass.PrewEl.Margin = New Thickness(10, 10, 10, 10)
                                  End Sub)
            Case "23"
                Dispatcher.Invoke(Sub()
                                      MDClass.PrewEl.Margin = New Thickness(10, 3, 10, 3)
                                  End Sub)
        End Select
        Return MDClass.PrewEl
    End Function

End Class
