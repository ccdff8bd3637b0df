''' <summary>
''' Declares the class with no members of its own in code.
''' </summary>
Public Class Button_AddLink

End Class
