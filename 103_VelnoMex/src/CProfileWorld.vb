' Answers the profile's IWorld queries by reading two sources. Timeframes come from goVote, by
' count or index. Symbols and groups come from the arrays that GetAllSymbols and GetAllGroups
' fill, searched one by one without regard to case. The world-view members return fixed defaults
' or do nothing. ReInitialize hands off to LoadPeriods. Each guarded member passes exceptions
' through FilterNativeException; when the filter accepts one, it is logged and the member returns
' its type's default, such as 0, False or Nothing.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The members of IWorld that the rest of CProfile lacks: the profile's timeframes (the periods
''' LoadPeriods hands to goVote), its symbols and groups (as GetAllSymbols and GetAllGroups give
''' them), and the world view's requests, which this profile does not serve (as RemoveSymbol).
''' </summary>
Partial Public Class CProfile

    Public ReadOnly Property NumPCS() As Integer Implements IWorld.NumPCS
        Get
            ' sErr starts empty and is passed to FilterNativeException in the Catch filter, then
            ' appended after the stack trace in the log entry.
            Dim sErr As String = String.Empty
            Try
                ' A missing goVote counts as zero timeframes, so PCAnalyzed, which loops up to
                ' NumPCS, then runs no iterations and returns False.
                If goVote Is Nothing Then Return 0
                Return goVote.NumPeriods
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Sub PCByIndex(ByVal nIndex As Integer, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, _
                         ByRef bAnalyzeStrategies As Boolean, ByRef bAnalyzePatterns As Boolean) Implements IWorld.PCByIndex
        Dim sErr As String = String.Empty
        Try
            ' The index is zero-based and follows the order that NumPCS counts. If fetching the
            ' period throws and the exception is logged, none of the ByRef outputs are assigned,
            ' so the caller keeps its own values.
            Dim oPeriod As CPeriod = goVote.Period(nIndex)
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
            bAnalyzeStrategies = oPeriod.AnalyzeStrategies
            bAnalyzePatterns = oPeriod.AnalyzePatterns
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>True when the timeframe is one of the profile's and is analysed.</summary>
    Public Function PCAnalyzed(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IWorld.PCAnalyzed
        Dim sErr As String = String.Empty
        Try
            ' The loop bound NumPCS is read once when the loop starts. The first entry matching
            ' both periodicity and compression decides the result.
            For i As Integer = 0 To NumPCS - 1
                Dim oPeriod As CPeriod = goVote.Period(i)
                ' A timeframe that is listed but not analysed returns False, the same answer as a
                ' timeframe that is absent.
                If oPeriod.Periodicity = nPeriodicity AndAlso oPeriod.Compression = nCompression Then Return oPeriod.Analyze
            Next
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    Public Function GroupExists(ByVal sGroup As String) As Boolean Implements IWorld.GroupExists
        Dim sErr As String = String.Empty
        Try
            Dim atGroups() As tSymbol = Nothing
            ' GetAllGroups fills atGroups and returns how many entries it holds. That count is
            ' read once as the loop bound, so a count of 0 skips the loop and gives False.
            For i As Integer = 0 To GetAllGroups(atGroups) - 1
                ' Passing True to String.Compare makes the match ignore case, so "abc" finds a
                ' stored "ABC".
                If String.Compare(atGroups(i).sSymbol, sGroup, True) = 0 Then Return True
            Next
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>Looks the symbol up among the profile's symbols and returns what is known of it.</summary>
    Public Function FindSymbolEx(ByVal sSymbol As String, ByRef sBaseSymbol As String, ByRef sName As String, _
                                 ByRef sCountry As String, ByRef sExchange As String, ByRef sGroup As String, _
                                 ByRef nSymbolType As enuSymbolType) As Boolean Implements IWorld.FindSymbolEx
        Dim sErr As String = String.Empty
        Try
            Dim atSymbols() As tSymbol = Nothing
            ' The symbols are fetched fresh on every call and scanned in order, and the first
            ' entry that matches without regard to case is used.
            For i As Integer = 0 To GetAllSymbols(atSymbols) - 1
                If String.Compare(atSymbols(i).sSymbol, sSymbol, True) = 0 Then
                    With atSymbols(i)
                        ' sBaseSymbol receives the stored spelling, not the argument's. Looking up
                        ' "abc" against a stored "ABC" returns "ABC".
                        sBaseSymbol = .sSymbol
                        sName = .sName
                        sCountry = .sCountry
                        sExchange = .sExchange
                        sGroup = .sGroup
                        nSymbolType = .nSymbolType
                    End With
                    Return True
                End If
            Next
            ' When nothing matches, the ByRef outputs are left exactly as the caller passed them.
            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>The symbol list is edited on the edit side, not through the profile (see RemoveSymbol).</summary>
    Public Function AddSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As Integer, _
                              ByVal sName As String, ByVal sBaseSymbol As String, ByVal sGroup As String, ByVal nTradeSession As Integer, _
                              ByVal sDataSource As String, ByVal sDataPath As String, ByRef bGroupAdded As Boolean, _
                              ByRef bSymbolAlreadyExists As Boolean, ByVal bUpdateWorld As Boolean) As Boolean Implements IWorld.AddSymbol
        Dim sErr As String = String.Empty
        Try
            Throw New NotImplementedException()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>The symbol list is edited on the edit side, not through the profile (see RemoveSymbol).</summary>
    Public Sub RemoveGroup(ByVal sGroup As String, ByVal bUpdateWorld As Boolean) Implements IWorld.RemoveGroup
        Dim sErr As String = String.Empty
        Try
            Throw New NotImplementedException()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>The world view's requests: the profile holds no world view (see GetMySymbols).</summary>
    Public Function GetRTDataGroup(ByVal sGroup As String) As IOTRTData Implements IWorld.GetRTDataGroup
        Return Nothing
    End Function

    ''' <summary>
    ''' Always False, so callers never treat a group as selected in a profile.
    ''' </summary>
    Public Function IsGroupSelected() As Boolean Implements IWorld.IsGroupSelected
        Return False
    End Function

    ''' <summary>
    ''' Left empty: calls through IWorld to transform or refresh a world view have no effect on a
    ''' profile.
    ''' </summary>
    Public Sub Transform() Implements IWorld.Transform
    End Sub

    Public Sub UpdateWorld(ByVal bForced As Boolean) Implements IWorld.UpdateWorld
    End Sub

    ''' <summary>
    ''' Vote clicks are ignored; none of the mouse, key, record or period arguments are read.
    ''' </summary>
    Public Sub ClickVote(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal nRec As Integer, _
                         ByVal oDP As IOTDP, ByVal oAnalyze As IAnalyze, ByVal nPeriodicity As enuPeriodicity, _
                         ByVal nCompression As Short) Implements IWorld.ClickVote
    End Sub

    ''' <summary>
    ''' Empty, so no data-load counters are kept or cleared here.
    ''' </summary>
    Public Sub ResetDataLoadStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IWorld.ResetDataLoadStatistics
    End Sub

    ''' <summary>Reads the profile's timeframes again.</summary>
    Public Sub ReInitialize() Implements IWorld.ReInitialize
        ' The argument True is passed to LoadPeriods unchanged, and any exception it raises
        ' reaches the caller because this member has no Try.
        LoadPeriods(True)
    End Sub
End Class
