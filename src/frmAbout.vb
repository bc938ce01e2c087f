''' <summary>
''' Declares the frmAbout class with no members written in its body.
''' </summary>
Public Class frmAbout

End Class
