''' <summary>
''' Empty code-behind class for a popup, with no members.
''' </summary>
Public Class Popup_ModerPanel
End Class
