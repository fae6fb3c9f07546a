' Tells the shared CMessage machinery how to treat a test request: type code "1", a display name,
' and False for each of the resend, duplicate-reprocessing and logging flags. The request's ID
' travels in body field 112. The shared CreateMsg writes it into the body text, and MsgId and
' ToString read it back from the parsed message, so all three must use the same tag. Each member
' uses the same Try block, whose exception filter collects native trace text before logging.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports ZenveLor.modOTError
Imports SyvaNo

Partial Public Class CMessage1_TestRequest

    Inherits CMessage

    Public Overrides ReadOnly Property MsgType() As String
        Get
            Const sProcName As String = "MsgType"

            Dim sTrace As String = String.Empty

            Try

                ' Type code "1". Name repeats it as its prefix, so change both together.
                MsgType = "1"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                ' The filter runs before unwinding, so Marshal.GetExceptionPointers still reaches
                ' the native exception and sTrace can be filled. Only a True filter result leads
                ' to this log call; the getter then returns Nothing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sProcName As String = "Name"

            Dim sTrace As String = String.Empty

            Try

                Name = "1-TestRequest"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Constant False, like the three flags that follow; nothing per instance changes these
    ''' answers.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Const sProcName As String = "StoreForResend"

            Dim sTrace As String = String.Empty

            Try

                StoreForResend = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Const sProcName As String = "ReProcessPossibleDupes"

            Dim sTrace As String = String.Empty

            Try

                ReProcessPossibleDupes = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Const sProcName As String = "LogInMainAccountFile"

            Dim sTrace As String = String.Empty

            Try

                LogInMainAccountFile = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Const sProcName As String = "LogForOATS"

            Dim sTrace As String = String.Empty

            Try

                LogForOATS = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides Function ToString() As String
        Const sProcName As String = "ToString"

        Dim sTrace As String = String.Empty

        Try

            ' Reads the same tag 112 that MsgId reads, but passes "(not set)" as a second argument
            ' for the display text.
            ToString = ToStringBase("MsgID: " & GetField("112", "(not set)"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

        End Try

    End Function

    Public ReadOnly Property MsgId() As String
        Get
            Const sProcName As String = "MsgId"
            Dim sTrace As String = String.Empty

            Try

                ' Calls GetField with no second argument, so a missing field 112 yields whatever
                ' the one-argument form returns. If the filter logs an exception, the getter
                ' returns Nothing.
                MsgId = GetField("112")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' Unlike the heartbeat builder, this always writes the ID. sMsgID "T42" gives "112=T42" plus
    ''' msFIELD_DELIMETER, and an empty sMsgID still gives "112=" plus the delimiter.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal sMsgID As String) As String
        Const sProcName As String = "CreateMsg"

        Dim sTrace As String = String.Empty

        Try


            CreateMsg = "112=" & sMsgID & msFIELD_DELIMETER

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

        End Try

    End Function
End Class
