''' <summary>
''' Line colour of ConsoleControl.WriteConsole: 1 writes the line in LightCoral, as an error.
''' </summary>
Public Enum MsgType As Byte
    [Error] = 1
End Enum

''' <summary>
''' Type byte of a READ_EVENT pushed by the server (ClientVisio.EventReceived). The server's codes
''' are not in this client; 1 for "new notification" is assumed.
''' </summary>
Public Enum EventTypes As Byte
    Notification = 1
End Enum

''' <summary>
''' Values for the TopColor argument of MessageVisioEl.ShowMessage (1 red title, 2 yellow title).
''' </summary>
Public NotInheritable Class VarMessageBox
    Public Enum Icon As Byte
        [Error] = 1
        Warning = 2
    End Enum
End Class
