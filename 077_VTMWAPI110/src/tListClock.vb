' Aggregated clock values for one scan list at one periodicity and compression, with stateless
' shared helpers that turn a sum and a count of values into a scaled mean.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Structure tListClock
    Public nListId As enuScanList
    Public nPeriodicity As Byte
    Public nCompression As Byte
    Public fClockTrend As Single
    Public fClockLeading As Single
    Public fClockLeadingPositive As Single
    Public fClockLeadingNegative As Single

    ''' <summary>
    ''' Doubles the mean: a sum of 3 over 4 values gives 1.5. This is Single division, so a count of
    ''' 0 yields infinity or NaN rather than an exception.
    ''' </summary>
    Public Shared Function CalculateClockLeading(fClockLeadingSum As Single, nNumValues As Integer) As Single
        Const PH_SOURCE As String = "tListClock.CalculateClockLeading (Static)"
        Dim sNativeInfo As String = String.Empty

        Try
            Return (fClockLeadingSum * 2 / nNumValues)

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Takes two thirds of the mean: a sum of 9 over 2 values gives 9 * 2 / 3 / 2 = 3; a count of 0
    ''' behaves as in CalculateClockLeading.
    ''' </summary>
    Public Shared Function CalculateClockTrend(fClockTrendSum As Single, nNumValues As Integer) As Single
        Const PH_SOURCE As String = "tListClock.CalculateClockTrend (Static)"
        Dim sNativeInfo As String = String.Empty

        Try
            Return (fClockTrendSum * 2 / 3 / nNumValues)

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Structure
