Option Strict Off
Option Explicit On

''' <summary>
''' Carried by ColumnSizeEventHandler.
''' </summary>
Public Class ColumnSizeEventArgs
    Inherits System.EventArgs
End Class

''' <summary>
''' Carried by ScrollbarEventHandler.
''' </summary>
Public Class ScrollbarEventArgs
    Inherits System.EventArgs
End Class
