Option Strict On

Imports System
Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports System.Runtime.InteropServices
Imports System.Threading


''' <summary>
''' COM-exposed wrapper whose lifetime brackets the global database objects: call Init first,
''' ReInitialize when the licence needs refreshing, and Dispose at shutdown.
''' </summary>
<ComClass("202D4FC4-01D7-4C88-AFBB-F6A70B00F82E", "58B53866-E7D2-420F-94D1-25FDCB3E58F8")> _
Public Class CProcessLib
  Implements IDisposable

#Region " Interfaces Implemented "
    Sub Init()
        Dim sNativeErrString As String = String.Empty

        Try
            ' Both database objects are built with True for the second argument; for CSeasonality
            ' that keeps its connection open from construction until Dispose instead of reopening
            ' it per call.
            goCOTData = New CCOTData(AppPath() & "\Database\cot32.otd", True)
            goSeasonality = New CSeasonality(AppPath() & "\Database\season32.otd", True)
            ' The licence object (090's CSecurity), as the other libraries make theirs.
            If goSecurity Is Nothing Then goSecurity = New CSecurity
            ' Initialize runs on every Init, even when an existing licence object is reused.
            goSecurity.Initialize()

            ' A thread's Name can be assigned only once in .NET, so it is set only when nothing
            ' has named the thread yet.
            If Thread.CurrentThread.Name Is Nothing Then
                Thread.CurrentThread.Name = "Main Thread"
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub


    Sub ReInitialize()
        Dim sNativeErrString As String = String.Empty

        Try
            ' Does nothing when Init has not created the licence object, so calling this before
            ' Init is harmless.
            If goSecurity IsNot Nothing Then
                goSecurity.Initialize()
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub

#Region "IDisposable Support"
    Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeErrString As String = String.Empty

        Try
            ' Each global is set to Nothing after disposal, so a second Dispose skips it instead
            ' of disposing it twice; the licence object is left alone.
            If goCOTData IsNot Nothing Then
                goCOTData.Dispose()
                goCOTData = Nothing
            End If
            If goSeasonality IsNot Nothing Then
                goSeasonality.Dispose()
                goSeasonality = Nothing
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub
#End Region

#End Region

    ' The error functions below are so you can generate server-side errors that
    '   the client can access and display just as if they are errors generated
    '   on the client.
    Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sNativeErrString As String = String.Empty

        Try
            ZenveLor.modOTError.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub

  ''' <summary>
  ''' Returns the error module's flag; if a filtered exception is caught here, the function falls
  ''' through and returns False.
  ''' </summary>
  Function ErrorOccurred() As Boolean
    Dim sNativeErrString As String = String.Empty

    Try
      Return ZenveLor.modOTError.ErrorOccurred()
    Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
    End Try
  End Function

  Sub ResetError()
    Dim sNativeErrString As String = String.Empty

    Try
      ZenveLor.modOTError.ResetError()
    Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
    End Try
  End Sub

  ''' <summary>
  ''' Raises error -1 when bErrorHasBeenSolved is True and -2 otherwise so a client can exercise
  ''' both outcomes; IIf returns Object, hence the CInt required under Option Strict.
  ''' </summary>
  Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
    Dim sNativeErrString As String = String.Empty

    Try
      Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CProcessLib.TestErrorHandling", _
          "Testing error handling")
    Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
    End Try
  End Sub

End Class


