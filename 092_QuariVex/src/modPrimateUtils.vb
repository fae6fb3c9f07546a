Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Public Module modPrimateUtils

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' This function converts a Primate-convention symbol to a Dalriza-convention
  ''' symbol. This only pertains to FUTURES.
  ''' </summary>
  ''' <param name="sSymbol"> The Primate-convention symbol. </param>
  ''' <param name="nSymbolType"> The Primate symbol type. </param>
  ''' <returns> Returns the Dalriza-convention symbol. </returns>
  ''' <remarks>
  ''' In Primate, all futures have the base/suffix structure where the base says which 
  ''' futures family we're talking about, and the suffix is the token for the 
  ''' particular expiration month/year. In Primate, this suffix gets added to the base 
  ''' with a ":", as in /ES:U08. In Dalriza, the suffix is represented as a combination 
  ''' of the first letter of the month, followed by the year specified as a single 
  ''' digit. The last digit of the year is separated from the month code with a ".", 
  ''' as in /ES:U08, becomes /ESU.8.
  ''' 
  ''' Continuous contracts are converted to their base followed by "..".
  ''' </remarks>
  ''' --------------------------------------------------------------------------------
  Public Function SymbolPrimateToDalriza(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As String
    ' Only futures are rewritten; every other symbol type passes through unchanged. A continuous
    ' contract keeps its base and gains "..".
    Dim sNativeInfo As String = String.Empty

    ' The When filter runs before the stack unwinds. If FilterNativeException returns False, the
    ' exception propagates to the caller. If it is caught and logged, the function ends without a
    ' Return and yields Nothing.
    Try
      If nSymbolType = enuSymbolType.enuSymbolTypeFuture Then
        If modPrilaVikStorage.IsPrimateContinuousContract(sSymbol) Then
          Return modPrilaVikStorage.GetPrimateContinuousContractBase(sSymbol) & ".."
        Else
          Return FutureContractPrimateToDalriza(sSymbol)
        End If
      Else
        Return sSymbol
      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      'Let the native code handle any exceptions...
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function  'SymbolPrimateToDalriza

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' This function converts a single future contract from Primate to Dalriza.
  ''' </summary>
  ''' <param name="sSymbol"> A single future contract in Primate convention</param>
  ''' <returns> Returns the contract in Dalriza convention </returns>
  ''' --------------------------------------------------------------------------------
  Public Function FutureContractPrimateToDalriza(ByVal sSymbol As String) As String
    Dim sNativeInfo As String = String.Empty

    Try
      Dim sBase As String
      Dim sMonthCode, sYear As String

      modPrilaVikStorage.ParseFutureContract(sSymbol, sBase, sMonthCode, sYear)
      ' ParseFutureContract gives the year's last digit, so "ESZ5" becomes "ESZ.5".
      Return sBase & sMonthCode & "." & sYear

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      'Let the native code handle any exceptions...
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function  'FutureContractPrimateToDalriza

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' This function converts a futures contract month code to the abbreviated name
  ''' of its calendar month. For example, Q is converted to Aug.
  ''' </summary>
  ''' <param name="sMonthCode"> The 1-character contract month code. </param>
  ''' <returns> The three-letter month name. </returns>
  ''' --------------------------------------------------------------------------------
  Public Function MonthCodeToCalendar(ByVal sMonthCode As String) As String
    Dim sNativeInfo As String = String.Empty

    Try
      ' Char.ToUpper makes lowercase codes valid. An empty string fails at Chars(0), and a letter
      ' not listed throws CException.
      Select Case Char.ToUpper(sMonthCode.Chars(0))
        Case "F"c
          Return ("Jan")
        Case "G"c
          Return ("Feb")
        Case "H"c
          Return ("Mar")
        Case "J"c
          Return ("Apr")
        Case "K"c
          Return ("May")
        Case "M"c
          Return ("Jun")
        Case "N"c
          Return ("Jul")
        Case "Q"c
          Return ("Aug")
        Case "U"c
          Return ("Sep")
        Case "V"c
          Return ("Oct")
        Case "X"c
          Return ("Nov")
        Case "Z"c
          Return ("Dec")
        Case Else
          Throw New CException("Invalid month code: " & sMonthCode)
      End Select

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      'Let the native code handle any exceptions...
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function  'MonthCodeToCalendar

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Given a continuous contract symbol and a time, this function loads the history
  ''' of both the monthly and the continuous contract ending at the requested time,
  ''' and returns the one that reaches further.
  ''' </summary>
  ''' <param name="tSymbol">
  ''' Symbol identifying the item we are trying to load.
  ''' </param>
  ''' <param name="dEndDate">
  ''' Last desired quote -- may be larger than the number of quotes in database.
  ''' </param>
  ''' <param name="nMaxNumBars">
  ''' Max number of records you need.
  ''' </param>
  ''' <param name="atBars">
  ''' <i>(Output)</i> History data for the desired symbol and timeframe.
  ''' </param>
  ''' <param name="nNumBars">
  ''' <i>(Output)</i> The number of bars.
  ''' </param>
  ''' <returns>
  ''' Returns True for SUCCESS.
  ''' </returns>
  ''' --------------------------------------------------------------------------------
  Public Function LoadContinuousContractHistory(ByVal tSymbol As TypeSymbol, ByVal dEndDate As Date, _
                                                ByVal nMaxNumBars As Integer, ByRef atBars() As TypeBar, _
                                                ByRef nNumBars As Integer) As Boolean
    Dim sNativeInfo As String = String.Empty

    ' After a logged exception this returns False, the Boolean default, and atBars keeps whatever
    ' it held before.
    Try
      Dim atBarsCCC() As TypeBar
      Dim atBarsCC() As TypeBar
      Dim nNumCCC As Integer
      Dim nNumCC As Integer
      ' Drops the last two characters to get the base for both lookups. The history whose last bar
      ' is later wins; on equal dates the one with more bars wins; on a full tie the .CC history
      ' wins.
      Dim sBase As String = tSymbol.sSymbol.Substring(0, tSymbol.sSymbol.Length - 2)

      tSymbol.sSymbol = "/" & sBase
      ' Both histories use the same end date and bar limit, so their last dates compare on equal
      ' terms.
      LoadHistory(tSymbol, dEndDate, nMaxNumBars, atBarsCC, nNumCC)

      tSymbol.sSymbol = sBase & ".CC"
      LoadHistory(tSymbol, dEndDate, nMaxNumBars, atBarsCCC, nNumCCC)

      ' When both are empty, atBars becomes an empty array rather than Nothing, and False is
      ' returned.
      If nNumCC = 0 And nNumCCC = 0 Then
        'No quotes -- return what you got... 
        'NOTE: return error messages the same way as the next lower layer.
        ReDim atBars(-1)
        nNumBars = 0
        Return False
      End If

      'There are several cases...
      If nNumCCC = 0 Then
        'Only a single monthly contract history. Probably not be going to use this one...
        atBars = atBarsCC
        nNumBars = nNumCC
      ElseIf nNumCC = 0 Then
        'Only a single monthly continuous contract history. This is the most likely case.
        atBars = atBarsCCC
        nNumBars = nNumCCC
      ElseIf atBarsCCC(nNumCCC - 1).dDate > atBarsCC(nNumCC - 1).dDate Then
        'CC.CC lasts longer...
        atBars = atBarsCCC
        nNumBars = nNumCCC
      ElseIf atBarsCC(nNumCC - 1).dDate > atBarsCCC(nNumCCC - 1).dDate Then
        'One of the monthly contracts lasts longer...
        atBars = atBarsCC
        nNumBars = nNumCC
      ElseIf nNumCCC > nNumCC Then
        'CC.CC has more bars...
        atBars = atBarsCCC
        nNumBars = nNumCCC
      ElseIf nNumCC > nNumCCC Then
        'The monthly contract has more bars...
        atBars = atBarsCC
        nNumBars = nNumCC
      Else
        'No contract lasts longer...
        atBars = atBarsCCC
        nNumBars = nNumCCC
      End If

      ' True only means at least one history had bars; the loads' own results are not checked.
      Return True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      'Let the native code handle any exceptions...
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function  'LoadContinuousContractHistory

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Given a symbol anticipate what the ending date will be for a continuous contract
  ''' history file.
  ''' </summary>
  ''' <param name="tSymbol">
  ''' Must be a symbol ending in :CC</param>
  ''' <param name="dEndDate"></param>
  ''' <returns>
  ''' Function returns True if it has successfully located the date of the end. The
  ''' argument tCCSymbol will be set to either the .CC or CC:CC symbol past, depending 
  ''' upon which reaches futher into the future. Otherwise the function returns False.
  ''' </returns>
  ''' <remarks>
  ''' Works when asking for continuous contracts like /ESU.8.CC continuous contracts and
  ''' internal continuous contracts such as /ES:CC
  ''' </remarks>
  ''' --------------------------------------------------------------------------------
  Public Function DetermineContinuousContractEndDate(ByVal tSymbol As TypeSymbol, _
                                                     ByRef tCCSymbol As TypeSymbol, _
                                                     ByRef dEndDate As Date) As Boolean
    Dim sNativeInfo As String = String.Empty

    Try
      Dim atBarsCCC() As TypeBar
      Dim atBarsCC() As TypeBar
      Dim nNumCCC As Integer
      Dim nNumCC As Integer
      ' Applies the same selection rule as LoadContinuousContractHistory: later last bar, then
      ' more bars, then the .CC symbol on a full tie.
      Dim sBase As String = tSymbol.sSymbol.Substring(0, tSymbol.sSymbol.Length - 2)
      Dim sCC As String
      Dim sCCC As String

      tCCSymbol = tSymbol
      sCC = "/" & sBase
      tSymbol.sSymbol = sCC
      ' Date.MaxValue and Integer.MaxValue load each full history, so the real last dates are
      ' compared.
      LoadHistory(tSymbol, Date.MaxValue, Integer.MaxValue, atBarsCC, nNumCC)

      sCCC = sBase & ".CC"
      tSymbol.sSymbol = sCCC
      LoadHistory(tSymbol, Date.MaxValue, Integer.MaxValue, atBarsCCC, nNumCCC)

      If nNumCC = 0 And nNumCCC = 0 Then
        'No quotes -- return what you got... 
        'NOTE: return error messages the same way as the next lower layer.
        dEndDate = Date.MinValue
        Return False
      End If

      'There are several cases...
      If nNumCCC = 0 Then
        'Only a single monthly contract history. Probably not be going to use this one...
        tCCSymbol.sSymbol = sCC
        dEndDate = atBarsCC(nNumCC - 1).dDate
      ElseIf nNumCC = 0 Then
        'Only a single monthly continuous contract history. This is the most likely case.
        tCCSymbol.sSymbol = sCCC
        dEndDate = atBarsCCC(nNumCCC - 1).dDate
      ElseIf atBarsCCC(nNumCCC - 1).dDate > atBarsCC(nNumCC - 1).dDate Then
        'CC.CC lasts longer...
        tCCSymbol.sSymbol = sCCC
        dEndDate = atBarsCCC(nNumCCC - 1).dDate
      ElseIf atBarsCC(nNumCC - 1).dDate > atBarsCCC(nNumCCC - 1).dDate Then
        'One of the monthly contracts lasts longer...
        tCCSymbol.sSymbol = sCC
        dEndDate = atBarsCC(nNumCC - 1).dDate
      ElseIf nNumCCC > nNumCC Then
        'CC.CC has more bars...
        tCCSymbol.sSymbol = sCCC
        dEndDate = atBarsCCC(nNumCCC - 1).dDate
      ElseIf nNumCC > nNumCCC Then
        'The monthly contract has more bars...
        tCCSymbol.sSymbol = sCC
        dEndDate = atBarsCC(nNumCC - 1).dDate
      Else
        'No contract lasts longer...
        tCCSymbol.sSymbol = sCCC
        dEndDate = atBarsCCC(nNumCCC - 1).dDate
      End If

      Return True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      'Let the native code handle any exceptions...
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function  'DetermineContinuousContractEndDate

End Module    'modPrimateUtils
