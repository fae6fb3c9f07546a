' Loads trade scope definitions from the .otd files in the TradeScope folder under the application
' path into a list keyed by name, and serves forecast results for them, caching each result per
' symbol and date. Initialize must run first to register this instance in goTradeScopeMgr and keep
' the data provider manager. GetResults, DisplayTradeScope and the dialog's OnInitializeAnalysis
' event each load the list lazily, gated by mbInitialized. GetResults reuses a cached
' CTradeScopeResult when its scope, symbol flag, build date and daily bar date all match.
' Otherwise it asks the CTradeScope to compute a result and stores it.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtilityMain
''' <summary>
''' The first GUID is the COM class ID and the second the interface ID, so COM clients can create
''' and call this class; changing either gives it a different COM identity.
''' </summary>
<ComClass("4E339DFE-24C4-4CC7-BB0B-257E0A0F8058", "AF784195-1164-4200-8D6E-E1B0F37E6B38")> _
Public Class CTradeScopeManager
	
	
    ''' <summary>
    ''' Appended directly to AppPath, so the leading and trailing backslashes are part of the folder
    ''' path, giving AppPath\TradeScope\.
    ''' </summary>
    Public Const TSDIR As String = "\TradeScope\"
    Public Const TS_NONE As String = "None"

    ''' <summary>
    ''' Trade scopes keyed by Name; stays Nothing until InitializeAnalysis finds the folder, and
    ''' every successful load replaces it with a new list.
    ''' </summary>
    Private mcolTradeScope As SortedList '.DefaultProperty = .Item
    Private WithEvents moFrmTradeScopeMgr As frmTradeScopeManager
    Private mcolTimeFrames As SortedList
    ''' <summary>
    ''' Result cache keyed by the symbol alone for the current bar (nRec below 0), or by symbol, ';'
    ''' and the bar date, e.g. "ABC;" followed by CStr of the date.
    ''' </summary>
    Private mcolTradeScopeResults As SortedList
    ''' <summary>
    ''' True once InitializeAnalysis has loaded every .otd file; each lazy load checks it first.
    ''' </summary>
    Private mbInitialized As Boolean

    'TradeScope interface classes
    Public moDPMgr As ZenveLor.IOTDPMgr

    ''' <summary>
    ''' Loads the list only if it is not already loaded; because of the When filter, the handler
    ''' runs only when FilterNativeException returns True.
    ''' </summary>
    Private Sub moFrmTradeScopeMgr_OnInitializeAnalysis() Handles moFrmTradeScopeMgr.OnInitializeAnalysis

        Dim sError As String = String.Empty

        Try

            If mbInitialized Then Exit Sub

            InitializeAnalysis()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Stores this instance in the global goTradeScopeMgr and keeps oDPMgr in moDPMgr; returns True
    ''' once both are set, and the default False if an exception is caught and logged.
    ''' </summary>
    Public Function Initialize(ByVal oDPMgr As ZenveLor.IOTDPMgr) As Boolean
'******************************************************************************
'Description:   Initialize Trade Scope Manager
'Parameters:    oDPMgr - data provider manager
'Returns:       True if call was successful
'Modification history:
'
' Date      By      Reason
'******************************************************************************
        Dim sError As String = String.Empty

        Try

            goTradeScopeMgr = Me
            moDPMgr = oDPMgr

            Initialize = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    Public Sub InitializeAnalysis()
'******************************************************************************
'Description:   Initialize analysis object list
'Parameters:    None
'Returns:       None
'Modification history:
'
' Date      By      Reason
'******************************************************************************
        Dim sError As String = String.Empty

        Try
            Dim sCurDir As String
            Dim sTradeScope() As String
            Dim n As Integer
            Dim oTradeScope As CTradeScope

            sCurDir = AppPath & TSDIR
            ' Without the folder the method returns early and leaves the list and mbInitialized as
            ' they were, so GetResults returns False while nothing is loaded and retries on its
            ' next call.
            If Not System.IO.Directory.Exists(sCurDir) Then
                Exit Sub
            End If

            sTradeScope = System.IO.Directory.GetFiles(sCurDir, "*.otd")

            ' A fresh list on every load, which drops any scopes added earlier through
            ' AddTradeScope.
            mcolTradeScope = New SortedList

            If Not sTradeScope Is Nothing Then
                For n = 0 To sTradeScope.Length - 1

                    ' Each scope takes its name from the file name without the .otd extension,
                    ' e.g. Momentum.otd gives Momentum, and is initialized before being keyed by
                    ' that name.
                    oTradeScope = New CTradeScope(System.IO.Path.GetFileNameWithoutExtension(sTradeScope(n)), "", False)
                    oTradeScope.Initialize(True)
                    mcolTradeScope.Add(oTradeScope.Name, oTradeScope)

                Next n
            End If

            ' Set only after every file has loaded; an exception caught mid-loop leaves the flag
            ' False, so the next caller reloads.
            mbInitialized = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    Public Sub AddTradeScope(ByVal oTradeScope As CTradeScope)
'******************************************************************************
'Description:   Add TradeScope to list
'Parameters:    oTradeScope - trade scope to add
'Returns:       None
'Modification history:
'
' Date      By      Reason
'******************************************************************************
        Dim sError As String = String.Empty

        Try

            ' Ignored until InitializeAnalysis has created the list.
            If mcolTradeScope Is Nothing Then
                Exit Sub
            End If

            ' A scope whose name is already present is ignored rather than replaced.
            If mcolTradeScope.ContainsKey(oTradeScope.Name) Then
                Exit Sub
            End If

            ' The list keeps a new instance built from the name and initialized like a loaded
            ' scope, not the passed object itself.
            Dim oCopy As CTradeScope = New CTradeScope(oTradeScope.Name, "", False)
            oCopy.Initialize(True)

            mcolTradeScope.Add(oCopy.Name, oCopy)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    Public Function GetResults(ByVal oDP As ZenveLor.COTDPBase, ByVal sScope As String, ByVal bSymbol As Boolean, ByVal nRec As Integer, ByRef oResult As CTradeScopeResult) As Boolean
'******************************************************************************
'Description:   Get user defined results
'Parameters:    ParamName - Desc
'Returns:       True if call was successful
'Modification history:
'
' Date      By      Reason
'******************************************************************************
        Dim fSuccess As Boolean
        Dim oScope As CTradeScope
        Dim n As Integer
        Dim fFound As Boolean
        Dim nLocalRecNum As Integer
        Dim sKey As String
        Dim oSourceDP As ZenveLor.CNSDPBase
        Dim sError As String = String.Empty

        Try

            ' If the lazy load leaves the list unset or the folder holds no .otd files, the checks
            ' below return False.
            If Not mbInitialized Then
                InitializeAnalysis()
            End If

            If mcolTradeScope Is Nothing Then
                GetResults = False
                Exit Function
            ElseIf mcolTradeScope.Count <= 0 Then
                GetResults = False
                Exit Function
            End If
            ' Only time-based periods are served; any other period returns False.
            If Not oDP.Period.TimeBased Then
                GetResults = False
                Exit Function
            End If

            ' Finds the scope by comparing names in index order; when none matches, oScope still
            ' holds the last entry, so fFound decides.
            For n = 0 To mcolTradeScope.Count - 1
                oScope = CType(mcolTradeScope.GetByIndex(n), CTradeScope)

                If oScope.Name = sScope Then
                    fFound = True
                    Exit For
                End If

            Next n

            If Not fFound Then
                GetResults = False
                Exit Function
            End If

            sKey = oDP.Symbol
            ' nRec below 0 stands for the current bar and keys the cache by symbol only.
            If nRec >= 0 Then
                sKey = sKey & ";" & CStr(oDP.Date(nRec))
            End If

            If mcolTradeScopeResults.Contains(sKey) Then
                oResult = CType(mcolTradeScopeResults.Item(sKey), CTradeScopeResult)

                ' The cached result is checked against daily bars, so a daily compression-1 source
                ' is used as is and any other periodicity is asked for its daily view.
                If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily And oDP.Compression = 1 Then
                    oSourceDP = oDP
                Else
                    oSourceDP = oDP.GetDP(ZenveLor.enuDPConfirmation.enuDPConfirmationTimeFrame, ZenveLor.enuPeriodicity.enuPeriodDaily, 1)
                End If

                ' Maps the requested bar to the daily record by date; for the current bar, real
                ' and auto mode look up the record for OT_Now, and other modes use the last
                ' record, e.g. NumRec 250 gives 249.
                If nRec >= 0 Then
                    If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily And oDP.Compression = 1 Then
                        nLocalRecNum = nRec
                    Else
                        nLocalRecNum = oSourceDP.FindRecordByDate(oDP.Date(nRec))
                    End If
                Else
                    If goGlobals.Mode = ZenveLor.enuMode.REAL_MODE Or goGlobals.Mode = ZenveLor.enuMode.AUTO_MODE Then
                        nLocalRecNum = oSourceDP.FindRecordByDate(goGlobals.OT_Now)
                    Else
                        nLocalRecNum = oSourceDP.NumRec - 1
                    End If
                End If

                ' A negative index means no daily record was found, so neither the cache nor a
                ' recompute is tried.
                If nLocalRecNum < 0 Then
                    GetResults = False
                    Exit Function

                End If

                ' A match on scope, symbol flag, the scope's current DateBuilt and the daily bar
                ' date keeps the cached result; a scope with a different DateBuilt forces a
                ' recompute.
                If oResult.CompareTo(sScope, bSymbol, oSourceDP.Date(nLocalRecNum), oScope.DateBuilt) = 0 Then
                    GetResults = True
                    Exit Function
                End If

            End If

            ' A recomputed result replaces any cached entry under the same key; a failed
            ' computation leaves the old entry and returns False.
            fSuccess = oScope.GetResults(oDP, bSymbol, nRec, oResult)
            If fSuccess Then
                If mcolTradeScopeResults.Contains(sKey) Then
                    mcolTradeScopeResults.Remove(sKey)
                End If
                mcolTradeScopeResults.Add(sKey, oResult)
            End If

            GetResults = fSuccess

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    Public Sub Dispose()
'**************************************************************************
'Description: Dispose of all objects
'Returns:     Nothing
'Modification history:
'
' Date      By      Reason
'**************************************************************************
        Dim sError As String = String.Empty

        Try

            ' A second call finds Nothing and does nothing.
            If Not moFrmTradeScopeMgr Is Nothing Then
                moFrmTradeScopeMgr.Dispose()
                moFrmTradeScopeMgr = Nothing
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Sub DisplayTradeScope()
'************************************************************************************
'Description:  Display the Trade Scope Manager window
'
'Parameters:   None
'
'Returns:      None
'
'Modification history:
'
' Date      By      Reason
'************************************************************************************
        Dim sError As String = String.Empty

        Try

            If Not mbInitialized Then
                InitializeAnalysis()
            End If

            ' Any previous dialog is disposed before a new one is built.
            If Not moFrmTradeScopeMgr Is Nothing Then
                moFrmTradeScopeMgr.Dispose()
            End If
            moFrmTradeScopeMgr = New frmTradeScopeManager
            moFrmTradeScopeMgr.Initialize()

            ' Cleared after the form is initialized, so the next GetResults or
            ' OnInitializeAnalysis rebuilds the list from the .otd files.
            mbInitialized = False

            ' ShowDialog is modal, so this call returns only after the user closes the window.
            moFrmTradeScopeMgr.ShowDialog()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

End Class
