' Keeps the engine's collection of loaded strategies and raises events as strategies come and go.
' Local strategies live in one SortedList keyed by the full .ots path, each holding a
' CStrategyMain. Server strategies live in a second list keyed by name. Whether a strategy is
' enabled is stored as a True/False entry in the "Strategies" section of goProfileIni, which
' EnableStrategy, DisableStrategy, DisableAllStrategies and RemoveStrategy write and
' IsStrategyEnabled reads. Each public member wraps its body in a Try whose Catch runs only when
' FilterNativeException returns True; it then logs through LogError and the member returns its
' type's default (Nothing, 0 or False), and any other exception reaches the caller.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110
Imports ZenveLor.modOTGlobals
Imports ZenveLor.modOTEnums
Imports ZenveLor.modOTFunctions
Imports ZenveLor.modOTError
Imports VTVBA110.CIDE
Imports VTGraphs110.CGraphsMgr
Imports VelnoMex.CIni
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modDebug
Imports VelnoMex.modAppUtils
Imports VBA = Microsoft.Vbe.Interop
Imports ZenveLor.modOTDBase
Imports ZenveLor.modFileAccess
Imports VTDataStoreAPI110.CResultsMgr

<ComClass("C327F394-1FC5-4C82-8E47-D239AC0B3EB7", "FD90153B-E5C7-422F-8E4A-953CB983396C")> _
Partial Public Class CStrategyManager
    Inherits ZenveLor.CStrategyBlockBase
    Implements VelnoMex.IStrategyManager

    ''' <summary>
    ''' StrategyAdded carries a CStrategyMain.UniqueID for local strategies but the plain name for
    ''' server strategies, so handlers receive either form through the same event.
    ''' </summary>
    Public Event StrategyAdded As StrategyAddedEventHandler
    Public Event StrategyRemoved As StrategyRemovedEventHandler
    Public Event BestStrategyChanged As BestStrategyChangedEventHandler

    Private mbBoostPriority As Boolean 'True if profile file not found at startup (use by trDat object)
    Private msProfilePath As String 'path to profile file used
    Private msProfileName As String 'file name with no path or extension

    Private moResultsMgr As CResultsMgr
    Private moResultsMgrDSS As CResultsMgr

    ''' <summary>
    ''' Local strategies keyed by full path, e.g. UserAppPath &amp; "\Strategies\Trend.ots", with
    ''' the CStrategyMain as value; Strategy(String) and DeleteStrategy rebuild this exact key from
    ''' a bare name, so every add must use the same path form or lookups by name will miss.
    ''' </summary>
    Private mcolStrategies As SortedList
    ''' <summary>
    ''' Server strategies keyed by name, with the same name string stored as the value, which is
    ''' what ServerStrategy returns by index.
    ''' </summary>
    Private mcolServerStrategies As SortedList
    Private mcolPeriods As SortedList
    Private moVote As CBlockVoting
    Private moRanking As CBlockSystemRanking
    Private moStops As CBlockStops
    Private mdChangedBackTest As Date 'changed date in broker reports module.
    ''' <summary>
    ''' Symbol array and its count; Reset empties both together.
    ''' </summary>
    Private matSymbols() As tSymbol
    Private mnNumSymbols As Integer
    Private Const INI_ITEM_DATE_TRAINING As String = "NeuralNetwork Training Date"
    Private Const INI_SECT_TODO As String = "To Do List"
    Private Const INI_ITEM_DATE_TEST_PERIOD As String = "Test Period Date"
    Private mbLoadingStrategies As Boolean
    Private mbExitOnReversingSignals As Boolean
    Private mbUseReinforcingSignals As Boolean
    Private msBadSystemNames As String
    Private mbValidateStrategySystemsCalled As Boolean


    ''' <summary>
    ''' Write-only; stores the full path and also the bare file name, e.g. "C:\Data\Default.ini"
    ''' gives msProfileName "Default".
    ''' </summary>
    Public WriteOnly Property ProfilePath() As String
        Set(ByVal Value As String)
            Dim sNativeInfo As String = String.Empty

            Try
                msProfilePath = Value
                msProfileName = System.IO.Path.GetFileNameWithoutExtension(Value)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Runs only for exceptions FilterNativeException accepted; the native details in
                ' sNativeInfo are appended to the stack trace in the log, and the setter then
                ' returns as if it had succeeded.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Set
    End Property

