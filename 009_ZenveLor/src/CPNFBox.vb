Option Strict Off
Option Explicit On

''' <summary>
''' One box of a point-and-figure chart: its box number and price, the column it belongs to and
''' its position within that column, and the data records it covers.
''' </summary>
Public Class CPNFBox
    Public nBox As Integer
    Public fBoxPrice As Single
    Public nColumn As Integer
    Public nBoxColIndex As Integer
    Public nDirection As enuDirection
    ''' <summary>
    ''' The box covers records from nPriceIndex up to, but not including, nPriceIndexNextBox.
    ''' bIsEmpty marks a box that price passed through within one bar.
    ''' </summary>
    Public nPriceIndex As Integer
    Public nPriceIndexNextBox As Integer
    Public bIsEmpty As Boolean
End Class
