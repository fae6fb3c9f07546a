' Exposes the flow-chart control's strategy settings as public properties, each backed by a
' private field. Every getter wraps its field read in the same Try/Catch, where a filter gathers
' native exception details before the error is logged. Setters assign the field directly, with no
' validation or side effects. Any change-reaction logic therefore has to read these fields
' elsewhere.
Imports VTDataStoreAPI110.Collections.Specialized.PatternRecognition.SupportingObjects
Imports VTLanguage110.modCommonResourceFunctions
Imports VTLanguage110.modMultilingual
Imports VTReportingEngine110
Imports VelnoMex.modApplicationInfo
Imports VelnoMex.modMessageDisplay
Imports VelnoMex.modStringBuilder
Imports ZenveLor
Imports VTEditor110.frmStrategyBuilderB

Partial Public Class ctlStrategyFlowChart
    Inherits ctlBase

#Region " Class Variables "

    'module level variables

    Public Property StrategyEnabled() As Boolean
        Get
            ' Declared before the Try so the Catch filter can fill it and the log call can append
            ' it to the stack text.
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return mbStrategyEnabled
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                ' The Catch runs only when the filter returns True; otherwise the exception
                ' propagates to the caller. After logging, the getter ends without a Return, so it
                ' yields False, the Boolean default.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Stores the value without any redraw or notification, so callers must refresh the
            ' control themselves if that is needed.
            mbStrategyEnabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same guarded-read pattern as StrategyEnabled, backed by mbAutoSelectChcked.
    ''' </summary>
    Public Property AutoSelectChecked() As Boolean
        Get
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return mbAutoSelectChcked
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbAutoSelectChcked = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored List instance itself, not a copy, so a caller that adds or removes items
    ''' changes the control's own list.
    ''' </summary>
    Public Property TemplateBlockTypes() As List(Of String)
        Get
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return moTemplateCheckedBlockTypes
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                ' If the exception is caught, the getter returns Nothing, so callers should handle
                ' a missing list.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As List(Of String))
            ' Keeps the caller's reference, so later edits through that reference show up here;
            ' Nothing is accepted.
            moTemplateCheckedBlockTypes = Value
        End Set
    End Property

    ''' <summary>
    ''' A string identifier held unchanged; a caught read error returns Nothing rather than an empty
    ''' string.
    ''' </summary>
    Public Property BlockID() As String
        Get
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return msBlockID
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msBlockID = Value
        End Set
    End Property

    ''' <summary>
    ''' Boolean flag read under the same guard, returning False after a logged failure.
    ''' </summary>
    Public Property EditMode() As Boolean
        Get
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return mbEditMode
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbEditMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Path string stored exactly as given, with no check that it exists or is well formed.
    ''' </summary>
    Public Property StrategyPath() As String
        Get
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return msStrategyPath
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msStrategyPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Name string with the same guarded read; a logged failure yields Nothing.
    ''' </summary>
    Public Property StrategyName() As String
        Get
            Dim strNativeErrorInfo As String = String.Empty
            Try
                Return msStrategyName
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Any string, including Nothing or an empty value, is stored as is.
            msStrategyName = Value
        End Set
    End Property
#End Region

End Class
