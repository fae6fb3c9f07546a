' Tells the shared CMessage machinery how to treat a heartbeat: fixed type code "0", a display
' name, and False for each of the resend, duplicate-reprocessing and logging flags. ToString reads
' field 112 back out of the parsed message for display. The shared CreateMsg builds the matching
' body text, which can carry that same field 112 so a heartbeat may echo an ID. Every member wraps
' its work in the same Try block, whose exception filter gathers native trace text before logging.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports ZenveLor.modOTError
Imports SyvaNo

Partial Public Class CMessage0_Heartbeat

    Inherits CMessage

    ''' <summary>
    ''' Type code "0". It is also the prefix of Name, so keep the two in step if either changes.
    ''' </summary>
    Public Overrides ReadOnly Property MsgType() As String
        Get
            Const sProcName As String = "MsgType"

            Dim sTrace As String = String.Empty

            Try

                MsgType = "0"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                ' The When filter runs before the stack unwinds, which is why
                ' Marshal.GetExceptionPointers still sees the native exception and
                ' FilterNativeException can fill sTrace. Only a True filter result reaches this
                ' log call; otherwise the exception propagates. After logging, the getter returns
                ' its default, Nothing here.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sProcName As String = "Name"

            Dim sTrace As String = String.Empty

            Try

                Name = "0-Heartbeat"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property


    Public Overrides Function ToString() As String
        Const sProcName As String = "ToString"

        Dim sTrace As String = String.Empty

        Try

            ' Uses tag 112, the same tag CreateMsg writes, and passes "(not set)" to GetField as
            ' its second argument. ToStringBase wraps the resulting text.
            ToString = ToStringBase("MsgID: " & GetField("112", "(not set)"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

        End Try

    End Function

    ''' <summary>
    ''' This flag and the three below are constant False for heartbeats, with no per-instance state
    ''' behind them.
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

    ''' <summary>
    ''' Returns only body fields, not a whole message. With bWithID True and sMsgID "ABC" the result
    ''' is "112=ABC" followed by msFIELD_DELIMETER. With bWithID False it is the empty string and
    ''' sMsgID is ignored.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal bWithID As Boolean, ByVal sMsgID As String) As String
        Const sProcName As String = ""

        Dim sTrace As String = String.Empty

        Try

            If bWithID Then
                CreateMsg = "112=" & sMsgID & msFIELD_DELIMETER

            Else
                CreateMsg = ""

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

        End Try

    End Function
End Class
