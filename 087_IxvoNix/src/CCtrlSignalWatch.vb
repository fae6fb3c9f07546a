' Exposes the IOTSignalWatch operations to COM clients and to Remoting callers in other
' application domains, repeating one error-handling shape in most members. Each wrapped member
' declares a local sError and does its work in a Try. A When filter passes
' Marshal.GetExceptionPointers and sError to FilterNativeException before the stack unwinds. If
' the filter accepts, LogError records the managed trace and the native text, and the member
' returns normally with its result type's default; if it declines, the exception travels on to the
' caller. ReplaceChart is the one member that forwards work, to the shared goConverted object, and
' the class keeps no fields of its own, so no call order is imposed by state held here.
Imports System.Collections
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' ComClass takes the class ID first and the class interface ID second. Registered COM clients bind
''' to these values, so changing either one breaks existing clients. Adding, removing or reordering
''' public members changes the generated class interface those clients were built against. Because
''' the class inherits MarshalByRefObject, a Remoting caller in another application domain gets a
''' proxy. Every call and every ByRef write-back then crosses that boundary and runs on this one
''' instance.
''' </summary>
<ComClass("F4DD0E0C-34EF-4945-A86F-1F60F2BF3722", "57D931AC-5305-459E-8A86-730C32B023A4")> _
Public Class CCtrlSignalWatch
    Inherits MarshalByRefObject
    Implements IOTSignalWatch


    ''' <summary>
    ''' This is the only member that forwards to goConverted. All three arguments pass through
    ''' unchanged, so the meaning of bRequireInProfile and bAddIfNotInProfile is decided there, not
    ''' here.
    ''' </summary>
    Sub ReplaceChart(ByVal sSymbol As String, ByVal bRequireInProfile As Boolean, ByVal bAddIfNotInProfile As Boolean) Implements IOTSignalWatch.ReplaceChart

        ' sError is declared outside the Try so the filter expression and the Catch body share one
        ' variable. Every member below repeats this declare, Try and filtered-Catch shape with the
        ' same LogError call, and the same rules apply to each.
        Dim sError As String = String.Empty

        ' Only the goConverted call sits inside the Try. If goConverted is Nothing, the resulting
        ' NullReferenceException goes through the same FilterNativeException test as any failure
        ' raised inside ReplaceChart itself.
        Try

            ' An exception the filter rejects leaves ReplaceChart at this call and reaches the COM
            ' or Remoting caller as a failure. An exception the filter accepts is only logged.
            goConverted.ReplaceChart(sSymbol, bRequireInProfile, bAddIfNotInProfile)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' The When filter runs before the stack unwinds, the only point at which
            ' Marshal.GetExceptionPointers still describes the native fault. Calling it inside the
            ' Catch body would lose that information. If FilterNativeException returns False,
            ' nothing is caught here and the exception propagates to the caller. When it is
            ' caught, nothing is rethrown and the caller sees a normal return. VB sets Err.Number
            ' and Err.Description from ex on entry to the Catch block. The managed trace and the
            ' native text are joined under a fixed header so the two parts can be told apart in
            ' the log.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' nChartWidth and nChartHeight are Short, so no width or height above 32767 can be passed
    ''' here. SetupChart takes its size as Integer instead.
    ''' </summary>
    Function AddChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nChartWidth As Short, ByVal nChartHeight As Short, ByVal nNumBars As Integer) As Boolean Implements IOTSignalWatch.AddChart

        ' sError is a local rather than a field. Calls from several COM or Remoting clients can
        ' run on different threads at once, and each call gets its own sError, so one call's
        ' native text cannot end up in another call's log entry.
        Dim sError As String = String.Empty

        ' A late-bound caller that passes a width or height outside -32768 to 32767 fails during
        ' argument conversion, before this Try is entered. That failure is therefore neither
        ' filtered nor logged by AddChart.
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' On this catch path the Function reaches End Function without a Return, so the caller
            ' receives False, the Boolean default. A logged native failure therefore looks like an
            ' ordinary False result.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' oGraph is passed ByVal, so over COM the caller keeps its own reference. Only the object's
    ''' contents can change, not which object the caller holds.
    ''' </summary>
    Function AddGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.AddGraph

        ' AddGraph, ChangeGraph, DeleteGraph and SelectGraph share this exact seven-argument
        ' signature. Changing one of them means weighing the other three and their IOTSignalWatch
        ' declarations too.
        Dim sError As String = String.Empty

        ' A COM caller that passes a null interface pointer delivers oGraph as Nothing.
        ' Dereferencing it inside this Try would raise NullReferenceException, which is then
        ' logged or rethrown depending on FilterNativeException.
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' ex.StackTrace covers only the managed frames between the throw and this method.
            ' Native frames reach the log only through sError, which is why the two are
            ' concatenated into one entry.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' This Sub has no result, so on the catch path the caller sees only a normal return. dSigDate
    ''' is a .NET Date that a COM caller supplies as an OLE DATE, converted on entry.
    ''' </summary>
    Sub AddSignalToChart(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dSigDate As Date, ByVal nSignal As enuSignals) Implements IOTSignalWatch.AddSignalToChart

        ' The instrument is given here by sSymbol plus periodicity and compression only. A caller
        ' that holds country, exchange or symbol type has no parameter through which to pass them
        ' to this member.
        Dim sError As String = String.Empty

        ' nSignal is typed enuSignals, but VB does not check an incoming value against the enum's
        ' declared members. Any Integer a COM caller sends is accepted as it is.
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' Err.Number is the VB error number mapped from the exception type, for example 91 for
            ' a NullReferenceException. The same failure is therefore logged both as that number
            ' and through ex itself.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' AddSymbol takes the full four-part key of symbol, country, exchange and symbol type, which
    ''' InList, RefreshChart and GetDataReference also use. Its Boolean result is False on the catch
    ''' path.
    ''' </summary>
    Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IOTSignalWatch.AddSymbol

        Dim sError As String = String.Empty

        ' sCountry and sExchange arrive as Nothing when a COM client passes a null BSTR. Is
        ' Nothing tells Nothing apart from String.Empty, but VB's = operator treats the two as
        ' equal.
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' The filter runs in the first pass of exception handling, before Finally blocks
            ' deeper in the call chain. Anything FilterNativeException does therefore happens
            ' before those blocks run, and ex is read here only afterwards.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' A property getter that falls through to End Get after the catch returns Nothing for String.
    ''' A COM caller sees that as a null BSTR.
    ''' </summary>
    Public ReadOnly Property AppPath() As String Implements IOTSignalWatch.AppPath

        Get

            ' When the getter is invoked through a Remoting proxy, it runs in this instance's
            ' domain. The String result is serializable and travels back to the caller by value.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                ' Accepted exceptions are swallowed, so for those cases AppPath never reports
                ' failure through COM's error channel. Only exceptions the filter declines surface
                ' to the caller as failed HRESULTs.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' BrokerDisconnected pairs with BrokerReconnected. Neither takes arguments or returns a value,
    ''' so a caller learns of a failure only when FilterNativeException declines an exception.
    ''' </summary>
    Sub BrokerDisconnected() Implements IOTSignalWatch.BrokerDisconnected

        ' The class does not override InitializeLifetimeService. A Remoting proxy to this instance
        ' is therefore governed by the default lease, and a client that stays idle past it loses
        ' its connection to the object.
        Dim sError As String = String.Empty

        ' With no arguments to pass in, any failure this Try can see comes from the work it wraps,
        ' not from caller input.
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' LogError runs inside the Catch. If LogError itself throws, that new exception
            ' replaces ex and leaves this member toward the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' BrokerReconnected has the same shape as BrokerDisconnected. The class holds no flag shared
    ''' by the two, so calling either twice in a row, or in reverse order, is not detected here.
    ''' </summary>
    Sub BrokerReconnected() Implements IOTSignalWatch.BrokerReconnected

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' ProcessIsCancellable is the matching query. No state in this class links the two, so a
    ''' CancelProcess call made without checking it first is neither refused nor recorded here.
    ''' </summary>
    Sub CancelProcess() Implements IOTSignalWatch.CancelProcess

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            ' If the filter expression itself throws, the runtime treats the filter as returning
            ' False. The original exception then continues outward instead of being logged.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' ChangeGraph shares AddGraph's parameter list. Its False result on the catch path looks the
    ''' same as a change that simply did not happen.
    ''' </summary>
    Function ChangeGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.ChangeGraph

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' The Set accessor has no Try, so it does not share the logging pattern used by the getter.
    ''' </summary>
    Public Property ChartBars() As Short Implements IOTSignalWatch.ChartBars

        Get

            ' The getter returns Short, so its range is -32768 to 32767. On the catch path it
            ' returns 0, the Short default.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                ' Assignments to ChartBars go to the Set accessor, which is not routed through
                ' FilterNativeException or LogError. A failure there reaches the caller directly.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As Short)

        End Set

    End Property


    ''' <summary>
    ''' ChartDate is a read-write Date property. The getter follows the log-and-swallow pattern and
    ''' returns the default Date on the catch path, while the Set accessor has no such wrapper.
    ''' </summary>
    Public Property ChartDate() As Date Implements IOTSignalWatch.ChartDate

        Get

            Dim sError As String = String.Empty

            ' A COM client receives this value as an OLE DATE. The default DateTime converts to
            ' the OLE zero date rather than raising a conversion error.
            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                ' VB keeps Err per thread. The number and description read here belong to this
                ' call's thread, so simultaneous calls on other threads do not mix their values.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As Date)

        End Set

    End Property

    ''' <summary>
    ''' CloseCharts takes no arguments, so it cannot be limited to one page or symbol through this
    ''' member. On the catch path the caller gets a normal return.
    ''' </summary>
    Sub CloseCharts() Implements IOTSignalWatch.CloseCharts

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' CloseOT takes no arguments and returns nothing. A Remoting caller blocks until it returns,
    ''' because calls through a MarshalByRefObject proxy are synchronous unless the caller invokes
    ''' them asynchronously.
    ''' </summary>
    Sub CloseOT() Implements IOTSignalWatch.CloseOT

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Nothing in this class tracks whether a profile is open. A CloseProfile call made after no
    ''' OpenProfile is not rejected here.
    ''' </summary>
    Sub CloseProfile() Implements IOTSignalWatch.CloseProfile

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' There is no Implements clause here. The member is reachable through the ComClass class
    ''' interface or by late binding, but not through an IOTSignalWatch reference. The same holds
    ''' for every public member below that lacks Implements.
    ''' </summary>
    Public ReadOnly Property CommandCount() As Integer Implements IOTSignalWatch.CommandCount

        Get

            ' On the catch path the getter returns 0, a count that reads as zero commands rather
            ' than as an error.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                ' Which exceptions this getter absorbs is decided entirely in
                ' FilterNativeException. A filter that also accepts managed exceptions makes this
                ' getter swallow those as well.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property


    ''' <summary>
    ''' Compression returns Short, matching the Short nCompression parameters that most members
    ''' take, so a value read here can be passed straight to them. On the catch path it is 0.
    ''' </summary>
    Public ReadOnly Property Compression() As Short Implements IOTSignalWatch.Compression

        Get

            Dim sError As String = String.Empty

            ' Periodicity is the companion getter. The two are separate calls, and nothing here
            ' reads them as one consistent pair.
            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property


    ''' <summary>
    ''' DeleteListSymbolsTable takes only sTableName. The name given here is therefore the value a
    ''' caller must keep in order to refer to the table there.
    ''' </summary>
    Sub CreateListSymbolsTable(ByVal sTableName As String, ByVal sListName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTSignalWatch.CreateListSymbolsTable

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' CreatePage returns Boolean while DeletePage is a Sub, so only creation reports an outcome.
    ''' sPageName is the same kind of value AddChart and SaveChart take.
    ''' </summary>
    Function CreatePage(ByVal sPageName As String) As Boolean Implements IOTSignalWatch.CreatePage

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' On the catch path this returns Nothing, so callers must check for Nothing before using the
    ''' plottable. The same rule applies to the other object-returning members: GetDataReference,
    ''' GetDataReferenceEx, GetGraph, GetSymbol, IndicatorLib, TimeZoneMgr, GetParameterList and
    ''' GetPerformanceDetailReport.
    ''' </summary>
    Function CreatePlottable(ByVal sProgID As String) As ZenveLor.IZalviRo Implements IOTSignalWatch.CreatePlottable

        ' The result is the interface ZenveLor.IZalviRo. Over COM the caller receives an interface
        ' pointer, or a null pointer when the function returns Nothing.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' This is not on IOTSignalWatch. Its seven outputs are ByRef, and on the catch path nothing
    ''' assigns them. Each output therefore comes back holding whatever value the caller passed in.
    ''' </summary>
    Function CurrentOrderDetails(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef dSignalDate As Date, ByRef dEntryDate As Date, ByRef nAdvisor As Integer, ByRef sClosestStop As String, ByRef fClosestStopLevel As Single, ByRef sChartTemplate As String) As Boolean Implements IOTSignalWatch.CurrentOrderDetails

        ' fClosestStopLevel is a Single, with about seven significant digits. A level of
        ' 12345.678, for example, is held as 12345.677734375, the nearest Single.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' DeleteGraph receives the graph object and the symbol key as separate arguments, and nothing
    ''' here checks that they refer to the same chart.
    ''' </summary>
    Function DeleteGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.DeleteGraph

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' Only the table name is taken. The periodicity and compression given to
    ''' CreateListSymbolsTable are not part of this call.
    ''' </summary>
    Sub DeleteListSymbolsTable(ByVal sTableName As String) Implements IOTSignalWatch.DeleteListSymbolsTable

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' DeletePage is a Sub, so unlike CreatePage it reports nothing back. On the catch path the
    ''' caller sees the same normal return as on success.
    ''' </summary>
    Sub DeletePage(ByVal sPageName As String) Implements IOTSignalWatch.DeletePage

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' asProfiles is ByRef, so over COM the array is marshaled in and out, and any replacement
    ''' array would be handed back to the caller. The count nNumProfiles travels as a separate
    ''' argument from the array.
    ''' </summary>
    Sub DisableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String) Implements IOTSignalWatch.DisableFLFilter

        ' asProfiles is ByRef, so a Remoting caller sends the array out and receives it back. A
        ' large profile list crosses the domain boundary twice per call.
        Dim sError As String = String.Empty

        ' Nothing here compares nNumProfiles with UBound(asProfiles) + 1. A count of 3 sent with a
        ' two-element array reaches the Try exactly as passed.
        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' DoBrokerageAgreementCheck takes no inputs and returns Boolean. On the catch path the result
    ''' is False.
    ''' </summary>
    Function DoBrokerageAgreementCheck() As Boolean Implements IOTSignalWatch.DoBrokerageAgreementCheck

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' SetEliteTraderConnection takes an identically typed bConnected. This class holds no field
    ''' that either member writes.
    ''' </summary>
    Sub EliteConnectionUpdate(ByVal bConnected As Boolean) Implements IOTSignalWatch.EliteConnectionUpdate

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' This mirrors DisableFLFilter. It has the same count-plus-ByRef-array signature and is
    ''' likewise absent from IOTSignalWatch.
    ''' </summary>
    Sub EnableFLFilter(ByVal nNumProfiles As Integer, ByRef asProfiles() As String) Implements IOTSignalWatch.EnableFLFilter

        ' A null SAFEARRAY from a COM caller arrives as Nothing. Any UBound on asProfiles inside
        ' this Try would throw before the count is used.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' RemoveTrendlineAlert takes the same four-part symbol key and an Integer lAlertID, so callers
    ''' using both members pass matching values. nAlertLine is a Short.
    ''' </summary>
    Sub EnableTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lAlertID As Integer, ByVal bEnable As Boolean, ByVal nAlertLine As Short) Implements IOTSignalWatch.EnableTrendlineAlert

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' FLList is a String property with a wrapped getter and an unwrapped Set, the same shape
    ''' FLSort has. Reading it on the catch path returns Nothing, not an empty string.
    ''' </summary>
    Public Property FLList() As String Implements IOTSignalWatch.FLList

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As String)

        End Set

    End Property

    ''' <summary>
    ''' bEnabledOnly is the same flag GetFLLists takes. On the catch path this returns False, which
    ''' is also the result for a list that does not exist.
    ''' </summary>
    Function FLListExists(ByVal sList As String, ByVal bEnabledOnly As Boolean) As Boolean Implements IOTSignalWatch.FLListExists

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' FLSort has the same read-write String shape as FLList, and only its Get side goes through
    ''' the filtered Catch.
    ''' </summary>
    Public Property FLSort() As String Implements IOTSignalWatch.FLSort

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As String)

        End Set

    End Property

    ''' <summary>
    ''' The getter's catch-path value is False. A caller that toggles visibility by reading
    ''' FLVisible and assigning the negation would therefore write True after a logged failure.
    ''' </summary>
    Public Property FLVisible() As Boolean Implements IOTSignalWatch.FLVisible

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As Boolean)

        End Set

    End Property

    ''' <summary>
    ''' This takes both the data object and the notifee that GetDataReference accepted, so a caller
    ''' must still hold both references to release one. FreeDataReferenceEx plays the same role for
    ''' references obtained through GetDataReferenceEx.
    ''' </summary>
    Sub FreeDataReference(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify) Implements IOTSignalWatch.FreeDataReference

        ' A COM caller that passes null interface pointers delivers oData or oNotify as Nothing.
        ' Nothing before the Try screens for that.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' The three arguments correspond to the data object returned by GetDataReferenceEx and the two
    ''' notifees passed to that call.
    ''' </summary>
    Sub FreeDataReferenceEx(ByVal oData As IOTRTData, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) Implements IOTSignalWatch.FreeDataReferenceEx

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' GameProfileName is a read-only String. It returns Nothing on the catch path, as ProfileName
    ''' and NewLabProfileName do.
    ''' </summary>
    Public ReadOnly Property GameProfileName() As String Implements IOTSignalWatch.GameProfileName

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' The Integer result and the two ByRef arrays are separate outputs. On the catch path the
    ''' result is 0 and both arrays keep the caller's values.
    ''' </summary>
    Function GetAllStops(ByRef SasNames() As String, ByRef asProgIDs() As String) As Integer Implements IOTSignalWatch.GetAllStops

        ' A caller that sizes its loops by the Integer result rather than by UBound of either
        ' array stays consistent on the catch path: it runs 0 iterations, whatever arrays it
        ' passed in.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' tSettings is a ByRef structure, so COM marshals it in and out by value. A caller sees
    ''' changes only after the call returns.
    ''' </summary>
    Function GetAnalyzeSettings(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings) As Boolean Implements IOTSignalWatch.GetAnalyzeSettings

        ' The Boolean result, False on the catch path, is the caller's only indication of whether
        ' tSettings holds new data, because the structure comes back in either case.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' oNotify is the callback object the caller supplies. Over Remoting it reaches this object as
    ''' a proxy unless it is itself serializable.
    ''' </summary>
    Function GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTDataNotify) As IOTRTData Implements IOTSignalWatch.GetDataReference

        ' The IOTRTData returned here is what FreeDataReference later takes together with the same
        ' oNotify. A caller that receives Nothing on the catch path has nothing to free.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' A COM caller can pass either notifee as Nothing, and nothing before the Try rejects that.
    ''' The result is Nothing on the catch path.
    ''' </summary>
    Function GetDataReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oNotify As IOTDataNotify, ByVal oNotifyTicks As IOTDataNotifyTicks) As IOTRTData Implements IOTSignalWatch.GetDataReferenceEx

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' This is a parameterized read-only property. COM and late-bound callers index it with both
    ''' sSymbol and sField, and the result is an Object, marshaled as a VARIANT.
    ''' </summary>
    Public ReadOnly Property GetField(ByVal sSymbol As String, ByVal sField As String) As Object Implements IOTSignalWatch.GetField

        Get

            ' Because the result is Object, a COM caller receives a VARIANT. On the catch path
            ' Nothing marshals as an empty VARIANT, which scripting clients see as Empty rather
            ' than Null.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' lNumLists and asLists are both ByRef outputs, so the count and the array can only disagree
    ''' if one of them is left unassigned.
    ''' </summary>
    Sub GetFLLists(ByVal bEnabledOnly As Boolean, ByRef lNumLists As Integer, ByRef asLists() As String) Implements IOTSignalWatch.GetFLLists

        ' bEnabledOnly matches the flag on FLListExists, so a name listed under one setting can be
        ' checked under the same setting there.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' GetFLQuery takes a list name, the same kind of value FLListExists checks. Its String result
    ''' is Nothing on the catch path.
    ''' </summary>
    Function GetFLQuery(ByVal sList As String) As String Implements IOTSignalWatch.GetFLQuery

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' GetGraph adds nGraphType and nTag to the six-part key shared with AddGraph. The IOTGraph it
    ''' returns is the type that AddGraph, ChangeGraph, DeleteGraph and SelectGraph take as oGraph.
    ''' </summary>
    Function GetGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nGraphType As enuGraphType, ByVal nTag As Integer) As IOTGraph Implements IOTSignalWatch.GetGraph

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' Unlike GetFLLists, the count nNumSymbols comes after the array here, so positional
    ''' late-bound callers must keep that order. On the catch path both outputs keep the caller's
    ''' values.
    ''' </summary>
    Sub GetListSymbols(ByVal sList As String, ByVal bFilter As Boolean, ByRef atSymbols() As ZenveLor.tSymbol, ByRef nNumSymbols As Integer) Implements IOTSignalWatch.GetListSymbols

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' On the catch path this returns the default Date, as do MakeTradeDate, NextTradeDate and
    ''' PrevTradeDate.
    ''' </summary>
    Function GetMarketDate(ByVal oTP As INSTradePeriodPC) As Date Implements IOTSignalWatch.GetMarketDate

        ' SetMarketDate and SetMarketDateMode are the related setters. None of the three members
        ' shares a field in this class.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' All nine parameters are ByRef outputs: four arrays for the long side, four for the short
    ''' side, and the flag bSecondList. On the catch path none of them is assigned.
    ''' </summary>
    Sub GetCurrentSignalsAndPatterns(ByRef atSymbolsLong() As tSymbol, ByRef anSignalsLong() As enuSignals, ByRef anPatternsLong() As enuPatternDirection, ByRef asStrategiesLong() As String, ByRef atSymbolsShort() As tSymbol, ByRef anSignalsShort() As enuSignals, ByRef anPatternsShort() As enuPatternDirection, ByRef asStrategiesShort() As String, ByRef bSecondList As Boolean) Implements IOTSignalWatch.GetCurrentSignalsAndPatterns

        ' With nine ByRef parameters, a Remoting call copies all eight arrays out to this domain
        ' and back again. Passing Nothing rather than filled arrays keeps the outbound trip small.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' SetParameters takes the same CSFData type, so an object read here can be handed back there.
    ''' The result is Nothing on the catch path.
    ''' </summary>
    Function GetParameterList() As CSFData Implements IOTSignalWatch.GetParameterList

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' The report is selected by sStrategy, the same kind of name that SaveStrategy and the
    ''' Strategy property use. The result is Nothing on the catch path.
    ''' </summary>
    Function GetPerformanceDetailReport(ByVal sStrategy As String) As CSFData Implements IOTSignalWatch.GetPerformanceDetailReport

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' The String array is returned by value. On the catch path it is Nothing, not a zero-length
    ''' array, so a For Each over the result would throw NullReferenceException.
    ''' </summary>
    Function GetProfileEnabledStrategies(ByVal sProfile As String) As String() Implements IOTSignalWatch.GetProfileEnabledStrategies

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' GetProfileLists has the same shape as GetProfileEnabledStrategies. Test the result with Is
    ''' Nothing before calling UBound, which fails on Nothing.
    ''' </summary>
    Function GetProfileLists(ByVal sProfile As String) As String() Implements IOTSignalWatch.GetProfileLists

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' anCompression is an Integer array here, while most other members take compression as a
    ''' single Short value.
    ''' </summary>
    Function GetProfileTimeframes(ByVal sProfile As String, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Integer, ByRef abAnalysis() As Boolean) As Integer Implements IOTSignalWatch.GetProfileTimeframes

        ' The three arrays are ByRef, and the Integer result is 0 on the catch path. An
        ' anCompression value above 32767 cannot be passed to a member whose nCompression is
        ' Short; CShort would raise OverflowException.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' nFieldID is typed enuField, but as with any VB enum parameter an undeclared number passes
    ''' straight through. The String result is Nothing on the catch path.
    ''' </summary>
    Function GetRTField(ByVal sSymbol As String, ByVal nFieldID As enuField) As String Implements IOTSignalWatch.GetRTField

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' aoOrders is a ByRef array of CEquityOrder objects, and the count is returned separately as
    ''' the result. Over Remoting, each element crosses as a copy or as a proxy depending on how
    ''' that class is marshaled.
    ''' </summary>
    Function GetSimulationOrdersFromPortfolio(ByVal sAccountName As String, ByRef aoOrders() As ZenveLor.CEquityOrder) As Integer Implements IOTSignalWatch.GetSimulationOrdersFromPortfolio

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' GetSymbol takes only symbol and country, a shorter key than the four-part one GetSymbolInfo
    ''' uses. The INSSymbol result is Nothing on the catch path.
    ''' </summary>
    Function GetSymbol(ByVal sSymbol As String, ByVal sCountry As String) As ZenveLor.INSSymbol Implements IOTSignalWatch.GetSymbol

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' tSymbolInfo is a ByRef structure filled in place, where GetSymbol returns an object instead.
    ''' The Boolean result, False on the catch path, tells the caller whether to trust tSymbolInfo.
    ''' </summary>
    Function GetSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByRef tSymbolInfo As TypeSymbolInfo) As Boolean Implements IOTSignalWatch.GetSymbolInfo

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' ImportList takes a profile name and a list name. Its Boolean result is False on the catch
    ''' path.
    ''' </summary>
    Function ImportList(ByVal sProfile As String, ByVal sListName As String) As Boolean Implements IOTSignalWatch.ImportList

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' ImportMySymbols takes only the profile name, unlike ImportList. Its result is False whenever
    ''' the catch path runs.
    ''' </summary>
    Function ImportMySymbols(ByVal sProfile As String) As Boolean Implements IOTSignalWatch.ImportMySymbols

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' IndicatorLib is a parameterless Function rather than a property, so late-bound callers
    ''' invoke it as a method. The INSIndicatorLib result is Nothing on the catch path.
    ''' </summary>
    Function IndicatorLib() As ZenveLor.INSIndicatorLib Implements IOTSignalWatch.IndicatorLib

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' This property takes three index arguments in both Get and Set. A COM caller assigning a
    ''' value must supply sFile, sSection and sItem as well.
    ''' </summary>
    Public Property IniFile(ByVal sFile As String, ByVal sSection As String, ByVal sItem As String) As String Implements IOTSignalWatch.IniFile

        Get

            ' sFile, sSection and sItem together form the index. A read that takes the catch path
            ' returns Nothing for that combination.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As String)

        End Set

    End Property

    ''' <summary>
    ''' A caller polling this getter gets False on the catch path, the same value as an ordinary
    ''' False reading.
    ''' </summary>
    Public ReadOnly Property Initialized() As Boolean Implements IOTSignalWatch.Initialized

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' InList takes five parts: the list name plus the four-part symbol key. Its result is False on
    ''' the catch path.
    ''' </summary>
    Function InList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IOTSignalWatch.InList

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' IsCharted takes the six-part key that AddGraph uses, without the graph. On the catch path
    ''' its False result cannot be told apart from an ordinary False answer.
    ''' </summary>
    Function IsCharted(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTSignalWatch.IsCharted

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' This is a parameterized read-only Date property. Late-bound callers pass sSymbol,
    ''' nPeriodicity and nCompression as index arguments.
    ''' </summary>
    Public ReadOnly Property LastDPDate(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date Implements IOTSignalWatch.LastDPDate

        Get

            ' Each index combination is a separate property call. Reading LastDPDate for several
            ' symbols crosses the COM or Remoting boundary once per symbol.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property


    ''' <summary>
    ''' anPeriodicities and anCompressions are ByRef arrays, and the Integer result is returned
    ''' separately from them.
    ''' </summary>
    Function LoadedPCs(ByRef anPeriodicities() As enuPeriodicity, ByRef anCompressions() As Short) As Integer Implements IOTSignalWatch.LoadedPCs

        ' anCompressions is a Short array here, while GetProfileTimeframes returns anCompression
        ' as Integer. Copying values from here to there widens safely; the other direction needs a
        ' range check.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' oWindow is ByRef, so the callee may replace the caller's IWindowInfo reference rather than
    ''' only fill it in. MainWindowDetails has the same shape.
    ''' </summary>
    Sub MainChartDetails(ByRef oWindow As IWindowInfo) Implements IOTSignalWatch.MainChartDetails

        ' Because oWindow is ByRef, a COM caller supplies a variable holding an interface pointer,
        ' possibly null, and may receive a different pointer back in it.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' MainHandle returns a 32-bit Integer, 0 on the catch path. Because it is a Function,
    ''' late-bound callers invoke it as a method, not as a property.
    ''' </summary>
    Function MainHandle() As Integer Implements IOTSignalWatch.MainHandle

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' On the catch path oWindow comes back holding whatever reference the caller passed in.
    ''' </summary>
    Sub MainWindowDetails(ByRef oWindow As IWindowInfo) Implements IOTSignalWatch.MainWindowDetails

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' On the catch path the result is the default Date, not dDate. A caller cannot assume the
    ''' input is echoed back.
    ''' </summary>
    Function MakeTradeDate(ByVal dDate As Date) As Date Implements IOTSignalWatch.MakeTradeDate

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' Mode is an enuMode property whose getter returns 0 converted to enuMode on the catch path,
    ''' whether or not 0 is a declared member of that enum.
    ''' </summary>
    Public Property Mode() As enuMode Implements IOTSignalWatch.Mode

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As enuMode)

        End Set

    End Property


    ''' <summary>
    ''' NewLabProfileName is a read-only String getter that yields Nothing on the catch path.
    ''' </summary>
    Public ReadOnly Property NewLabProfileName() As String Implements IOTSignalWatch.NewLabProfileName

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' NextTradeDate pairs with PrevTradeDate, and both return the default Date on the catch path.
    ''' A loop stepping forward with NextTradeDate would therefore jump back to that default after a
    ''' logged failure.
    ''' </summary>
    Function NextTradeDate(ByVal dDate As Date) As Date Implements IOTSignalWatch.NextTradeDate

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' NotificationsAlert takes one Boolean switch, bEnable. This class keeps no copy of it, so the
    ''' current setting cannot be read back through this class.
    ''' </summary>
    Sub NotificationsAlert(ByVal bEnable As Boolean) Implements IOTSignalWatch.NotificationsAlert

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This has the same catch-path rule as the other Boolean functions: a logged native failure
    ''' returns False, just like a refused open.
    ''' </summary>
    Function OpenProfile(ByVal sProfileName As String, ByVal bBypassQueue As Boolean, ByVal bSupressWarnings As Boolean) As Boolean Implements IOTSignalWatch.OpenProfile

        ' Named-argument callers must spell the parameter bSupressWarnings exactly as declared,
        ' because VB matches named arguments by the parameter name.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' PerformDalrizaSubCheck takes no arguments and returns no result. The caller learns nothing
    ''' back except through an exception that FilterNativeException declines.
    ''' </summary>
    Sub PerformDalrizaSubCheck() Implements IOTSignalWatch.PerformDalrizaSubCheck

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' The getter returns 0 converted to enuPeriodicity on the catch path. PeriodicityCompression
    ''' takes this kind of value together with a compression.
    ''' </summary>
    Public ReadOnly Property Periodicity() As enuPeriodicity Implements IOTSignalWatch.Periodicity

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property

    ''' <summary>
    ''' PeriodicityCompression takes periodicity and compression in one call, while reading them
    ''' back needs two separate getters, Periodicity and Compression.
    ''' </summary>
    Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTSignalWatch.PeriodicityCompression

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' PrevTradeDate mirrors NextTradeDate in signature, and both return the default Date on the
    ''' catch path.
    ''' </summary>
    Function PrevTradeDate(ByVal dDate As Date) As Date Implements IOTSignalWatch.PrevTradeDate

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' The result is False on the catch path. A caller that checks this before calling
    ''' CancelProcess would skip the cancel after a logged failure.
    ''' </summary>
    Function ProcessIsCancellable() As Boolean Implements IOTSignalWatch.ProcessIsCancellable

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' ProfileDate is a read-only Date that returns the default Date on the catch path, as
    ''' ChartDate's getter does.
    ''' </summary>
    Public ReadOnly Property ProfileDate() As Date Implements IOTSignalWatch.ProfileDate

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property


    ''' <summary>
    ''' ProfileName is a read-only String, Nothing on the catch path. OpenProfile takes a profile
    ''' name as sProfileName.
    ''' </summary>
    Public ReadOnly Property ProfileName() As String Implements IOTSignalWatch.ProfileName

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

    End Property


    ''' <summary>
    ''' RefreshBrokerList takes no arguments. SetBroker is the member that takes a broker name as a
    ''' String.
    ''' </summary>
    Sub RefreshBrokerList() Implements IOTSignalWatch.RefreshBrokerList

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' RefreshChart takes the four-part symbol key without periodicity or compression, both of
    ''' which IsCharted does take.
    ''' </summary>
    Sub RefreshChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IOTSignalWatch.RefreshChart

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' RefreshCharts takes no arguments, unlike RefreshChart, which takes a symbol key.
    ''' </summary>
    Sub RefreshCharts() Implements IOTSignalWatch.RefreshCharts

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' RefreshList takes sListID where other list members take a list name. Its result is False on
    ''' the catch path.
    ''' </summary>
    Function RefreshList(ByVal sListID As String) As Boolean Implements IOTSignalWatch.RefreshList

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' RefreshRowFL takes sSymbol alone. As a Sub, it reports nothing about whether the symbol was
    ''' found.
    ''' </summary>
    Sub RefreshRowFL(ByVal sSymbol As String) Implements IOTSignalWatch.RefreshRowFL

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' RemoveAllSymbols takes no arguments and returns nothing, so there is no per-symbol outcome
    ''' for the caller to inspect.
    ''' </summary>
    Sub RemoveAllSymbols() Implements IOTSignalWatch.RemoveAllSymbols

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' lFulcrumID is an Integer, while SubscribeFulcrumNotification hands back a String handle, a
    ''' different kind of value.
    ''' </summary>
    Sub RemoveFulcrum(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lFulcrumID As Integer) Implements IOTSignalWatch.RemoveFulcrum

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' bRemoveChart is an extra flag that EnableTrendlineAlert does not take. Alert IDs are Integer
    ''' in both members.
    ''' </summary>
    Sub RemoveTrendlineAlert(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal lAlertID As Integer, ByVal bRemoveChart As Boolean) Implements IOTSignalWatch.RemoveTrendlineAlert

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' ResetOpenPositions takes no inputs and returns Boolean. Through a Remoting proxy the caller
    ''' waits for it synchronously, as for any other call here.
    ''' </summary>
    Function ResetOpenPositions() As Boolean Implements IOTSignalWatch.ResetOpenPositions

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' This takes four enuCheckState values from IOTSignalWatch alongside a ByRef profile array. It
    ''' is reachable only through the class interface because it has no Implements clause.
    ''' </summary>
    Sub RunAutoMode(ByVal nNumProfiles As Integer, ByRef asProfiles() As String, ByVal nCollectData As IOTSignalWatch.enuCheckState, ByVal nUpdatePortfolio As IOTSignalWatch.enuCheckState, ByVal nAnalyze As IOTSignalWatch.enuCheckState, ByVal nOptionAsNeeded As IOTSignalWatch.enuCheckState) Implements IOTSignalWatch.RunAutoMode

        ' The four enuCheckState switches are nested in IOTSignalWatch, so callers qualify them as
        ' IOTSignalWatch.enuCheckState. asProfiles is ByRef, as in the FL filter members.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' SaveChart names the chart by page, symbol, periodicity and compression, the same four
    ''' leading values AddChart takes, and adds sPath.
    ''' </summary>
    Sub SaveChart(ByVal sPageName As String, ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sPath As String) Implements IOTSignalWatch.SaveChart

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' SaveStrategy takes a strategy name, the same kind of value the Strategy property and
    ''' GetPerformanceDetailReport's sStrategy use.
    ''' </summary>
    Sub SaveStrategy(ByVal sStrategy As String) Implements IOTSignalWatch.SaveStrategy

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' SelectGraph is the fourth graph member with the seven-argument signature. Its result is
    ''' False on the catch path.
    ''' </summary>
    Function SelectGraph(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGraph As IOTGraph) As Boolean Implements IOTSignalWatch.SelectGraph

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' All eight arguments are ByVal, so nothing is written back. The Boolean result is the only
    ''' outcome, and it is False on the catch path.
    ''' </summary>
    Function SendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean) As Boolean Implements IOTSignalWatch.SendEmail

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function


    ''' <summary>
    ''' SetBroker is a Sub taking one name. With no result, a COM caller can confirm the change only
    ''' through a later call.
    ''' </summary>
    Sub SetBroker(ByVal sBroker As String) Implements IOTSignalWatch.SetBroker

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' SetEliteTraderConnection takes the same bConnected flag type as EliteConnectionUpdate. This
    ''' class holds no field that either of them writes.
    ''' </summary>
    Sub SetEliteTraderConnection(ByVal bConnected As Boolean) Implements IOTSignalWatch.SetEliteTraderConnection

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' sUserName and sPassword arrive as plain String arguments and are not part of the logged
    ''' text. LogError receives only ex, Err, the stack trace and sError.
    ''' </summary>
    Sub SetDataService(ByVal sServiceID As String, ByVal sUserName As String, ByVal sPassword As String, ByVal bEndOfDay As Boolean, ByVal bIntraday As Boolean, ByVal bRealtime As Boolean, ByVal nTab As Short) Implements IOTSignalWatch.SetDataService

        ' bEndOfDay, bIntraday and bRealtime are independent Booleans, so any of the eight
        ' combinations can be passed. nTab is a Short.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Both arguments use IOTSignalWatch.enuCheckState, the same type RunAutoMode uses for its
    ''' switches.
    ''' </summary>
    Sub SetDataSettings(ByVal nOnDemand As IOTSignalWatch.enuCheckState, ByVal nAllowIntraday As IOTSignalWatch.enuCheckState) Implements IOTSignalWatch.SetDataSettings

        ' Like any VB enum parameter, each switch accepts an undeclared enuCheckState number
        ' without complaint.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' nValue is an Integer: in VB.NET that is 32 bits, the size of COM's long and the VB6 Long, so
    ''' a COM caller's 32-bit value maps straight onto it.
    ''' </summary>
    Function SetFieldLong(ByVal sSymbol As String, ByVal sCountry As String, ByVal sField As String, ByVal nValue As Integer) As Boolean Implements IOTSignalWatch.SetFieldLong

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' SetMarketDate takes a Date. SetMarketDateMode and GetMarketDate are the related members, and
    ''' none of them shares a field here.
    ''' </summary>
    Sub SetMarketDate(ByVal dMarketDate As Date) Implements IOTSignalWatch.SetMarketDate

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' bFixed is a plain Boolean. As a Sub, SetMarketDateMode returns nothing to the caller.
    ''' </summary>
    Sub SetMarketDateMode(ByVal bFixed As Boolean) Implements IOTSignalWatch.SetMarketDateMode

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' oData has the CSFData type that GetParameterList returns, and it may arrive as Nothing from
    ''' COM.
    ''' </summary>
    Sub SetParameters(ByVal oData As CSFData) Implements IOTSignalWatch.SetParameters

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' lWidth and lHeight are Integer, so sizes beyond AddChart's Short limit of 32767 can be
    ''' passed here. fFontSize is a Single.
    ''' </summary>
    Sub SetupChart(ByVal sFont As String, ByVal fFontSize As Single, ByVal nChartType As enuChartType, ByVal nColorScheme As enuChartColorScheme, ByVal lWidth As Integer, ByVal lHeight As Integer) Implements IOTSignalWatch.SetupChart

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' Strategy is a String property. Its Get returns Nothing on the catch path, and its Set
    ''' accessor is not wrapped.
    ''' </summary>
    Public Property Strategy() As String Implements IOTSignalWatch.Strategy

        Get

            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get

        Set(ByVal Value As String)

        End Set

    End Property

    ''' <summary>
    ''' sHandle is ByRef, so a value assigned here reaches the caller. UnSubscribeAlertNotification
    ''' takes a String named sName rather than sHandle.
    ''' </summary>
    Sub SubscribeAlertNotification(ByVal oNotifee As IAlertNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeAlertNotification

        ' On the catch path sHandle comes back holding the caller's input value. A caller can
        ' compare it with what it passed in to see whether a handle was written.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This has the same ByRef sHandle output. UnSubscribeAnalyzeNotification takes sHandle.
    ''' </summary>
    Sub SubscribeAnalyzeNotification(ByVal oNotifee As INSAnalyzeNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeAnalyzeNotification

        ' Over Remoting, a notifee that is itself a MarshalByRefObject is reached through a proxy,
        ' so callbacks into it cross back into the caller's domain.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' The handle returned ByRef here is the kind of value UnSubscribeBrokerNotification takes as
    ''' sHandle.
    ''' </summary>
    Sub SubscribeBrokerNotification(ByVal oNotifee As IBrokerEventsNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeBrokerNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' UnSubscribeFulcrumNotification takes sName, as the alert pair does, rather than sHandle.
    ''' </summary>
    Sub SubscribeFulcrumNotification(ByVal oNotifee As IFulcrumNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeFulcrumNotification

        ' Like the other Subscribe members, this is a Sub, and the ByRef sHandle is its only
        ' output.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' The notifee type is qualified with ZenveLor here. The handle comes back ByRef and is what
    ''' UnSubscribeOrderNotification takes.
    ''' </summary>
    Sub SubscribeOrderNotification(ByVal oNotifee As ZenveLor.IOrderEventsNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribeOrderNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This has the same shape as SubscribeOrderNotification, with a ZenveLor.IPositionEventsNotify
    ''' notifee. Its handle goes to UnSubscribePositionNotification.
    ''' </summary>
    Sub SubscribePositionNotification(ByVal oNotifee As ZenveLor.IPositionEventsNotify, ByRef sHandle As String) Implements IOTSignalWatch.SubscribePositionNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' SymbolExists takes sSymbol alone. On the catch path it returns False, the same value as for
    ''' a missing symbol.
    ''' </summary>
    Function SymbolExists(ByVal sSymbol As String) As Boolean Implements IOTSignalWatch.SymbolExists

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' TimeZoneMgr is a Function returning ZenveLor.INSTimeZoneMgr, so late-bound callers invoke it
    ''' as a call rather than as a property. It returns Nothing on the catch path.
    ''' </summary>
    Function TimeZoneMgr() As ZenveLor.INSTimeZoneMgr Implements IOTSignalWatch.TimeZoneMgr

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' The parameter is named sName, so named-argument callers must use that name here, not
    ''' sHandle.
    ''' </summary>
    Sub UnSubscribeAlertNotification(ByVal sName As String) Implements IOTSignalWatch.UnSubscribeAlertNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' On the catch path the caller gets a normal return, so an unsubscribe that failed and was
    ''' logged looks the same as one that succeeded.
    ''' </summary>
    Sub UnSubscribeAnalyzeNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribeAnalyzeNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' UnSubscribeBrokerNotification is linked to SubscribeBrokerNotification through the handle
    ''' string. As a Sub, it sends no confirmation back.
    ''' </summary>
    Sub UnSubscribeBrokerNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribeBrokerNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This member names its parameter sName, as UnSubscribeAlertNotification does.
    ''' </summary>
    Sub UnSubscribeFulcrumNotification(ByVal sName As String) Implements IOTSignalWatch.UnSubscribeFulcrumNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' The handle is ByVal here, so this member cannot change the caller's variable.
    ''' </summary>
    Sub UnSubscribeOrderNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribeOrderNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' This has the same ByVal handle shape as UnSubscribeOrderNotification.
    ''' </summary>
    Sub UnSubscribePositionNotification(ByVal sHandle As String) Implements IOTSignalWatch.UnSubscribePositionNotification

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub


    ''' <summary>
    ''' This is Private but implements an interface member. It can be called only through an
    ''' IOTSignalWatch reference, not by name on the class, and it has no logging wrapper.
    ''' </summary>
    Private Sub SwitchSessionsView(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) Implements IOTSignalWatch.SwitchSessionsView

    End Sub

    ''' <summary>
    ''' Version is a Short and is exposed through IOTSignalWatch.
    ''' </summary>
    Public ReadOnly Property Version() As Short Implements IOTSignalWatch.Version
        Get

            ' The getter returns 0 on the catch path. A caller comparing Version against a
            ' positive minimum will therefore see it as below that minimum.
            Dim sError As String = String.Empty

            Try

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' VB names are case-insensitive, so GetWebIniFile satisfies IOTSignalWatch.GetWebINIFile.
    ''' </summary>
    Sub GetWebIniFile(ByVal bForce As Boolean) Implements IOTSignalWatch.GetWebINIFile

        ' bForce is the only argument. As a Sub, GetWebIniFile does not report its outcome to the
        ' caller.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Five of the seven parameters are ByRef outputs. On the catch path they return whatever the
    ''' caller passed in, and the function returns False.
    ''' </summary>
    Function GetMyCDKeys(ByVal sDalrizaID As String, ByVal sPassword As String, ByRef bAnyNewKey As Boolean, ByRef sName As String, ByRef lCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String) As Boolean Implements IOTSignalWatch.GetMyCDKeys

        ' sPassword comes in ByVal and sDalrizaPW goes out ByRef. Neither is part of the text
        ' passed to LogError below.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

    ''' <summary>
    ''' bNewKey is a ByRef output that keeps the caller's value on the catch path. The function then
    ''' returns False.
    ''' </summary>
    Function ProcessKey(ByVal sKey As String, ByRef bNewKey As Boolean) As Boolean Implements IOTSignalWatch.ProcessKey

        ' sKey is ByVal, so nothing this member does can change the caller's key string. Only
        ' bNewKey and the Boolean result flow back.
        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Function

End Class
