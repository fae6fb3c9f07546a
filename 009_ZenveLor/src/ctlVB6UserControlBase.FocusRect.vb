Option Strict Off
Option Explicit On

Partial Public Class ctlVB6UserControlBase
    ''' <summary>
    ''' The rectangle PaintEvent draws the focus on: the control's client area, two pixels in.
    ''' False when that leaves nothing to draw.
    ''' </summary>
    Private Function GetFocusRect(ByVal oCtl As Control, ByVal oGr As System.Drawing.Graphics, ByRef oRC As System.Drawing.Rectangle) As Boolean
        oRC = oCtl.ClientRectangle
        oRC.Inflate(-2, -2)
        Return oRC.Width > 0 AndAlso oRC.Height > 0
    End Function
End Class
