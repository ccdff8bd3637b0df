' Hosts a ForumAmethyst control inside the window's scroll viewer, set up through Init with an ID
' and text type.
Imports System.Windows
Imports System.Windows.Controls

Public Class ForumWi


    Dim myForumAmethyst As ForumAmethyst

    Public Sub Init(ID As String, Optional TypeTextForum As Byte = 0)
        myForumAmethyst = New ForumAmethyst With {.TypeText = TypeTextForum, .SizeScale = 14}
        myScroll.Content = myForumAmethyst
        ' The control is placed in the scroll viewer before its own Init receives the ID.
        myForumAmethyst.Init(0, 0, 0, 0, ID)
    End Sub

End Class
