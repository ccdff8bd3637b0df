' Declares the TempWin class, which defines no members of its own here.
Imports System.Web
Imports System.Windows.Threading
Imports WpfAnimatedGif

Public Class TempWin
End Class
