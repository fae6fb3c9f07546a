' Exposes the process-wide shared objects and flags, which live as module-level globals in the
' VelnoMex, QuariVex and ZenveLor libraries, through one COM-visible object so that COM callers
' can read and replace them. Each property forwards straight to its module field and the instance
' holds no state of its own, so every CProcessGlobals object sees and changes the same values.
' Most getters wrap the read in a filtered Try that logs native exception details and then returns
' the type's default value. A few setters keep a second global in step, and AnalysisComplete
' queries the analysis server with the main periodicity and compression.
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports QuariVex.modMain
Imports QuariVex.gNSEnums

Imports VTExchangeMgr110
Imports QuariVex
Imports VelnoMex
Imports ZenveLor
Imports ZenveLor.modMain
Imports System.Runtime.InteropServices

''' <summary>
''' The two strings are the COM class and interface identifiers; COM clients bind to them, so
''' changing either breaks clients built against the current ones.
''' </summary>
<ComClass("09C3AE96-89CC-4EFA-9F38-096CE7A7BFCB", "0FCA1917-3D7B-4EDF-9BC4-2813A68F3290")>
Public Class CProcessGlobals
    #Region " Class CProcessGlobals "

    '=========================================================================
    ' Module Name : CProcessGlobals.cls
    '
    ' Description : VT Back Office process globals object
    '=========================================================================

    '---------------------------------------------------------------------------
    ' Public properties for the VT Back Office process globals which are consi-
    ' dered standard : 
    '     goTransform
    '     goUserInterface
    '---------------------------------------------------------------------------

    <Obsolete("Please use goProfile directly.")>
    Public Property goProfile As CProfile
        Get
            ' nativeInfo starts empty and is handed to the filter, so the log line below contains
            ' whatever text the filter left in it, or nothing.
            Dim nativeInfo As String = String.Empty
            ' result stays Nothing when the read fails and the error is caught, so callers must
            ' allow for a Nothing profile.
            Dim result As CProfile = Nothing
            Try
                result = VelnoMex.modUtilityMain.goProfile
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                ' Err.Number and Err.Description come from the VB Err object, which the runtime
                ' fills from the caught exception; the native details are appended below the
                ' managed stack trace.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As CProfile)
            ' The same profile object is stored as the world too, so reading goWorld afterwards
            ' returns this profile.
            VelnoMex.modUtilityMain.goProfile = value ' Must also set world
            VelnoMex.modUtilityMain.goWorld = value
        End Set
    End Property

    <Obsolete("Please use goWorld directly.")>
    Public Property goWorld As IWorld
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As IWorld = Nothing
            Try
                result = VelnoMex.modUtilityMain.goWorld
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As IWorld)
            ' Only the world global changes here; goProfile keeps its earlier object, so after
            ' this setter the two can refer to different objects.
            VelnoMex.modUtilityMain.goWorld = value
        End Set
    End Property

    <Obsolete("Please use goWorld directly.")>
    Public Property goTransform As CTransform
        Get
            ' Unlike most getters in this class, this one has no filtered Try, so any exception
            ' reaches the caller directly.
            Return modMain.goTransform
        End Get
        Set(value As CTransform)
            modMain.goTransform = value
        End Set
    End Property

    <Obsolete("Please use goWorld directly.")>
    Public Property goUserInterface As IVTUserInterface
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As IVTUserInterface = Nothing
            Try
                result = modMain.goUserInterface
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            ' Nothing is returned both when no interface is set and after a caught error.
            Return result
        End Get
        Set(value As IVTUserInterface)
            modMain.goUserInterface = value
        End Set
    End Property

    <Obsolete("Please use goProfileIni directly.")>
    Public Property goProfileIni As INSINI
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As INSINI = Nothing
            Try
                result = VelnoMex.modUtilityMain.goProfileIni
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As INSINI)
            VelnoMex.modUtilityMain.goProfileIni = value
        End Set
    End Property

    <Obsolete("Please use goVote directly")>
    Public Property goVote As INSStrategyBlock
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As INSStrategyBlock = Nothing
            Try
                result = VelnoMex.modUtilityMain.goVote
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As INSStrategyBlock)
            VelnoMex.modUtilityMain.goVote = value
        End Set
    End Property

    <Obsolete("Please use goTradePeriodMgr directly")>
    Public Property goTradePeriodMgr As CTradePeriodMgr
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As CTradePeriodMgr = Nothing
            Try
                ' Reads the VelnoMex global, not a QuariVex one, although both libraries are
                ' imported.
                result = VelnoMex.modUtilityMain.goTradePeriodMgr
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As CTradePeriodMgr)
            VelnoMex.modUtilityMain.goTradePeriodMgr = value
        End Set
    End Property

    <Obsolete("Please use goOmniScans directly.")>
    Public Property goOmniScans As COmniScans
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As COmniScans = Nothing
            Try
                ' Reads the QuariVex modMain global; the same filtered pattern as the other
                ' getters applies.
                result = modMain.goOmniScans
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(Value As COmniScans)
            modMain.goOmniScans = Value
        End Set
    End Property

    <Obsolete("Please use goOTProcessCallback directly.")>
    Public Property OTProcessCallback As ZenveLor.IOTProcessCallback
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As ZenveLor.IOTProcessCallback = Nothing
            Try
                ' The property name differs from the global it forwards to, which is VelnoMex's
                ' goOTProcessCallback.
                result = VelnoMex.modUtilityMain.goOTProcessCallback
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As ZenveLor.IOTProcessCallback)
            VelnoMex.modUtilityMain.goOTProcessCallback = value
        End Set
    End Property

    <Obsolete("Please use goDataSymbolObjectOTProcessCallback directly.")>
    Public Property goDataSymbolObject As CSymbol
        Get
            ' No filtered Try here either, so errors reach the caller.
            Return modMain.goDataSymbolObject
        End Get
        Set(value As CSymbol)
            ' The symbol held before is disposed before the new one is stored, including when
            ' Nothing is assigned. Assigning the instance already held keeps it without disposing
            ' it.
            If (Not modMain.goDataSymbolObject Is Nothing) AndAlso (Not modMain.goDataSymbolObject Is value) Then modMain.goDataSymbolObject.Dispose()
            ' The store comes after the dispose check, so the check compares the old object with
            ' the new one before the old reference is lost.
            modMain.goDataSymbolObject = value
        End Set
    End Property

    <Obsolete("Please use goDataServer directly.")>
    Public Property goDataServer As CDataServer
        Get
            Return modMain.goDataServer
        End Get
        Set(value As CDataServer)
            ' Both globals receive the same instance; assigning modMain.goDataServer elsewhere
            ' without this property would leave goIDataServer pointing at the previous server.
            modMain.goDataServer = value
            ' The other libraries reach the data server as ZenveLor's goIDataServer.
            ZenveLor.modMain.goIDataServer = value
        End Set
    End Property

    <Obsolete("Please use goAnalyzeServer directly.")>
    Public Property goAnalyzeServer As CAnalyzeServer
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As CAnalyzeServer = Nothing
            Try
                ' Nothing comes back both when no server is set and after a caught error, so
                ' callers cannot tell the two cases apart by the result.
                result = modMain.goAnalyzeServer
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As CAnalyzeServer)
            modMain.goAnalyzeServer = value
        End Set
    End Property

    <Obsolete("Please use goGraphicalObjects directly.")>
    Public Property goGraphicalObjects As CGraphicalObjects
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As CGraphicalObjects = Nothing
            Try
                result = modMain.goGraphicalObjects
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As CGraphicalObjects)
            modMain.goGraphicalObjects = value
        End Set
    End Property

    <Obsolete("Please use goSymbolMgr directly.")>
    Public Property goSymbolMgr As CSymbolMgr
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As CSymbolMgr = Nothing
            Try
                result = modMain.goSymbolMgr
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As CSymbolMgr)
            ' Writes straight to the global with no check and no disposal of the previous manager.
            modMain.goSymbolMgr = value
        End Set
    End Property

    <Obsolete("Please use gbTraceData directly.")>
    Public Property TraceData As Boolean
        Get
            Dim nativeInfo As String = String.Empty
            ' result defaults to False, so a caught error reads the same as tracing being off.
            Dim result As Boolean
            Try
                result = modMain.gbTraceData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(value As Boolean)
            modMain.gbTraceData = value
        End Set
    End Property

    ''' <summary>
    ''' Reports whether analysis is complete for the main chart settings; it is a method rather than
    ''' a property and carries no Obsolete attribute.
    ''' </summary>
    Public Function AnalysisComplete() As Boolean
        Dim nativeInfo As String = String.Empty
        Dim result As Boolean
        Try
            ' The periodicity and compression come from goGlobals at call time; any exception
            ' here, including one raised because goAnalyzeServer or goGlobals is Nothing, goes
            ' through the same filter, and a caught one yields False.
            result = modMain.goAnalyzeServer.AnalysisComplete(VelnoMex.modUtilityMain.goGlobals.MainPeriodicity,
                                                              VelnoMex.modUtilityMain.goGlobals.MainCompression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
        Return result
    End Function

    <Obsolete("Please use goCOTData directly.")>
    Public ReadOnly Property COTData As CCOTData
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As CCOTData = Nothing
            Try
                result = modMain.goCOTData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            ' Nothing is returned when the global is unset or a caught error occurred.
            Return result
        End Get
    End Property

    <Obsolete("Please use goSeasonality directly.")>
    Public ReadOnly Property Seasonality As CSeasonality
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As CSeasonality = Nothing
            Try
                result = modMain.goSeasonality
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property

    #End Region
End Class
