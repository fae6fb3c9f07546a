Option Strict Off
Option Explicit On

Imports System.Globalization

''' <summary>
''' The rest of CLSCSV: the reading of all-digit dates.
''' </summary>
Partial Public Class CLSCSV

    ''' <summary>
    ''' Reads an all-digit date such as 20240315 in the chosen date format (YYYYMMDD, YYMMDD or
    ''' DDMMYY: Y year, M month, D day), at midnight. A date that doesn't fit the format is reported
    ''' as the other date checks report it, and False stops the load.
    ''' </summary>
    Private Function AddMilitaryDateToDate(ByRef dDate As DateTime, ByVal sDate As String, ByVal sDateFormat As String) As Boolean

        If DateTime.TryParseExact(sDate, sDateFormat.Replace("Y", "y").Replace("D", "d"), CultureInfo.InvariantCulture, DateTimeStyles.None, dDate) Then Return True

        MsgBox(TL("The date field " & sDate & " is not a valid date format"), vbOKOnly + vbInformation, TL("Invalid Date Format"))
        Return False

    End Function

End Class
