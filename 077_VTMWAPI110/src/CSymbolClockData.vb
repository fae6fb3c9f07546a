' Wraps an array of per-symbol clock records for COM clients, and only code inside the assembly
' can build it, through the Friend constructor that takes the array and a count. Count, the
' indexed ClockData property (hidden from COM) and GetClockData only read that state and never
' change it. Each body runs in a Try whose When filter calls FilterNativeException to gather
' native details before LogError records the exception.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass(modGuids.CSymbolClockDataClassId, modGuids.CSymbolClockDataInterfaceId)> Public Class CSymbolClockData
	
    ''' <summary>
    ''' The array is kept as passed, not copied, and GetClockData hands this same array back, so a
    ''' caller's edits show through ClockData.
    ''' </summary>
    Private matClock() As tSymbolClock
	Private mnCount As Integer

    Friend Sub New(ByVal atClock() As tSymbolClock, ByVal nCount As Integer)
        matClock = atClock
        mnCount = nCount
    End Sub
	
	Public ReadOnly Property Count As Integer
        Get
            Const PV_SOURCE As String = "VTMWAPI.Symbol.Count"
            Dim sNativeInfo As String = String.Empty
            
            Try
                ' Returns the count given at construction, which is never checked against
                ' matClock's length.
                Count = mnCount
            
            Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    <ComVisible(False)> _
    Public ReadOnly Property ClockData(ByVal nIndex As Integer) As tSymbolClock
        Get
            Const PV_SOURCE As String = "VTMWAPI.Symbol.ClockData"
            Dim sNativeInfo As String = String.Empty
            
            Try
                ' An index outside matClock raises here; if the Catch takes it, the property
                ' returns a default tSymbolClock.
                ClockData = matClock(nIndex)
                
            Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Sub GetClockData(ByRef atClock() As tSymbolClock)
        Const PV_SOURCE As String = "VTMWAPI.Symbol.GetClockData"
        Dim sNativeInfo As String = String.Empty

        Try
            atClock = matClock

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Class
