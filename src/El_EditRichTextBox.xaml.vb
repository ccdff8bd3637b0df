Imports System.Windows.Controls

''' <summary>
''' Declares no members, so it holds no state or handlers of its own.
''' </summary>
Public Class El_EditRichTextBox

End Class
