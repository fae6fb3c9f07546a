' Declares a subclass of the WinForms TreeView that adds no members, so it behaves just like
' TreeView.
Option Strict Off
Option Explicit On

Public Class ctlNSTreeviewSimple
    Inherits System.Windows.Forms.TreeView
End Class
