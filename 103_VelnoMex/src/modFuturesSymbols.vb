Option Strict On
Option Explicit On

''' <summary>
''' Naming a futures contract from its commodity and month.
''' </summary>
Partial Public Module modFuturesUtils

    ''' <summary>
    ''' The commodity's contract for the first of its trading months (month codes out of
    ''' ALL_MONTHS) at or after the month of dDate, as commodity, month code and two-digit year:
    ''' "ES", "HMUZ" and 10 Jan 2024 give "ESH24".
    ''' </summary>
    Public Function FutureSymbol(ByVal sCommodity As String, ByVal sTradingMonths As String, ByVal dDate As Date) As String
        Dim nYear As Integer = dDate.Year
        Dim sMonths As String = sTradingMonths.ToUpper()
        If sMonths.Length = 0 Then sMonths = ALL_MONTHS
        For nOffset As Integer = 0 To 11
            Dim nMonth As Integer = (dDate.Month - 1 + nOffset) Mod 12
            If nMonth < dDate.Month - 1 Then nYear = dDate.Year + 1
            If sMonths.IndexOf(ALL_MONTHS(nMonth)) >= 0 Then
                Return sCommodity & ALL_MONTHS(nMonth) & (nYear Mod 100).ToString("00")
            End If
        Next
        Throw New ArgumentException("No trading month in " & sTradingMonths)
    End Function
End Module
