Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' State and results of one portfolio simulation run for one money-management method: the running
''' account figures the method sizes from, the equity curve by simulation date, the trade log and
''' the parameters of the best optimization pass.
''' </summary>
Public Class CEquityRunDetails
    Public dCurrentEquity As Double
    Public dCurrentCash As Double
    Public dCurrentBP As Double
    Public dEquityAtLastOrder As Double
    Public dABSInvested As Double
    Public dOptimalF As Double
    Public dMaximumLoss As Double
    Public dMargin As Double
    Public dAvgProfit As Double
    Public dAvgLoss As Double
    Public nNumWinners As Integer
    Public nNumLosers As Integer
    Public nNumPositionsOpened As Integer
    Public nNumPositionsClosed As Integer
    Public nNumOpenPositions As Integer
    Public bConstraintsMet As Boolean

    ''' <summary>
    ''' afEquity and afPercentInvested run parallel to adSimDates, one value per simulation date.
    ''' </summary>
    Public adSimDates() As Date
    Public afEquity() As Single
    Public afPercentInvested() As Single
    Public aoEntryDetails() As CEntryDetails
    Public tOptimizedParams As TypeSimulationParams

    ''' <summary>
    ''' Writes the equity curve, the constraints flag and the optimized parameters. Each array is a
    ''' count followed by its values; Nothing is written as a count of 0. Dates are OADate doubles.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Dim i As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            If adSimDates IsNot Nothing Then
                oBin.Write(adSimDates.Length)
                For i = 0 To adSimDates.Length - 1
                    oBin.Write(adSimDates(i).ToOADate)
                Next i
            Else
                oBin.Write(0)
            End If

            If afEquity IsNot Nothing Then
                oBin.Write(afEquity.Length)
                For i = 0 To afEquity.Length - 1
                    oBin.Write(afEquity(i))
                Next i
            Else
                oBin.Write(0)
            End If

            If afPercentInvested IsNot Nothing Then
                oBin.Write(afPercentInvested.Length)
                For i = 0 To afPercentInvested.Length - 1
                    oBin.Write(afPercentInvested(i))
                Next i
            Else
                oBin.Write(0)
            End If

            oBin.Write(bConstraintsMet)
            tOptimizedParams.ToBinary(oBin)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads what ToBinary wrote, in the same order. A count of 0 leaves that array as it was, so
    ''' on a new object it stays Nothing.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Dim i, nSize As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            nSize = oBin.ReadInt32()
            If nSize > 0 Then
                ReDim adSimDates(nSize - 1)
                For i = 0 To nSize - 1
                    adSimDates(i) = Date.FromOADate(oBin.ReadDouble())
                Next i
            End If

            nSize = oBin.ReadInt32()
            If nSize > 0 Then
                ReDim afEquity(nSize - 1)
                For i = 0 To nSize - 1
                    afEquity(i) = oBin.ReadSingle()
                Next i
            End If

            nSize = oBin.ReadInt32()
            If nSize > 0 Then
                ReDim afPercentInvested(nSize - 1)
                For i = 0 To nSize - 1
                    afPercentInvested(i) = oBin.ReadSingle()
                Next i
            End If

            bConstraintsMet = oBin.ReadBoolean()
            tOptimizedParams.FromBinary(oBin)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Class