''' <summary>
''' Shared helpers for building lookup keys, converting dates through native routines and resolving
''' trade periods against the global strategy settings.
''' </summary>
Public Class CProcessUtils

    ''' <summary>
    ''' Builds a semicolon-separated key from the symbol, country, exchange and a type name, for
    ''' example "ABC", "US", "XEX" with a future type gives "ABC;US;XEX;Future". A Nothing string
    ''' argument becomes an empty field because &amp; treats it as "".
    ''' </summary>
    Public Shared Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchangeName As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As String
        Dim sNativeErrString As String = String.Empty

        Try
            Dim sKey As String

            sKey = sSymbol & ";" & sCountry & ";" & sExchangeName & ";"

            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeCommodity
                    sKey = sKey & "Commodity"

                Case enuSymbolType.enuSymbolTypeFund
                    sKey = sKey & "Fund"

                Case enuSymbolType.enuSymbolTypeFuture
                    sKey = sKey & "Future"

                Case enuSymbolType.enuSymbolTypeFutureSpread
                    sKey = sKey & "FutureSpread"

                Case enuSymbolType.enuSymbolTypeGroup
                    sKey = sKey & "Group"

                Case enuSymbolType.enuSymbolTypeIndex
                    sKey = sKey & "Index"

                Case enuSymbolType.enuSymbolTypeInvalid
                    sKey = sKey & "Invalid"

                Case enuSymbolType.enuSymbolTypeStock
                    sKey = sKey & "Stock"

                Case enuSymbolType.enuSymbolTypeStockSpread
                    sKey = sKey & "StockSpread"

                ' Any enumeration value not listed is appended as its number, so an unnamed value
                ' 42 ends the key with ";42".
                Case Else
                    sKey = sKey & Format(nSymbolType)
            End Select

            Return sKey
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Function

    ''' <summary>
    ''' Converts a Date to the native integer date, reusing the previous call's result when the new
    ''' date lies within 100 days of the last one converted.
    ''' </summary>
    Public Shared Function ConvertVBDateToInteger(ByVal dDate As Date) As Integer
        Dim sNativeErrString As String = String.Empty

        Try
            ' Static locals in a Shared function hold one copy for all callers; before the first
            ' call the last date is Date's default, so an early call normally takes the full
            ' conversion path.
            Static nLastIntegerDateWin As Integer
            Static dLastVBDate As Date

            Dim nDateWin As Integer
            Dim dTS As TimeSpan = dLastVBDate.Subtract(dDate)

            If System.Math.Abs(dTS.Days) < 100 Then
                ' Estimates the result from the cached value and the difference between the dates;
                ' the estimate is kept only if converting it back reproduces dDate exactly.
                nDateWin = nLastIntegerDateWin + dDate.Subtract(dLastVBDate).Seconds * 86400

                If dDate <> ConvertLongToVBDate(nDateWin) Then
                    ' The native routine takes years since 1900 and day before month, so 15 Mar
                    ' 2005 10:30:00 is passed as 105, 15, 3, 10, 30, 0.
                    nDateWin = modDLLs.ConvertDateToInteger(CShort(dDate.Year - 1900), CShort(dDate.Day), CShort(dDate.Month), CShort(dDate.Hour), CShort(dDate.Minute), CShort(dDate.Second))
                End If
            Else
                nDateWin = modDLLs.ConvertDateToInteger(CShort(dDate.Year - 1900), CShort(dDate.Day), CShort(dDate.Month), CShort(dDate.Hour), CShort(dDate.Minute), CShort(dDate.Second))
            End If

            ' The cache is updated on both paths, so the next call is compared with this date.
            nLastIntegerDateWin = nDateWin
            dLastVBDate = dDate

            Return nDateWin
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Function

    ''' <summary>
    ''' Reverses the native integer date into a Date; zero or negative input returns 1 Jan 1970
    ''' without calling the native routine.
    ''' </summary>
    Public Shared Function ConvertLongToVBDate(ByVal nDate As Integer) As Date
        Dim nYear As Short
        Dim nMonth As Short
        Dim nDay As Short
        Dim nHour As Short
        Dim nMinute As Short
        Dim nSecond As Short

        Dim sNativeErrString As String = String.Empty

        Try
            If nDate <= 0 Then
                Return #1/1/1970#
            End If

            modDLLs.ConvertIntegerToDate(nDate, nYear, nDay, nMonth, nHour, nMinute, nSecond)
            ' The native year counts from 1900, so a returned 105 becomes 2005; fields that form
            ' no valid date make the Date constructor throw.
            Return New Date(nYear + 1900, nMonth, nDay, nHour, nMinute, nSecond)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Function

    ''' <summary>
    ''' Works out the trade date for the current time, with the trade period first matched to the
    ''' base periodicity behind the global main periodicity and compression.
    ''' </summary>
    Public Shared Function GetMarketDateTP(ByVal oTP As INSTradePeriodPC) As Date
        Dim sNativeErrString As String = String.Empty
        Dim nBaseCompression As Int16
        Dim nBasePeriodicity As enuPeriodicity

        Try
            GetBasePeriodicity(goGlobals.MainPeriodicity, goGlobals.MainCompression, nBasePeriodicity, nBaseCompression)

            ' oTP is received ByVal here, so the replacement made by FixTradePeriod changes only
            ' this method's copy and never the caller's variable.
            FixTradePeriod(oTP, nBasePeriodicity, nBaseCompression)

            Return oTP.MakeTradeDate(goGlobals.OT_Now)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Function

    ''' <summary>
    ''' Makes oTP match the given periodicity and compression: Nothing is replaced by the default
    ''' period, a mismatch by a reference for the same symbol, country and exchange, and a match is
    ''' left as is.
    ''' </summary>
    Private Shared Sub FixTradePeriod(ByRef oTP As INSTradePeriodPC, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16)
        If oTP Is Nothing Then
            oTP = goTradePeriodMgr.DefaultTP(nPeriodicity, nCompression)
        Else
            If (oTP.Periodicity <> nPeriodicity) Or (oTP.Compression <> nCompression) Then
                oTP = goTradePeriodMgr.GetReference(oTP.Symbol, oTP.Country, oTP.Exchange, nPeriodicity, nCompression)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves the base periodicity and compression behind a periodicity/compression pair from the
    ''' strategy manager's period table, falling back to one-minute bars.
    ''' </summary>
    Public Shared Sub GetBasePeriodicity(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByRef nBasePeriodicity As enuPeriodicity, ByRef nBaseCompression As Int16)
        Dim sNativeErrString As String = String.Empty

        Try
            ' default
            nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
            ' The outputs are set before any early Return, so a missing manager, an unknown period
            ' or an invalid base all yield Minutes with compression 1.
            nBaseCompression = 1

            If goVote Is Nothing Then
                Return
            End If

            Dim oPeriod As CPeriod
            Dim oSM As CStrategyManager

            ' goVote is cast to CStrategyManager to reach its period table.
            oSM = CType(goVote, CStrategyManager)
            oPeriod = oSM.Period(nPeriodicity, nCompression)

            If oPeriod Is Nothing Then
                Return
            End If

            If oPeriod.BasePeriodicity = enuPeriodicity.enuPeriodInvalid Then
                nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
                nBaseCompression = 1
                Return
            End If

            nBasePeriodicity = oPeriod.BasePeriodicity
            nBaseCompression = oPeriod.BaseCompression
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrString, False)
        End Try
    End Sub


End Class
