Partial Public Class CVendorDB

    ''' <summary>
    ''' Internal futures month codes, January to December, keyed to the two-digit month text of
    ''' the MN format items.
    ''' </summary>
    Private Const MONTH_CODES As String = "FGHJKMNQUVXZ"

    ''' <summary>
    ''' Names the database that Open reads and fills the month table of the futures formats.
    ''' </summary>
    Public Sub New(ByVal sDatabasePath As String)
        msDbFullName = sDatabasePath
        mcolMonths = New SortedList(Of String, String)
        For nMonth As Integer = 1 To 12
            mcolMonths.Add(MONTH_CODES.Substring(nMonth - 1, 1), nMonth.ToString("00"))
        Next
    End Sub

End Class

''' <summary>
''' Vendor IDs as the VendorsList table of Vendors.otd numbers them.
''' </summary>
Friend Enum enuVendorID
    enuVendorIQfeed = 4
End Enum