#Region " Public Methods "

    ''' <summary>
    ''' Forwards the cache reset to every loaded strategy and then to whichever of the two results
    ''' managers currently exist; server strategies have no object to reset.
    ''' </summary>
    Public Overrides Sub ResetCache()
        Dim sNativeInfo As String = String.Empty

        Try
            Dim obj As CStrategyMain
            For Each obj In mcolStrategies.Values
                obj.ResetCache()
            Next obj

            If Not moResultsMgr Is Nothing Then moResultsMgr.ResetCache()
            If Not moResultsMgrDSS Is Nothing Then moResultsMgrDSS.ResetCache()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Tears the manager down to empty: disposes every local strategy and both results managers,
    ''' then clears both lists and the symbol data; no StrategyRemoved events are raised and no
    ''' profile entries are touched.
    ''' </summary>
    Public Sub Reset() Implements IStrategyManager.Reset
        Dim sNativeInfo As String = String.Empty

        Try
            Dim obj As System.IDisposable
            Dim oDisposable As CStrategyMain
            For Each oDisposable In mcolStrategies.Values
                obj = oDisposable
                obj.Dispose()
            Next oDisposable
            If Not moResultsMgr Is Nothing Then
                moResultsMgr.Dispose()
                ' Setting the field to Nothing after Dispose keeps ResetCache and a second Reset
                ' from calling into a disposed manager.
                moResultsMgr = Nothing
            End If
            If Not moResultsMgrDSS Is Nothing Then
                moResultsMgrDSS.Dispose()
                moResultsMgrDSS = Nothing
            End If
            ' The list is cleared only after the loop, since removing entries while enumerating
            ' Values would break the For Each.
            mcolStrategies.Clear()
            mcolServerStrategies.Clear()
            mdSettingsDate = Nothing
            ' ReDim to -1 leaves a zero-length array rather than Nothing, so later code can take
            ' UBound without a null check.
            ReDim matSymbols(-1)
            mnNumSymbols = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    'adds the passed strategy to the collection
    Public Function AddStrategy(ByVal sPath As String) As CStrategyMain
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oStrategy As CStrategyMain
            ' Convenience overload with no DAO database and no OleDb connection; if the
            ' three-argument version logs an exception it returns Nothing, and so does this one.
            oStrategy = AddStrategy(sPath, Nothing, Nothing)
            AddStrategy = oStrategy
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' The path is the collection key; a second add with the same path throws and, if the filter
    ''' takes that exception, the caller gets Nothing and no event is raised.
    ''' </summary>
    Public Function AddStrategy(ByVal sPath As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection) As CStrategyMain
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oStrategy As New CStrategyMain
            If mcolStrategies.Contains(sPath) Then
                Throw New Exception("AddStrategy: duplicate strategy - " & sPath)
            Else
                ' The entry is stored before InitStrategy runs. If InitStrategy throws, the
                ' entry is taken out of the list again and StrategyAdded is not raised.
                mcolStrategies.Add(sPath, oStrategy)

                Try
                    InitStrategy(oStrategy, sPath, oDB, oADOConn)
                Catch
                    mcolStrategies.Remove(sPath)
                    Throw
                End Try
                ' The event carries UniqueID, which InitStrategy has set up by this point, not the
                ' path key.
                RaiseEvent StrategyAdded(oStrategy.UniqueID)
            End If

            AddStrategy = oStrategy
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    'add Server strategy - created from another source
    Private Sub AddServerStrategy(ByVal sStrategyName As String)
        ' Unlike the public methods this one has no Try, so a duplicate name throws straight to
        ' the caller.
        If mcolServerStrategies.Contains(sStrategyName) Then
            Throw New Exception("AddServerStrategy: duplicate strategy - " & sStrategyName)
        Else
            mcolServerStrategies.Add(sStrategyName, sStrategyName)
            RaiseEvent StrategyAdded(sStrategyName)
        End If
    End Sub

    ''' <summary>
    ''' Needs the full path key, not the bare name; a path that is not loaded throws and is handled
    ''' by the filter like any other error.
    ''' </summary>
    Public Sub RemoveStrategy(ByVal sPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oStrategy As CStrategyMain
            Dim sStrategyID As String

            If mcolStrategies.Contains(sPath) = False Then
                Throw New Exception("RemoveStrategy called with invalid strategy: " & sPath)
            Else
                oStrategy = mcolStrategies.Item(sPath)
                ' UniqueID is read before Dispose because the script cleanup and the
                ' StrategyRemoved event below still need it after the object is released.
                sStrategyID = oStrategy.UniqueID

                'release strategy object
                CType(oStrategy, System.IDisposable).Dispose()

                ' The entry is removed only after Dispose, so a Dispose that throws leaves the
                ' strategy still listed.
                mcolStrategies.Remove(sPath)

                ' Deletes the compiled scripts filed under this strategy's UniqueID in the
                ' strategies project.
                DeleteProjectScripts(ZenveLor.enuVBACompileProject.enuCompileStrategies, sStrategyID)
                ' The profile flag is written under the file name without extension, e.g.
                ' "...\Strategies\Trend.ots" gives "Trend", which is also the name DeleteStrategy
                ' is given.
                DisableStrategy(System.IO.Path.GetFileNameWithoutExtension(sPath))

                StrategyManagerSettingsDate = Now

                ' Raised last, after the object, its scripts and its enabled flag are gone, so
                ' handlers see the final state.
                RaiseEvent StrategyRemoved(sStrategyID)

            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    'deletes the strategy file - strategy should be released (setting object = nothing)
    'before attempting to delete the file.
    Public Sub DeleteStrategy(ByVal sStrategy As String)
        ' Takes a bare name such as "Trend" and builds "...\Strategies\Trend.ots" from it; the
        ' loaded object is removed first so its file is released before Kill deletes it.
        Dim sStrategyPath As String
        Dim sNativeInfo As String = String.Empty

        Try
            'remove the strategy object
            'UPGRADE_WARNING: Couldn't resolve default property of object goAppUtils.UserAppPath. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            sStrategyPath = UserAppPath & "\Strategies\" & (sStrategy & ".ots")
            ' RemoveStrategy is called only when StrategyLoaded reports the strategy, because
            ' RemoveStrategy throws on a path that is not in the list.
            If StrategyLoaded(sStrategy) Then
                RemoveStrategy(sStrategyPath)
            End If

            'remove the time frame section for the strategy, so that it won't
            'quality the entry for "TimeFrameEnabled_*" in the Navigation Control/Project Manager!
            'UPGRADE_WARNING: Couldn't resolve default property of object goProfileIni. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            goProfileIni.DeleteSection("TimeFrameEnabled_" & sStrategy)

            'Delete the .ots file:
            If Len(Dir(sStrategyPath)) Then 'check for existence of file before deleting!
                ' Dir returns a file name only when the file exists, so the non-zero length check
                ' stops Kill from raising a file-not-found error for a strategy that has no file.
                Kill(sStrategyPath)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Counts only local strategies; server strategies are counted by NumServerStrategies.
    ''' </summary>
    Public Function NumStrategies() As Integer Implements IStrategyManager.NumStrategies
        Dim sNativeInfo As String = String.Empty

        Try
            NumStrategies = mcolStrategies.Count
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the same count as NumStrategies, since both read mcolStrategies.
    ''' </summary>
    Public Function NumLocalStrategies() As Integer Implements IStrategyManager.NumLocalStrategies
        Dim sNativeInfo As String = String.Empty

        Try
            NumLocalStrategies = mcolStrategies.Count
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function NumServerStrategies() As Integer Implements IStrategyManager.NumServerStrategies
        Dim sNativeInfo As String = String.Empty

        Try
            NumServerStrategies = mcolServerStrategies.Count
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Indexes are zero-based positions in the SortedList, so they follow key (path) order, not the
    ''' order strategies were added; an index out of range throws and is left to the filter.
    ''' </summary>
    Public Function LocalStrategy(ByVal nIndex As Integer) As String Implements IStrategyManager.LocalStrategy
        Dim sNativeInfo As String = String.Empty

        Try
            LocalStrategy = CType(mcolStrategies.GetByIndex(nIndex), CStrategyMain).UniqueID
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function ServerStrategy(ByVal nIndex As Integer) As String Implements IStrategyManager.ServerStrategy
        Dim sNativeInfo As String = String.Empty

        Try
            ' Values in this list are always the name strings put there by AddServerStrategy, so
            ' the DirectCast holds.
            ServerStrategy = DirectCast(mcolServerStrategies.GetByIndex(nIndex), String)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup as LocalStrategy; it returns the UniqueID at that sorted position.
    ''' </summary>
    Public Function Strategy(ByVal nIndex As Integer) As String Implements IStrategyManager.Strategy
        Dim sNativeInfo As String = String.Empty

        Try
            Strategy = CType(mcolStrategies.GetByIndex(nIndex), CStrategyMain).UniqueID
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Looks up by bare name rather than index; it rebuilds the full .ots path and throws inside
    ''' the Try if that key is missing, which returns Nothing when the filter takes the exception.
    ''' </summary>
    Public Function Strategy(ByVal sStrategyName As String) As CStrategyMain
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sKey As String

            sKey = UserAppPath & "\Strategies\" & sStrategyName & ".ots"
            If mcolStrategies.Contains(sKey) = False Then
                Throw New Exception("Strategy called with invalid strategy: " & sKey)
            Else
                Strategy = CType(mcolStrategies.Item(sKey), CStrategyMain)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the strategy file through CIni and GetStrategyInfo without loading it into the
    ''' collection, so it also works for strategies that are not in mcolStrategies.
    ''' </summary>
    Public Function IsMechanicalStrategy(ByVal sStrategyPath As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Dim MyIniFile As CIni 'CIniFile 20090611
        Dim bIsMechanical As Boolean
        Dim rgtsrStrategies() As TypeStrategyRecord
        Dim bIsMultiSymbol As Boolean
        Dim bIsNonOptimized As Boolean
        Dim bOK As Boolean

        Try
            MyIniFile = New CIni(sStrategyPath, "Ini") 'CIniFile 20090611, 20120602
            bOK = CStrategyMain.GetStrategyInfo(MyIniFile, bIsMechanical, bIsMultiSymbol, bIsNonOptimized, Nothing)

            If bOK = False Then
                'in case the strategy is looking for a new location
                GetStrategiesInfo(rgtsrStrategies, False)
            End If

            ' The file is reopened and read a second time whether or not the first read worked, so
            ' the returned flag always comes from this second read, taken after GetStrategiesInfo
            ' has had a chance to run.
            MyIniFile.Dispose()
            MyIniFile = New CIni(sStrategyPath, "Ini") 'CIniFile 20090611, 20120602
            bOK = CStrategyMain.GetStrategyInfo(MyIniFile, bIsMechanical, bIsMultiSymbol, bIsNonOptimized, Nothing)

            MyIniFile.Dispose()

            ' The success flag of the second read is not checked, so a failed read returns
            ' whatever bIsMechanical holds at that point.
            IsMechanicalStrategy = bIsMechanical
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same two-pass read as IsMechanicalStrategy, returning the non-optimized flag from the second
    ''' read instead.
    ''' </summary>
    Public Function IsNonOptimizedStrategy(ByVal sStrategyPath As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Dim MyIniFile As CIni 'CIniFile 20090611
        Dim bIsMechanical As Boolean
        Dim rgtsrStrategies() As TypeStrategyRecord
        Dim bIsMultiSymbol As Boolean
        Dim bIsNonOptimized As Boolean
        Dim bOK As Boolean

        Try
            MyIniFile = New CIni(sStrategyPath, "Ini") 'CIniFile 20090611, 20120602
            bOK = CStrategyMain.GetStrategyInfo(MyIniFile, bIsMechanical, bIsMultiSymbol, bIsNonOptimized, Nothing)
            If bOK = False Then
                'in case the strategy is looking for a new location
                GetStrategiesInfo(rgtsrStrategies, False)
            End If

            MyIniFile.Dispose()
            MyIniFile = New CIni(sStrategyPath, "Ini") 'CIniFile 20090611, 20120602
            bOK = CStrategyMain.GetStrategyInfo(MyIniFile, bIsMechanical, bIsMultiSymbol, bIsNonOptimized, Nothing)

            MyIniFile.Dispose()

            IsNonOptimizedStrategy = bIsNonOptimized
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Every name is reported as local, whatever is passed in.
    ''' </summary>
    Public Function IsServerStrategy(ByVal sStrategy As String) As Boolean Implements IStrategyManager.IsServerStrategy
        Dim sNativeInfo As String = String.Empty

        Try
            IsServerStrategy = False 'always local
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the flag under the strategy's name in the "Strategies" section, with False as the
    ''' default, so a strategy that was never enabled counts as disabled.
    ''' </summary>
    Public Function IsStrategyEnabled(ByVal sStrategy As String) As Boolean Implements IStrategyManager.IsStrategyEnabled
        Dim sNativeInfo As String = String.Empty

        Try
            'UPGRADE_WARNING: Couldn't resolve default property of object goProfileIni. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            IsStrategyEnabled = goProfileIni.LoadData("Strategies", sStrategy, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes True under the given name; nothing checks that the strategy is loaded, so any name
    ''' can be enabled.
    ''' </summary>
    Public Sub EnableStrategy(ByVal sStrategy As String) Implements IStrategyManager.EnableStrategy
        Dim sNativeInfo As String = String.Empty

        Try
            'UPGRADE_WARNING: Couldn't resolve default property of object goProfileIni. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            goProfileIni.SaveData("Strategies", sStrategy, True)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes False under the given name; RemoveStrategy calls this with the file name without
    ''' extension.
    ''' </summary>
    Public Sub DisableStrategy(ByVal sStrategy As String) Implements IStrategyManager.DisableStrategy
        Dim sNativeInfo As String = String.Empty

        Try
            'UPGRADE_WARNING: Couldn't resolve default property of object goProfileIni. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
            goProfileIni.SaveData("Strategies", sStrategy, False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes False for each local strategy under its UniqueID and for each server strategy under
    ''' its name; it touches only the profile entries and leaves both collections unchanged.
    ''' </summary>
    Public Sub DisableAllStrategies()
        Dim sNativeInfo As String = String.Empty

        Dim obj As CStrategyMain
        Dim sStrategyID As String

        Try
            For Each obj In mcolStrategies.Values
                'UPGRADE_WARNING: Couldn't resolve default property of object goProfileIni. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                goProfileIni.SaveData("Strategies", obj.UniqueID, False)
            Next obj

            ' The server list's values are the name strings themselves, so each one can be used
            ' directly as the profile key.
            For Each sStrategyID In mcolServerStrategies.Values
                'UPGRADE_WARNING: Couldn't resolve default property of object goProfileIni. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                goProfileIni.SaveData("Strategies", sStrategyID, False)
            Next sStrategyID
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

End Class
