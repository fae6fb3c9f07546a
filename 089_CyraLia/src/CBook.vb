' COM clients call this class to have chart window actions carried out: minimize, restore,
' maximize, close, group toggling and the start of a drag-drop. Each public method passes its
' chart unchanged to the shared global goOTProcessCallback, which does the actual work. Every call
' sits in the same guard, which logs exceptions that FilterNativeException accepts, with their
' native stack details attached, instead of letting them escape to the COM caller. The methods
' keep no state of their own, so they can be called in any order.
Option Strict Off
Option Explicit On


Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex


''' <summary>
''' The two GUIDs are the COM class ID and interface ID, so changing either breaks clients
''' registered against the current ones.
''' </summary>
<ComClass("97661C64-9F23-438A-B155-8C5C36EB8DFD", "D3C0474C-E5B1-404C-9F35-1FFE0BA17F71")> Public Class CBook
    '******************************************************************************
    'This class could have been called DynaBook... DYNAmic workBOOK-- a workbook
    'that knows about DynaGraphs and is able to control size, placement, enumeration...
    'within the workbook
    '******************************************************************************

    Public Sub ChartControlMinimize(ByVal oChart As CChart)
        ' Starts empty and is filled only by the exception filter; it becomes the native section
        ' of the logged text.
        Dim strNativeStackInfo As String = String.Empty

        ' The When filter runs before the stack unwinds, while Marshal.GetExceptionPointers still
        ' describes the faulting exception. If FilterNativeException returns False, the exception
        ' is not caught here and propagates to the caller.
        Try
            goOTProcessCallback.ChartControlMinimize(oChart)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeStackInfo)
            ' Inside the Catch, VB has already set Err from ex. The log text is the managed stack
            ' trace, a blank line, a header, then the native info.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStackInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same guard and forwarding as ChartControlMinimize.
    ''' </summary>
    Public Sub ChartControlRestore(ByVal oChart As CChart)
        Dim strNativeStackInfo As String = String.Empty

        Try
            goOTProcessCallback.ChartControlRestore(oChart)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeStackInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStackInfo, False)
        End Try

    End Sub

    Public Sub ChartControlMaximize(ByVal oChartMaximized As CChart)
        Dim strNativeStackInfo As String = String.Empty

        Try
            ' The argument is passed as is; any minimizing or restoring of other charts happens in
            ' the callback.
            goOTProcessCallback.ChartControlMaximize(oChartMaximized)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeStackInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStackInfo, False)
        End Try

    End Sub

    Public Sub ChartControlClose(ByVal oChart As CChart)
        Dim strNativeStackInfo As String = String.Empty

        Try
            goOTProcessCallback.ChartControlClose(oChart)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeStackInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStackInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same guard as the other chart actions.
    ''' </summary>
    Public Sub ToggleGroup(ByVal oChart As CChart)
        Dim strNativeStackInfo As String = String.Empty

        Try
            goOTProcessCallback.ToggleGroup(oChart)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeStackInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStackInfo, False)
        End Try

    End Sub

    Public Sub DragDropStart(ByVal oChart As CChart)
        Dim strNativeStackInfo As String = String.Empty

        Try
            ' The only method whose callback name differs from its own: it forwards to
            ' SetChartForDragDropStart.
            goOTProcessCallback.SetChartForDragDropStart(oChart)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), strNativeStackInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & strNativeStackInfo, False)
        End Try

    End Sub

End Class
