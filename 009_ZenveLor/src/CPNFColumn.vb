Option Strict Off
Option Explicit On

''' <summary>
''' One column of a point-and-figure chart. anBox holds the column's lowest box number at index 0
''' and its highest at index 1; nFirstBoxIndex and nLastBoxIndex point into the chart's box array.
''' </summary>
Public Class CPNFColumn
    Public nDirection As enuDirection
    Public anBox() As Integer
    Public nNumBoxes As Integer
    Public nFirstBoxIndex As Integer
    Public nLastBoxIndex As Integer
    ''' <summary>
    ''' Data record where the column starts, and the record where the next column starts.
    ''' </summary>
    Public nPriceIndex As Integer
    Public nPriceIndexNextCol As Integer
End Class
