' Holds a profile's DSS settings: two on/off flags, a signal rank name, an ordered list of market
' filters and a separate map from filter name to priority. LoadSettings creates both collections
' and fills them from the "DSS" and "DSSMBPriority" sections of a CIni. SaveSettings writes them
' back in the same key layout, so a later load can rebuild them. The collections exist only after
' LoadSettings has run, so it must come before any filter method or SaveSettings.
Imports ZenveLor

''' <summary>
''' ComClass exposes the public members to COM under these class and interface GUIDs, which must
''' stay fixed for COM clients already built against them.
''' </summary>
<ComClass("B5B1406C-89BD-44DE-BD1A-0B34D10A5D67", "1E5CD9F4-F312-4969-AE2D-3C74D6978164")>
Public Class CProfileDSSSettings

#Region "Comment"
    ' --------
    '
    ' CProfileDSSSettings holds profile settings for DSS.
    '
    ' --------
#End Region

    Private mbDSSActivated As Boolean
    Private mbCountInTradeSignals As Boolean
    Private msSignalRank As String
    ''' <summary>
    ''' List order matters: SaveSettings writes entries as MarketFilter_1, MarketFilter_2 and so on
    ''' in this order, and with no saved priorities LoadSettings numbers them in this order.
    ''' </summary>
    Private mcolMarketFilters As List(Of String)
    ''' <summary>
    ''' Keys use the Dictionary's default comparer, so this lookup is case-sensitive, unlike
    ''' MarketFilterEnabled; "Abc" and "ABC" are separate entries.
    ''' </summary>
    Private mcolMarketFiltersPriority As Dictionary(Of String, Integer)

    Public Property DSSActivated As Boolean
        Get
            Dim sCallStack As String = String.Empty

            Try
                DSSActivated = mbDSSActivated

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
            End Try

        End Get
        Set(value As Boolean)
            mbDSSActivated = value
        End Set
    End Property

    Public Property CountInTradeSignals As Boolean
        Get
            Dim sCallStack As String = String.Empty

            Try
                CountInTradeSignals = mbCountInTradeSignals

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
            End Try

        End Get
        Set(value As Boolean)
            mbCountInTradeSignals = value
        End Set
    End Property

    Public Property SignalRank As String
        Get
            Dim sCallStack As String = String.Empty

            Try
                SignalRank = msSignalRank

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
            End Try

        End Get
        Set(value As String)
            msSignalRank = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list itself, so changes callers make through it go straight into what
    ''' SaveSettings writes; ReadOnly only stops the reference from being replaced.
    ''' </summary>
    Public ReadOnly Property MarketFilters As List(Of String)
        Get
            Dim sCallStack As String = String.Empty

            Try
                MarketFilters = mcolMarketFilters

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
            End Try

        End Get
    End Property

    Public Sub SetMarketFilters(colMarketFilters As List(Of String))
        Dim sCallStack As String = String.Empty

        Try
            ' Items are copied into the existing list rather than keeping the caller's list, so
            ' references obtained from MarketFilters stay current. Passing that same list in
            ' clears it before the loop reads it, which leaves it empty.
            mcolMarketFilters.Clear()

            For Each sFilter As String In colMarketFilters
                mcolMarketFilters.Add(sFilter)
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

    Public Sub ClearMarketFilters()
        Dim sCallStack As String = String.Empty

        Try
            ' Only the list is cleared; entries in mcolMarketFiltersPriority remain and are still
            ' saved.
            mcolMarketFilters.Clear()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

    Public Function MarketFilterEnabled(sMarketFilter As String) As Boolean
        Dim sCallStack As String = String.Empty

        Try
            ' Uses the LINQ Contains overload with a comparer, so the match ignores case under the
            ' current culture.
            MarketFilterEnabled = mcolMarketFilters.Contains(sMarketFilter, StringComparer.CurrentCultureIgnoreCase)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Function

    Public Function GetMarketFilterPriority(sMarketFilter As String) As Integer
        Dim sCallStack As String = String.Empty

        Try
            Dim nPriority As Integer

            If mcolMarketFiltersPriority.TryGetValue(sMarketFilter, nPriority) Then
                GetMarketFilterPriority = nPriority
            Else
                ' A filter with no stored priority gets Integer.MaxValue, so it compares above
                ' every stored priority.
                GetMarketFilterPriority = Integer.MaxValue
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Function

    Public Sub SetMarketFilterPriority(sMarketFilter As String, nPriority As Integer)
        Dim sCallStack As String = String.Empty

        Try
            Dim nTempPriority As Integer

            ' Removing an existing key before Add turns this into an overwrite; Add alone throws
            ' on a name that is already present.
            If mcolMarketFiltersPriority.TryGetValue(sMarketFilter, nTempPriority) Then
                mcolMarketFiltersPriority.Remove(sMarketFilter)
            End If

            mcolMarketFiltersPriority.Add(sMarketFilter, nPriority)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

    Public Sub LoadSettings(oIni As CIni)
        Dim sCallStack As String = String.Empty

        Try
            Dim i As Integer
            Dim nNumMarketFilters As Integer
            Dim nDefaultPriority As Integer
            Dim sMarketFilter As String
            Dim sPriority As String

            nDefaultPriority = 1

            ' New collections on every load discard whatever was held before, including changes
            ' made through MarketFilters.
            mcolMarketFilters = New List(Of String)
            mcolMarketFiltersPriority = New Dictionary(Of String, Integer)

            mbDSSActivated = oIni.LoadData("DSS", "Activated", False)
            mbCountInTradeSignals = oIni.LoadData("DSS", "CountInTrade", False)
            msSignalRank = oIni.LoadData("DSS", "SignalRank", "Relative Strength")

            ' NumMarketFilters bounds the read loop, and 0 skips it. Empty MarketFilter_n values
            ' are skipped, so the list can hold fewer entries than this count.
            nNumMarketFilters = oIni.LoadData("DSS", "NumMarketFilters", 0)

            For i = 1 To nNumMarketFilters
                sMarketFilter = oIni.LoadData("DSS", "MarketFilter_" & NumericToUS(i), String.Empty)

                If sMarketFilter = String.Empty Then Continue For

                mcolMarketFilters.Add(sMarketFilter)
            Next

            ' P1 decides the mode. If it is absent, priorities follow list order, so filters
            ' {"X","Y"} get X=1 and Y=2; a repeated filter name makes Add throw ArgumentException.
            sPriority = oIni.LoadData("DSSMBPriority", "P1", String.Empty)

            If sPriority = String.Empty Then
                For Each sMarketFilter In mcolMarketFilters
                    mcolMarketFiltersPriority.Add(sMarketFilter, nDefaultPriority)
                    nDefaultPriority += 1
                Next
            Else
                ' With P1 present, keys P1, P2, ... are read until the first empty one, and each
                ' value, a filter name, gets its key's number; P1=Y and P2=X yield Y=1 and X=2. A
                ' gap, such as P1 and P3 without P2, stops after P1. Here nDefaultPriority serves
                ' as the key counter.
                Do
                    sPriority = oIni.LoadData("DSSMBPriority", "P" & NumericToUS(nDefaultPriority), String.Empty)

                    If sPriority = String.Empty Then Exit Do

                    mcolMarketFiltersPriority.Add(sPriority, nDefaultPriority)
                    nDefaultPriority += 1
                Loop
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

    Public Sub SaveSettings(oIni As CIni)
        Dim sCallStack As String = String.Empty

        Try
            Dim i As Integer

            oIni.SaveData("DSS", "Activated", mbDSSActivated)
            oIni.SaveData("DSS", "CountInTrade", mbCountInTradeSignals)
            oIni.SaveData("DSS", "SignalRank", msSignalRank)

            ' MarketFilter_n keys left from an earlier, longer list are not removed, but
            ' LoadSettings reads only up to this count, so they are ignored.
            oIni.SaveData("DSS", "NumMarketFilters", mcolMarketFilters.Count)

            For i = 0 To mcolMarketFilters.Count - 1
                oIni.SaveData("DSS", "MarketFilter_" & NumericToUS(i + 1), mcolMarketFilters(i))
            Next

            ' The section is deleted first so keys from an earlier save with more priorities do
            ' not survive; going from three priorities to two would otherwise leave P3 behind.
            oIni.DeleteSection("DSSMBPriority")

            For i = 0 To mcolMarketFiltersPriority.Count - 1
                ' Each entry becomes P<priority> = filter name, the inverse of what LoadSettings
                ' reads, so {"Y":1,"X":2} is written as P1=Y and P2=X. LoadSettings stops at the
                ' first missing P key, so priorities reload fully only if they run 1, 2, 3 without
                ' gaps.
                oIni.SaveData("DSSMBPriority", "P" & NumericToUS(mcolMarketFiltersPriority.Values(i)), mcolMarketFiltersPriority.Keys(i))
            Next

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCallStack, False)
        End Try

    End Sub

End Class
