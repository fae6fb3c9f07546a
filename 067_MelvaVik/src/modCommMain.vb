Friend Module modCommMain

    Public gtsComm As New TraceSwitch("TraceComm", "Is communication information logged?")

    ' Since public shared properties can't be modified in through
    ' a CP-wrapped substitute assembly, this module level variable
    ' can be used to safely track connection handles.
    Private gnConnectionHandle As Integer

    ''' <summary>
    ''' The increment is atomic, so the first handle is 1 and concurrent callers get distinct
    ''' values. After 2147483647 it wraps to negative numbers.
    ''' </summary>
    Function GetConnectionHandle() As Integer
        Return Threading.Interlocked.Increment(gnConnectionHandle)
    End Function

End Module
