''' <summary>
''' Empty panel class with no members of its own.
''' </summary>
Public Class ctlMainPanel

End Class
