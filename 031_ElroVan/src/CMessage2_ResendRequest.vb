' Tells the shared CMessage machinery how to treat a resend request: type code "2", a display
' name, and False for each of the resend, duplicate-reprocessing and logging flags. The requested
' range of sequence numbers travels in two body fields, 7 for the start and 16 for the end. The
' shared CreateMsg writes these fields, SeqenceIDStart and SeqenceIDEnd convert them back to
' Integer, and ToString shows both. Each member wraps its work in the same Try block, whose
' exception filter collects native trace text before anything is logged.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VB = Microsoft.VisualBasic
Imports ZenveLor.modOTError
Imports SyvaNo

Partial Public Class CMessage2_ResendRequest


    Inherits CMessage

    Public Overrides ReadOnly Property MsgType() As String
        Get
            Const sProcName As String = "MsgType"

            Dim sTrace As String = String.Empty

            Try

                ' Type code "2". It is the prefix of Name below as well.
                MsgType = "2"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                ' The filter is evaluated before the stack unwinds, letting
                ' Marshal.GetExceptionPointers and FilterNativeException capture native details
                ' into sTrace. Only a True result reaches this log call; otherwise the exception
                ' propagates.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sProcName As String = "Name"

            Dim sTrace As String = String.Empty

            Try

                Name = "2-Resend Request"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' This flag and the three after it are constant False for resend requests.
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

            ' Each bound is read through its property, so any conversion failure is handled there,
            ' not here. For example, fields 7=5 and 16=10 display "Sequence numbers: [5, 10]".
            ToString = ToStringBase("Sequence numbers: [" & SeqenceIDStart & ", " & SeqenceIDEnd & "]")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

        End Try

    End Function

    Public ReadOnly Property SeqenceIDStart() As Integer
        Get
            Const sProcName As String = "SeqenceIDStart"

            Dim sTrace As String = String.Empty

            Try

                ' CInt throws InvalidCastException on empty or non-numeric text, and rounds
                ' fractional text, with halves going to the even integer. If the filter accepts
                ' such an exception, it is logged and the property returns 0, which looks the same
                ' as a real start of 0.
                SeqenceIDStart = CInt(GetField("7"))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    Public ReadOnly Property SeqenceIDEnd() As Integer
        Get
            Const sProcName As String = "SeqenceIDEnd"

            Dim sTrace As String = String.Empty

            Try

                ' Same conversion as the start, applied to tag 16. The two properties are read
                ' independently, and nothing here compares the end with the start.
                SeqenceIDEnd = CInt(GetField("16"))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Writes the start before the end, each followed by msFIELD_DELIMETER. For example, nStart 5
    ''' and nEnd 10 give "7=5", a delimiter, "16=10", and a delimiter. The &amp; operator turns each
    ''' Integer into decimal text, so a negative value keeps its minus sign, and no order between
    ''' the bounds is enforced.
    ''' </summary>
    Public Shared Function CreateMsg(ByVal nStart As Integer, ByVal nEnd As Integer) As String
        Const sProcName As String = "CreateMsg"

        Dim sTrace As String = String.Empty

        Try

            CreateMsg = "7=" & nStart & msFIELD_DELIMETER & "16=" & nEnd & msFIELD_DELIMETER

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace)

        End Try

    End Function
End Class
