' Packs trading-signal state into Integer bit fields and provides helpers that read, convert and
' name those fields. Per-record signals travel in two shapes: a dense array indexed by record
' number, and parallel sparse arrays of signal values and record numbers; the
' ConvertSignalsToArray overloads and ConvertArrayToSignals move data between them. The other
' functions test bit groups to derive a direction, an enuSignals value, a negative ID display code
' or a name passed through TL, while GetSignalRecord and GetSignal scan a dense array backward.
' Every procedure catches an exception only when FilterNativeException accepts it, then logs it
' with LogError instead of rethrowing.
#Region "Imports"
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports System.Runtime.InteropServices
#End Region

Public Module modSignals
    '--------------------------------------------------------------------
    ' Define Signal Constants
    '--------------------------------------------------------------------
    <Guid("B28100F9-D667-47BE-9DC7-796FC5057EDF")>
    Public Enum enuSigSign
        ''' <summary>
        ''' The long and short members are +1 and -1, so the returned value carries direction as a
        ''' numeric sign; 0 means no direction.
        ''' </summary>
        enuNone = 0
        enuLong = 1
        enuShort = -1
    End Enum
    ''' <summary>
    ''' Low bits: 1 long, 2 short, 4 reset, 8 enter or none-triggered; this mask takes the first
    ''' three. Above them sit the exit-code field (&amp;H1F0), reinforcement bits (&amp;H600),
    ''' pending bits (&amp;H3800), trading bits (&amp;HC000), order enter/exit bits (&amp;HF0000),
    ''' order flags (&amp;H700000) and the order-type code (&amp;HF000000).
    ''' </summary>
    Public Const SIG_SIG_MASK As Integer = 7
    Public Const SIG_LONG As Integer = &H1
    Public Const SIG_SHORT As Integer = &H2
    Public Const SIG_RESET As Integer = &H4
    Public Const SIG_NONETRIGGERED As Integer = &H8                                 '-- set if no Long,Short,Exit signal (only Pending will be displayed)
    Public Const SIG_PENDING_MASK As Integer = &H3800                               '-- time atraded, indicators required for next day confirmation
    Public Const SIG_PENDING_EXIT As Integer = &H800                                '-- change CANCEL to EXIT in PENDING MET's next day
    Public Const SIG_PENDING_LONG As Integer = &H1000
    Public Const SIG_PENDING_SHORT As Integer = &H2000
    ''' <summary>
    ''' Same bit as SIG_NONETRIGGERED, so a flag test cannot tell the two apart; MaskSignal treats a
    ''' value as none-triggered only when the whole value equals &amp;H8, and SigName prints this
    ''' bit as ENTER.
    ''' </summary>
    Public Const SIG_ENTER As Integer = &H8
    ''' <summary>
    ''' The trading constants are typed Long. When MaskSignal(Short) tests a Short against them the
    ''' Short is sign-extended, which keeps bit 15 set, so a negative Short such as &amp;H8000S
    ''' still matches SIG_TRADING_SHORT.
    ''' </summary>
    Public Const SIG_TRADING_MASK As Long = &HC000&
    Public Const SIG_TRADING_LONG As Long = &H4000&
    Public Const SIG_TRADING_SHORT As Long = &H8000&

    Public Const SIG_XSIG_MASK As Integer = &H600                                   '-- time to re-enforce a signal 
    Public Const SIG_XLONG As Integer = &H200
    Public Const SIG_XSHORT As Integer = &H400

    ''' <summary>
    ''' Exit field, bits 4 to 8. It holds one code rather than independent flags: SigExitName,
    ''' SigName and MaskSignal compare the masked value as a whole, with &amp;H1F0 itself meaning in
    ''' trade and &amp;HA0 and &amp;HB0 the cloaked codes.
    ''' </summary>
    Public Const SIG_EXIT_MASK As Integer = &H1F0
    ''' <summary>
    ''' Bits 16 to 19: entry order long and short in the low pair, exit order long and short in the
    ''' high pair.
    ''' </summary>
    Public Const SIG_ORDER_MASK As Integer = &HF0000                                '-- mask all order date inside the signal
    Public Const SIG_ORDER_ENTER_MASK As Integer = &H30000
    Public Const SIG_ORDER_ENTER_LONG As Integer = &H10000
    Public Const SIG_ORDER_ENTER_SHORT As Integer = &H20000
    Public Const SIG_ORDER_EXIT_MASK As Integer = &HC0000
    Public Const SIG_ORDER_EXIT_LONG As Integer = &H40000
    Public Const SIG_ORDER_EXIT_SHORT As Integer = &H80000

    ''' <summary>
    ''' Single-bit order flags above the order field; SigOrderName lets the canceled bit override
    ''' whatever entry or exit bits are also set.
    ''' </summary>
    Public Const SIG_ORDER_CANCELED As Integer = &H100000
    Public Const SIG_ORDER_REENTRY As Integer = &H200000
    Public Const SIG_ORDER_REVERSING As Integer = &H400000
    ''' <summary>
    ''' Bits 24 to 27 hold a 4-bit order-type number, not flags: &amp;H3000000 is market-on-close,
    ''' not stop market plus stop limit. SigOrderTypeName names 1 to 7 and &amp;HF; 8 to &amp;HE
    ''' come out as unknown.
    ''' </summary>
    Public Const SIG_ORDER_TYPE_MASK As Integer = &HF000000
    Public Const SIG_ORDER_STOPMARKET As Integer = &H1000000
    Public Const SIG_ORDER_STOPLIMIT As Integer = &H2000000
    Public Const SIG_ORDER_MARKETONCLOSE As Integer = &H3000000
    Public Const SIG_ORDER_MARKETONOPEN As Integer = &H4000000
    Public Const SIG_ORDER_MARKETRANGE As Integer = &H5000000
    Public Const SIG_ORDER_LIMITRANGE As Integer = &H6000000
    Public Const SIG_ORDER_TRADEPLAN As Integer = &H7000000
    Public Const SIG_ORDER_ENDOFDATA As Integer = &HF000000

    ''' <summary>
    ''' Values of the exit field, not bit flags; a test must mask with SIG_EXIT_MASK and compare for
    ''' equality, because &amp;HB0 contains every bit of &amp;HA0.
    ''' </summary>
    Public Const SIG_CLOAKED_LONG As Integer = &HA0
    Public Const SIG_CLOAKED_SHORT As Integer = &HB0

    ''' <summary>
    ''' Union of the order-type field, both order-exit bits, the pending-exit bit and the exit
    ''' field.
    ''' </summary>
    Public Const ALL_EXIT_MASK As Integer = &HF0C09F0
    ''' <summary>
    ''' Union of the reversing and reentry flags, both order-enter bits, the pending long, short and
    ''' exit bits, both reinforcement bits and the four low bits.
    ''' </summary>
    Public Const ALL_ENTRY_MASK As Integer = &H633E0F

    ''' <summary>
    ''' 16-bit combinations that include the trading-short bit, so each is negative as a Short:
    ''' &amp;H800A is trading short + enter + short, &amp;H8002 trading short + short, &amp;H8400
    ''' trading short + reinforcing short.
    ''' </summary>
    Public Const SIG_nSHORTENTERTRADINGSHORT As Short = &H800AS
    Public Const SIG_nTRADINGSHORTSHORT As Short = &H8002S
    Public Const SIG_nTRADINGSHORTXSHORT As Short = &H8400S
    Public Const SIG_nTRADINGSHORT As Short = &H8000S

    '--------------------------------------------------------------------
    ' DEFINE Indicator Result Constants
    '--------------------------------------------------------------------
    Public Const ID_ENTER_LONG As Short = -1
    Public Const ID_ENTER_SHORT As Short = -2
    Public Const ID_LONG As Short = -3
    Public Const ID_SHORT As Short = -4
    Public Const ID_XLONG As Short = -5
    Public Const ID_XSHORT As Short = -6
    Public Const ID_IN_LONG As Short = -7
    Public Const ID_IN_SHORT As Short = -8
    Public Const ID_EXIT As Short = -9
    ''' <summary>
    ''' The negative codes from -1 to -11 are what the two MaskSignal overloads return and what
    ''' MaskSignalName turns into text; ID_NOSIG is the fallback in all three.
    ''' </summary>
    Public Const ID_DASH As Short = -11
    Public Const ID_NOSIG As Short = -10

    ''' <summary>
    ''' Scatters a sparse list into a dense array of nNumRec entries indexed by record number.
    ''' Records not listed stay 0, a repeated record keeps the last value written, and each anRec
    ''' value must lie in 0..nNumRec-1. Example: anSig {5, 2}, anRec {1, 3}, nNumRec 4 gives {0, 5,
    ''' 0, 2}; nNumRec 0 gives an empty array.
    ''' </summary>
    Public Function ConvertSignalsToArray(ByVal anSig() As Integer, ByVal anRec() As Short, ByVal nNumSig As Integer, ByVal nNumRec As Integer) As Integer()
        Const sPROC_NAME As String = "ConvertSignalsToArray"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim anValues(nNumRec - 1) As Integer
            Dim n As Integer
            For n = 0 To nNumSig - 1
                anValues(anRec(n)) = anSig(n)
            Next n
            ConvertSignalsToArray = anValues

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            ' Reached only when FilterNativeException returned True for the exception; any other
            ' exception propagates to the caller. After logging, the function returns Nothing
            ' because its result was never assigned.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Same scatter for enum signals with Integer record numbers; each enum value is stored as its
    ''' underlying Integer.
    ''' </summary>
    Public Function ConvertSignalsToArray(ByVal anSig() As enuSignals, ByVal anRec() As Integer, ByVal nNumSig As Integer, ByVal nNumRec As Integer) As Integer()
        Const sPROC_NAME As String = "ConvertSignalsToArray"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim anValues(nNumRec - 1) As Integer
            Dim n As Integer
            For n = 0 To nNumSig - 1
                anValues(anRec(n)) = anSig(n)
            Next n
            ConvertSignalsToArray = anValues

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    ''' <summary>
    ''' Compacts a source list ordered by ascending record number into one entry per record. nNumSig
    ''' is the source count on entry and the distinct count on return; the output arrays keep the
    ''' original size, so slots past the new count stay 0. Example: records {3, 3, 5} with signals
    ''' {&amp;H1, &amp;H200, &amp;H2} give anSig {&amp;H201, &amp;H2, 0}, anRec {3, 5, 0} and
    ''' nNumSig 2.
    ''' </summary>
    Public Sub ConvertSignalsToArray(ByVal anSigSrc() As enuSignals, ByVal anRecSrc() As Integer, ByRef nNumSig As Integer, ByRef anSig() As Integer, ByRef anRec() As Short)
        Const sPROC_NAME As String = "ConvertSignalsToArray"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim i As Integer
            Dim nDst As Integer
            ReDim anSig(nNumSig - 1)
            ReDim anRec(nNumSig - 1)
            Dim nLastRec As Integer = -1
            For i = 0 To nNumSig - 1
                ' An entry opens a new slot only when its record is above the last kept one; since
                ' nLastRec starts at -1, the first record must be non-negative. An equal or lower
                ' record is ORed into the previous slot, which is why the source must be sorted.
                If anRecSrc(i) > nLastRec Then
                    anSig(nDst) = anSigSrc(i)
                    ' Narrowed to Short, so a record number above 32767 raises an overflow.
                    anRec(nDst) = anRecSrc(i)
                    nLastRec = anRecSrc(i)
                    nDst += 1
                Else '-- recordnumber unchanged, combine signals
                    anSig(nDst - 1) = anSig(nDst - 1) Or anSigSrc(i)
                End If
            Next i
            nNumSig = nDst

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of the first ConvertSignalsToArray: collects the nonzero entries of a dense array of
    ''' nNumRec values into parallel signal and record arrays trimmed to the count found, and
    ''' returns that count. Example: {0, 5, 0, 2} gives anSig {5, 2}, anRec {1, 3} and returns 2.
    ''' </summary>
    Public Function ConvertArrayToSignals(ByVal anSigSrc() As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anRec() As Short) As Integer
        Const sPROC_NAME As String = "ConvertArrayToSignals"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim n, nDst As Integer
            ReDim anSig(nNumRec - 1)
            ReDim anRec(nNumRec - 1)
            For n = 0 To nNumRec - 1
                ' An Integer used as a condition is True for any nonzero value, so every set
                ' pattern, negative ones included, is kept.
                If anSigSrc(n) Then
                    anSig(nDst) = anSigSrc(n)
                    anRec(nDst) = n
                    nDst = nDst + 1
                End If
            Next n

            If nDst > 0 Then
                ReDim Preserve anSig(nDst - 1)
                ReDim Preserve anRec(nDst - 1)
            Else
                ' With no nonzero entries both outputs become Nothing rather than empty arrays and
                ' 0 is returned; callers must check the count before indexing.
                anSig = Nothing
                anRec = Nothing
            End If

            ConvertArrayToSignals = nDst

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : SigSign
    ' Purpose   : strip out the sign of the signal
    '----------------------------------------------------------------------------------------
    Public Function SigSign(ByVal nSig As Integer) As enuSigSign
        Const sPROC_NAME As String = "SigSign"
        Dim sErrorDescription As String = String.Empty
        Try

            ' &H1201 is LONG, XLONG and PENDING_LONG; &H2402 is SHORT, XSHORT and PENDING_SHORT.
            ' The long group is tested first, so a value carrying bits of both groups reports
            ' enuLong. Example: &H400 gives enuShort, &H401 gives enuLong.
            If nSig And &H1201 Then  '-- test LONG, XLONG, PLONG and PXLONG bits
                SigSign = enuSigSign.enuLong
            ElseIf nSig And &H2402 Then
                SigSign = enuSigSign.enuShort
            Else
                SigSign = enuSigSign.enuNone
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : MakeFullSignal
    ' Purpose   : search for exit signals and make it full signal
    '----------------------------------------------------------------------------------------
    Public Function MakeFullSignal(ByRef nSig As Integer) As Boolean
        Const sPROC_NAME As String = "MakeFullSignal"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Turns a reinforcement into a full signal in place: XLONG becomes LONG, otherwise
            ' XSHORT becomes SHORT, and True is returned. With neither bit, including nSig = 0,
            ' the value is unchanged and the result is False. Example: &H600 has XLONG checked
            ' first, becomes &H401 and keeps its XSHORT bit.
            If nSig Then
                If nSig And &H200 Then
                    nSig = nSig And &HFFFFFDFF 'clear XLONG
                    nSig = nSig Or SIG_LONG 'set LONG
                    MakeFullSignal = True
                    Exit Function
                ElseIf nSig And &H400 Then
                    nSig = nSig And &HFFFFFBFF 'clear XSHORT
                    nSig = nSig Or SIG_SHORT 'set SHORT
                    MakeFullSignal = True
                    Exit Function
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : PureSigSign
    ' Purpose   : strip out the sign of the signal without re-enforcement
    '----------------------------------------------------------------------------------------
    Public Function PureSigSign(ByVal nSig As Integer) As enuSigSign
        Const sPROC_NAME As String = "PureSigSign"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Unlike SigSign, XLONG and XSHORT are not counted: &H200 alone gives enuLong from
            ' SigSign but enuNone here. Long is tested first, so a value with both pending bits
            ' reports enuLong.
            If nSig And &H1001 Then  '-- test LONG and PLONG bits
                PureSigSign = enuSigSign.enuLong
            ElseIf nSig And &H2002 Then '-- test SHORT and PSHORT bits
                PureSigSign = enuSigSign.enuShort
            Else
                PureSigSign = enuSigSign.enuNone
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : OrderSign
    ' Purpose   : decode the sign of order entry signal
    '----------------------------------------------------------------------------------------
    Public Function OrderSign(ByVal nSig As Integer) As enuSigSign
        Const sPROC_NAME As String = "OrderSign"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Only the order-enter bits count; if both are set, long wins. Example: &H20000 gives
            ' enuShort, &H30000 gives enuLong.
            If nSig And SIG_ORDER_ENTER_LONG Then  '-- test LONG bit
                OrderSign = enuSigSign.enuLong
            ElseIf nSig And SIG_ORDER_ENTER_SHORT Then '-- test SHORT bit
                OrderSign = enuSigSign.enuShort
            Else
                OrderSign = enuSigSign.enuNone
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : SignalEnum
    ' Purpose   : convert old style signal to enum
    '----------------------------------------------------------------------------------------
    Public Function SignalEnum(ByVal nSig As Integer) As enuSignals
        Const sPROC_NAME As String = "SignalEnum"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Tests run in the order LONG, XLONG, SHORT, XSHORT and the first hit wins, so &H202
            ' (XLONG plus SHORT) maps to the reinforcing long value. Pending, trading, exit and
            ' order bits are ignored; with none of the four, 0 is returned.
            If nSig And SIG_LONG Then
                SignalEnum = enuSignals.enuSignalsLong
            ElseIf nSig And SIG_XLONG Then
                SignalEnum = enuSignals.enuSignalsReinforcingLong
            ElseIf nSig And SIG_SHORT Then
                SignalEnum = enuSignals.enuSignalsShort
            ElseIf nSig And SIG_XSHORT Then
                SignalEnum = enuSignals.enuSignalsReinforcingShort
            Else
                SignalEnum = 0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function OrderSignal(ByVal nSig As Integer) As enuSignals
        Const sPROC_NAME As String = "OrderSignal"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Enum counterpart of OrderSign: order-enter long maps to the long member, else
            ' order-enter short to the short member, else 0.
            If nSig And SIG_ORDER_ENTER_LONG Then  '-- test LONG bit
                OrderSignal = enuSignals.enuSignalsLong
            ElseIf nSig And SIG_ORDER_ENTER_SHORT Then '-- test SHORT bit
                OrderSignal = enuSignals.enuSignalsShort
            Else
                OrderSignal = 0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function GetSignalRecord(ByVal nEndRec As Integer, ByVal anSig() As Integer, ByVal nTolerance As Integer, ByVal bStopOnExit As Boolean) As Integer
        '-- return the record of the Signal or Pending that was found, -1 if none
        Const sPROC_NAME As String = "GetSignalRecord"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Scans backward from nEndRec down to nEndRec - nTolerance, clamped at 0, both ends
            ' included. Example: nEndRec 10, nTolerance 3 checks 10, 9, 8 and 7. A negative
            ' tolerance puts the start above the end, so the loop never runs and -1 is returned.
            ' nEndRec must be a valid index of anSig.
            Dim n, nStartRec As Integer
            nStartRec = nEndRec - nTolerance
            If nStartRec < 0 Then nStartRec = 0

            For n = nEndRec To nStartRec Step -1
                ' &H607 covers LONG, SHORT, RESET, XLONG and XSHORT; pending bits alone do not
                ' match. The signal test comes before the exit test, so a record carrying both is
                ' returned.
                If anSig(n) And &H607 Then  '-- Look for XLONG, XSHORT, RESET, LONG, SHORT
                    GetSignalRecord = n
                    Exit Function
                ElseIf bStopOnExit Then
                    If anSig(n) And SIG_EXIT_MASK Then Exit For '-- EXIT-CANCEL and IN-TRADE masks
                End If

            Next n
            GetSignalRecord = -1

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function GetSignal(ByVal nRec As Integer, ByVal anSig() As Integer, ByVal nTolerance As Integer, ByVal bStopOnExit As Boolean) As Integer
        '-- return Signal Value if the Signal or Pending was found, 0 if none
        Const sPROC_NAME As String = "GetSignal"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Same backward window and stop rule as GetSignalRecord, but returns the matching
            ' record's whole value instead of its index, and 0 when nothing matches or an exit
            ' stops the scan.
            Dim n, nStartRec As Integer
            nStartRec = nRec - nTolerance
            If nStartRec < 0 Then nStartRec = 0

            For n = nRec To nStartRec Step -1
                If anSig(n) And &H607 Then  '-- Look for XLONG, XSHORT, RESET, LONG, SHORT
                    GetSignal = anSig(n)
                    Exit Function
                ElseIf bStopOnExit Then
                    If anSig(n) And SIG_EXIT_MASK Then Exit For '-- EXIT-CANCEL and IN-TRADE masks
                End If

            Next n
            GetSignal = 0

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '**************************************************************
    '    Procedure Name : BinarySearchShort
    '    Description    : Search the values array for the index
    '                     at which the value is greater or equal
    '                     to the value needs to be found.
    '
    '    Input//Output  : ByVal anValues() As Integer --array of values
    '                     ByVal nValue As Integer   --value searched
    '                     ByVal nStart As Integer   --initial offset
    '                     ByVal nEnd As Integer     --ending offset
    '                     ByVal bDefaultHigh As Boolean   --if True
    '                             offset moves to the higher value
    '                             (-1 past the end of the array),
    '                             otherwise - offset moves lower
    '
    '    Return         : the offset
    '
    '**************************************************************

    Public Function BinarySearchShort(ByVal anValues() As Integer, ByVal nValue As Integer, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal bDefaultHigh As Boolean) As Integer
        Const sPROC_NAME As String = "BinarySearchShort"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim nMiddle As Integer
            ' An empty range means nValue was not found; with anValues sorted ascending, nStart is
            ' then the index of the first element greater than nValue. bDefaultHigh returns that
            ' index, or -1 when it lies past the end; otherwise nStart - 1 is returned, the last
            ' element smaller than nValue, which is -1 when nValue is below them all.
            If nEnd < nStart Then
                If bDefaultHigh Then
                    If nStart > anValues.Length - 1 Then
                        BinarySearchShort = -1
                        Exit Function
                    Else
                        BinarySearchShort = nStart
                    End If
                Else
                    BinarySearchShort = nStart - 1
                End If
                Exit Function
            End If

            ' The / operator divides as Double and assigning to Integer rounds half to even, so (0
            ' + 3) / 2 gives 2 and (0 + 1) / 2 gives 0; the middle stays within nStart..nEnd.
            ' Example on {10, 20, 30, 40} for 25 over 0..3: middle 2 (30), then 0..1 middle 0
            ' (10), then 1..1 middle 1 (20), then 2..1 is empty, giving 2 with bDefaultHigh, else
            ' 1.
            nMiddle = (nEnd + nStart) / 2
            If nValue < anValues(nMiddle) Then
                BinarySearchShort = BinarySearchShort(anValues, nValue, nStart, nMiddle - 1, bDefaultHigh)
            ElseIf nValue > anValues(nMiddle) Then
                BinarySearchShort = BinarySearchShort(anValues, nValue, nMiddle + 1, nEnd, bDefaultHigh)
            Else
                ' An exact match returns at once; with duplicate values this can be any of the
                ' equal elements, not necessarily the first.
                BinarySearchShort = nMiddle
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function SigExitName(ByVal lSig As Long) As String
        Const sPROC_NAME As String = "SigExitName"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Only bits 4 to 8 are kept and matched as one code against enuStops; Select Case
            ' takes the first matching case, and a zero field yields an empty string rather than a
            ' name.
            Dim eMask As enuStops = lSig And &H1F0

            Select Case eMask
                Case 0 '-- ignore code zero
                    SigExitName = ""
                Case enuStops.enuStopReversing
                    SigExitName = TL("Reversing Signal")
                Case enuStops.enuStopSystemDefined
                    SigExitName = TL("System-Defined")
                Case enuStops.enuStopFixedLoss
                    SigExitName = TL("Fixed Loss")
                Case enuStops.enuStopLossPivot
                    SigExitName = TL("Pivot Fixed Loss")
                Case enuStops.enuStopInactivity
                    SigExitName = TL("Inactivity")
                Case enuStops.enuStopFixedProfit
                    SigExitName = TL("Fixed Profit")
                Case enuStops.enuStopProfitPivot
                    SigExitName = TL("Pivot Profit")
                Case enuStops.enuStopProfitTrail
                    SigExitName = TL("Trailing Profit")
                Case enuStops.enuStopBreakEven
                    SigExitName = TL("Breakeven")
                Case enuStops.enuStopTrailPivot
                    SigExitName = TL("Trailing Pivot")
                Case enuStops.enuStopNextPivot
                    SigExitName = TL("Next Pivot Point")
                Case enuStops.enuStopMovAvgXOver
                    SigExitName = TL("MA Crossover")
                Case enuStops.enuStop2MovAvgXOver
                    SigExitName = TL("2MA Crossover")
                Case enuStops.enuStopUserDefined
                    SigExitName = TL("User Defined")
                Case enuStops.enuStopEights
                    SigExitName = TL("Rule of Eights")
                Case enuStops.enuStopNBar
                    SigExitName = TL("N-Bars")
                Case enuStops.enuStopTimeBoundary
                    SigExitName = TL("Time Boundary")
                Case enuStops.enuStopOptionExpiration
                    SigExitName = TL("Option Expiration")
                Case enuStops.enuStopPositionFixedLoss
                    SigExitName = TL("Position Fixed Loss")
                Case enuStops.enuStopPositionFixedProfit
                    SigExitName = TL("Position Fixed Profit")
                Case enuStops.enuStopPositionTrailing
                    SigExitName = TL("Position Fixed Trailing")
                Case enuStops.enuStopGENERATED
                    SigExitName = TL("Orders Block Generated")
                Case enuStops.enuStopTRADEPLAN
                    SigExitName = TL("Tradeplan Generated")
                ' All five exit bits set is the in-trade code.
                Case SIG_EXIT_MASK
                    SigExitName = TL("In Trade")
                Case Else
                    ' Unlisted codes show the full unmasked signal in decimal, not just the exit
                    ' field, before going through TL.
                    SigExitName = TL("EXIT-" & lSig)
            End Select

            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function SigOrderName(ByVal lSig As Long) As String
        Const sPROC_NAME As String = "SigOrderName"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim lMask As Long = lSig And SIG_ORDER_MASK
            ' A cancelled entry keeps its entry bit, so the canceled bit names the order alone.
            If (lSig And SIG_ORDER_CANCELED) <> 0 Then lMask = SIG_ORDER_CANCELED
            ' A value whose order bits match no single case, such as &H50000 (entry long plus exit
            ' long), yields "Unknown:" with the full value. Example: &H10000 gives the enter-long
            ' name and &H110000 the cancelled name. "N/A" is returned without TL.
            Select Case lMask
                Case 0
                    SigOrderName = "N/A"
                Case SIG_ORDER_ENTER_LONG
                    SigOrderName = TL("Enter Long")
                Case SIG_ORDER_ENTER_SHORT
                    SigOrderName = TL("Enter Short")
                Case SIG_ORDER_EXIT_LONG
                    SigOrderName = TL("Exit Long")
                Case SIG_ORDER_EXIT_SHORT
                    SigOrderName = TL("Exit Short")
                Case SIG_ORDER_CANCELED
                    SigOrderName = TL("Cancelled")
                Case Else
                    SigOrderName = TL("Unknown:" & lSig)
            End Select

            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function SigOrderTypeName(ByVal lSig As Long) As String
        Const sPROC_NAME As String = "SigOrderTypeName"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim lMask As Long = lSig And SIG_ORDER_TYPE_MASK
            ' The whole 4-bit field is compared as a number. Example: &H3010000 masks to &H3000000
            ' and gives the market-on-close name; the order bits below the field do not affect the
            ' result.
            Select Case lMask
                Case 0
                    SigOrderTypeName = "N/A"
                Case SIG_ORDER_STOPMARKET
                    SigOrderTypeName = TL("Stop Market")
                Case SIG_ORDER_STOPLIMIT
                    SigOrderTypeName = TL("Stop Limit")
                Case SIG_ORDER_MARKETONCLOSE
                    SigOrderTypeName = TL("Market Close")
                Case SIG_ORDER_MARKETONOPEN
                    SigOrderTypeName = TL("Market Open")
                Case SIG_ORDER_MARKETRANGE
                    SigOrderTypeName = TL("Market Range")
                Case SIG_ORDER_LIMITRANGE
                    SigOrderTypeName = TL("Limit Range")
                Case SIG_ORDER_TRADEPLAN
                    SigOrderTypeName = TL("Trade Plan")
                Case SIG_ORDER_ENDOFDATA
                    SigOrderTypeName = TL("End-of-data")
                Case Else
                    SigOrderTypeName = TL("Unknown:" & lSig)
            End Select

            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Sub TraceParams(ByVal sSystem As String, ByVal nNumParams As Integer, ByVal asNames() As String, ByVal afValues() As Single)
        Const sPROC_NAME As String = "TraceParams"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim n As Integer
            For n = 0 To nNumParams - 1
            Next n

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Sub

    Public Sub TraceSignals(ByVal sSymbol As String, ByVal sName As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal adDate() As Date, ByVal oSignals As CSignalsExBase)
        Const sPROC_NAME As String = "TraceSignals"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim alSig() As enuSignals
            Dim anRec() As Integer
            alSig = oSignals.ArrSignals
            anRec = oSignals.ArrRecordNumbers
            Dim n As Integer
            For n = 0 To oSignals.NumberOfSignals - 1
            Next n

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Sub

    Public Sub TraceSignals(ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal bVote As Boolean, ByVal bTracks As Boolean, ByVal bPassedOnly As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal adDate() As Date)
        Const sPROC_NAME As String = "TraceSignals"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim anSigStrength() As Short
            Dim alSig() As Integer
            Dim anRecs() As Integer
            Dim anFeatureWeight() As Short
            Dim bPassed, bActive As Boolean
            Dim n, nNumSig As Integer
            Dim sName As String
            Dim i As Integer
            Dim tVoteStats As TSTATS
            Dim tTypeStats As TypeSysStats
            alSig = Nothing
            anRecs = Nothing
            anSigStrength = Nothing
            anFeatureWeight = Nothing
            sName = vbNullString
            ' Nothing is queried from oSignals unless at least one of bVote and bTracks is True.
            If bVote = False And bTracks = False Then Exit Sub

            If bVote = True Then
                ' The voted statistics are fetched first, then VotedSignals supplies the number of
                ' voted signals for this periodicity and compression.
                oSignals.VotedStatistics(nPeriodicity, nCompression, tVoteStats)
                nNumSig = oSignals.VotedSignals(nPeriodicity, nCompression, anRecs, alSig, anSigStrength, anFeatureWeight)
                For n = 0 To nNumSig - 1
                Next n
            End If

            If bTracks = True Then
                For i = 0 To oSignals.NumTracks(nPeriodicity, nCompression) - 1
                    nNumSig = oSignals.TrackSignals(nPeriodicity, nCompression, i, sName, bPassed, bActive, 0, 0, anRecs, alSig, 0)
                    ' bPassedOnly = 0 compares the Boolean with zero and is True when bPassedOnly
                    ' is False, so with the filter off every track qualifies; with it on, only
                    ' tracks reported as passed or active get their statistics read.
                    If bPassedOnly = 0 Or bPassed = True Or bActive = True Then
                        oSignals.TrackStatistics(nPeriodicity, nCompression, i, dBTEndDate, tTypeStats)
                        For n = 0 To nNumSig - 1
                        Next n
                    End If
                Next i

            End If
            Exit Sub

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Sub


    Public Function SigMaskToString(ByVal nSig As Integer) As String
        Const sPROC_NAME As String = "SigMaskToString"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Each part ends in a comma, so the result keeps a trailing comma, and an empty result
            ' becomes "N/A". Bits outside the tested groups, such as reset, pending, trading and
            ' the order flags, add nothing on their own. Example: &H1010001 gives "LONG,ORDER: "
            ' followed by the enter-long name, ";", the stop-market name and ",".
            Dim sMask As String = ""

            If nSig And SIG_LONG Then sMask = sMask & "LONG,"
            If nSig And SIG_SHORT Then sMask = sMask & "SHORT,"
            If nSig And SIG_XLONG Then sMask = sMask & "XLONG,"
            If nSig And SIG_XSHORT Then sMask = sMask & "XSHORT,"
            If nSig And SIG_EXIT_MASK Then
                sMask = sMask & "EXIT: " & SigExitName(nSig) & ","
            End If
            If nSig And (SIG_ORDER_MASK Or SIG_ORDER_TYPE_MASK) Then
                sMask = sMask & "ORDER: " & SigOrderName(nSig) & ";" & SigOrderTypeName(nSig) & ","
            End If
            If sMask.Length = 0 Then sMask = "N/A"
            SigMaskToString = sMask

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function SigName(ByVal lSig As Integer, ByVal bIncludeExitName As Boolean) As String
        Const sPROC_NAME As String = "SigName"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Builds tags in fixed order, each followed by a space: the long group, the short
            ' group, then reset, enter, cancel and the order exits, then optionally the exit name.
            ' An empty string, not "N/A", means nothing matched. Example: &H4001 gives "LONG TL ".
            Dim sName, sExitName As String

            sName = ""
            sExitName = ""

            ' Each flag is tested by equality with its whole constant, and the cloaked codes are
            ' compared against the whole exit field.
            If (lSig And &H1) = &H1 Then sName = sName & "LONG "
            If (lSig And SIG_XLONG) = SIG_XLONG Then sName = sName & "XL "
            If (lSig And SIG_PENDING_LONG) = SIG_PENDING_LONG Then sName = sName & "PL "
            If (lSig And SIG_TRADING_LONG) = SIG_TRADING_LONG Then sName = sName & "TL "
            If (lSig And SIG_ORDER_ENTER_LONG) = SIG_ORDER_ENTER_LONG Then sName = sName & "OL "
            If (lSig And SIG_EXIT_MASK) = SIG_CLOAKED_LONG Then sName = sName & "CLOAKED-LONG "

            If (lSig And &H2) = &H2 Then sName = sName & "SHORT "
            If (lSig And SIG_XSHORT) = SIG_XSHORT Then sName = sName & "XS "
            If (lSig And SIG_PENDING_SHORT) = SIG_PENDING_SHORT Then sName = sName & "PS "
            If (lSig And SIG_TRADING_SHORT) = SIG_TRADING_SHORT Then sName = sName & "TS "
            If (lSig And SIG_ORDER_ENTER_SHORT) = SIG_ORDER_ENTER_SHORT Then sName = sName & "OS "
            If (lSig And SIG_EXIT_MASK) = SIG_CLOAKED_SHORT Then sName = sName & "CLOAKED-SHORT "

            If (lSig And &H4) = &H4 Then sName = sName & "RESET "
            If (lSig And &H8) = &H8 Then sName = sName & "ENTER "
            If (lSig And SIG_ORDER_CANCELED) = SIG_ORDER_CANCELED Then sName = sName & "CANCEL "
            If (lSig And SIG_ORDER_EXIT_LONG) = SIG_ORDER_EXIT_LONG Then sName = sName & "OX-L "
            If (lSig And SIG_ORDER_EXIT_SHORT) = SIG_ORDER_EXIT_SHORT Then sName = sName & "OX-S "

            If bIncludeExitName Then
                ' SigExitName returns an empty string for a zero exit field, so nothing is
                ' appended then.
                sExitName = SigExitName(lSig)
                If sExitName <> "" Then sName = sName & sExitName & " "
            End If

            Return sName

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : MaskSignal
    ' Purpose   : re-calculates the signal into the new systems mask
    ' Inputs    : nSig = signal to verify
    ' Return    : adjusted signal
    '----------------------------------------------------------------------------------------
    Public Function MaskSignal(ByVal nSig As Short) As Short
        Const sPROC_NAME As String = "MaskSignal"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim bReEnforcedLong, bReEnforcedShort As Boolean

            ' Maps a 16-bit signal to one ID code by priority: exactly SIG_NONETRIGGERED, then
            ' LONG, SHORT, trading long, trading short, then reinforcement (XLONG or cloaked long
            ' before XSHORT or cloaked short), then a real exit; anything else stays ID_NOSIG.
            ' Pending bits play no part.
            MaskSignal = ID_NOSIG

            If nSig = SIG_NONETRIGGERED Then  '-- have no pending or trading or signal, so it was just a dash, exit but not in trade;dash
                MaskSignal = ID_DASH
            ElseIf (nSig And SIG_LONG) = SIG_LONG Then
                MaskSignal = ID_LONG
            ElseIf (nSig And SIG_SHORT) = SIG_SHORT Then
                MaskSignal = ID_SHORT
            ElseIf (nSig And SIG_TRADING_LONG) = SIG_TRADING_LONG Then
                MaskSignal = ID_IN_LONG
            ElseIf (nSig And SIG_TRADING_SHORT) = SIG_TRADING_SHORT Then
                MaskSignal = ID_IN_SHORT
            Else
                ' Cloaked codes are consulted only once no direct or trading bit matched; &HA0
                ' alone yields ID_XLONG.
                bReEnforcedLong = (nSig And SIG_EXIT_MASK) = SIG_CLOAKED_LONG
                bReEnforcedShort = (nSig And SIG_EXIT_MASK) = SIG_CLOAKED_SHORT
                If (nSig And SIG_XLONG) = SIG_XLONG Or bReEnforcedLong Then
                    MaskSignal = ID_XLONG
                ElseIf (nSig And SIG_XSHORT) = SIG_XSHORT Or bReEnforcedShort Then
                    MaskSignal = ID_XSHORT
                ElseIf (nSig And SIG_EXIT_MASK) <> 0 And (nSig And SIG_EXIT_MASK) <> SIG_EXIT_MASK Then '-- exit but still in trade;cancel
                    MaskSignal = ID_EXIT
                End If
            End If

            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function MaskSignal(ByVal nSig As Integer, ByVal nDaysInSig As Integer) As Integer
        Const sPROC_NAME As String = "MaskSignal"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Differs from the Short overload: pending long and short are tested first and give
            ' ID_ENTER_LONG and ID_ENTER_SHORT; an order-enter bit counts like LONG or SHORT, but
            ' either gives ID_LONG or ID_SHORT only while the exit field is empty; cloaked codes
            ' are not recognized, so &HA0 alone ends as ID_EXIT.
            MaskSignal = ID_NOSIG

            If nSig = SIG_NONETRIGGERED Then  '-- have no pending or trading or signal, so it was just a dash, exit but not in trade;dash
                MaskSignal = ID_DASH
            ElseIf (nSig And SIG_PENDING_LONG) = SIG_PENDING_LONG Then
                MaskSignal = ID_ENTER_LONG
            ElseIf (nSig And SIG_PENDING_SHORT) = SIG_PENDING_SHORT Then
                MaskSignal = ID_ENTER_SHORT
            ElseIf ((nSig And SIG_LONG) = SIG_LONG Or (nSig And SIG_ORDER_ENTER_LONG) = SIG_ORDER_ENTER_LONG) And (nSig And SIG_EXIT_MASK) = 0 Then
                MaskSignal = ID_LONG
            ElseIf ((nSig And SIG_SHORT) = SIG_SHORT Or (nSig And SIG_ORDER_ENTER_SHORT) = SIG_ORDER_ENTER_SHORT) And (nSig And SIG_EXIT_MASK) = 0 Then
                MaskSignal = ID_SHORT
            ElseIf (nSig And SIG_TRADING_LONG) = SIG_TRADING_LONG Then
                MaskSignal = ID_IN_LONG
            ElseIf (nSig And SIG_TRADING_SHORT) = SIG_TRADING_SHORT Then
                MaskSignal = ID_IN_SHORT
            Else
                If (nSig And SIG_XLONG) = SIG_XLONG Then
                    MaskSignal = ID_XLONG
                ElseIf (nSig And SIG_XSHORT) = SIG_XSHORT Then
                    MaskSignal = ID_XSHORT
                ElseIf (nSig And SIG_EXIT_MASK) <> 0 And (nSig And SIG_EXIT_MASK) <> SIG_EXIT_MASK Then '-- exit but still in trade;cancel
                    MaskSignal = ID_EXIT
                End If
            End If

            Exit Function

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function MaskSignalName(ByVal nSig As Integer) As String
        Const sPROC_NAME As String = "MaskSignalName"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Maps the ID codes back to fixed English text that does not go through TL; ID_NOSIG
            ' and any value that is not an ID code give "No Signal".
            MaskSignalName = "No Signal"
            If nSig = ID_DASH Then
                MaskSignalName = "Dash"
            ElseIf nSig = ID_LONG Then
                MaskSignalName = "Long"
            ElseIf nSig = ID_SHORT Then
                MaskSignalName = "Short"
            ElseIf nSig = ID_IN_LONG Then
                MaskSignalName = "InLong"
            ElseIf nSig = ID_IN_SHORT Then
                MaskSignalName = "InShort"
            ElseIf nSig = ID_ENTER_LONG Then
                MaskSignalName = "Penging Long"
            ElseIf nSig = ID_ENTER_SHORT Then
                MaskSignalName = "Penging Short"
            ElseIf nSig = ID_XLONG Then
                MaskSignalName = "Re-enforced Long"
            ElseIf nSig = ID_XSHORT Then
                MaskSignalName = "Re-enforced Short"
            ElseIf nSig = ID_EXIT Then
                MaskSignalName = "Exit"
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function ConvertSignalToSignalEnum(ByVal lSignal As Integer, ByVal bLastbar As Boolean) As enuSignals
        Const sPROC_NAME As String = "ConvertSignalToSignalEnum"
        Dim sErrorDescription As String = String.Empty
        Try

            ' Off the last bar the result is just SignalEnum. On the last bar a pending direction
            ' from GetThePendingSignalType takes precedence, and some results are raw bit
            ' constants cast to enuSignals (pending long, pending short, pending exit, order
            ' canceled) rather than named members.
            If bLastbar = True Then
                Select Case GetThePendingSignalType(lSignal)
                    Case Is > 0
                        Return CType(SIG_PENDING_LONG, enuSignals)
                    Case Is < 0
                        Return CType(SIG_PENDING_SHORT, enuSignals)
                    Case Else 'IN_EXIT = 0
                        ' A real exit code here is nonzero, not the in-trade code and not the
                        ' reversing stop. Without an order-exit bit it is reported as a pending
                        ' exit; with one, the order is reported as canceled.
                        If (lSignal And SIG_EXIT_MASK) <> 0 AndAlso (lSignal And SIG_EXIT_MASK) <> SIG_EXIT_MASK AndAlso (lSignal And SIG_EXIT_MASK) <> enuStops.enuStopReversing Then
                            If (lSignal And SIG_ORDER_EXIT_MASK) = 0 Then
                                Return CType(SIG_PENDING_EXIT, enuSignals)
                            Else
                                Return CType(SIG_ORDER_CANCELED, enuSignals)
                            End If
                        ElseIf (lSignal And SIG_ORDER_ENTER_MASK) = SIG_ORDER_ENTER_LONG Then
                            Return enuSignals.enuSignalsLong
                        ElseIf (lSignal And SIG_ORDER_ENTER_MASK) = SIG_ORDER_ENTER_SHORT Then
                            Return enuSignals.enuSignalsShort
                        Else
                            Return SignalEnum(lSignal)
                        End If
                End Select
            Else
                Return SignalEnum(lSignal)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Function GetThePendingSignalType(ByVal lSig As Integer) As Integer
        Const sPROC_NAME As String = "GetThePendingSignalType"
        Dim sErrorDescription As String = String.Empty
        Try

            ' And binds tighter than Or, so each test reads: pending bit set, or the plain
            ' direction bit set without its order-enter bit; both operators evaluate every
            ' operand. Long is checked first, so a value matching both sides returns 1. Example:
            ' &H10001 returns 0 and &H2000 returns -1.
            If (lSig And SIG_PENDING_LONG) <> 0 Or (lSig And SIG_LONG) <> 0 And (lSig And SIG_ORDER_ENTER_LONG) = 0 Then
                Return 1
            ElseIf (lSig And SIG_PENDING_SHORT) <> 0 Or (lSig And SIG_SHORT) <> 0 And (lSig And SIG_ORDER_ENTER_SHORT) = 0 Then
                Return -1
            Else
                Return 0
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Function

    Public Sub DumpSignals(ByRef anSig() As Short, ByVal nNumRec As Short, ByVal sPath As String)
        Const sPROC_NAME As String = "DumpSignals"
        Dim sErrorDescription As String = String.Empty
        Try

            Dim nFileNumber As Integer

            ' Opens sPath for output, which replaces any existing file, and writes one line per
            ' record: the index padded to at least three digits, a colon and the value in hex.
            ' Negative Shorts print as four hex digits, so -32768 appears as 8000. nNumRec must
            ' not exceed the array length.
            nFileNumber = FreeFile()
            FileOpen(nFileNumber, sPath, OpenMode.Output)
            For n As Integer = 0 To nNumRec - 1
                PrintLine(nFileNumber, Format(n, "000") & ": " & Hex(anSig(n)))
            Next n
            FileClose(nFileNumber)

            Exit Sub

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorDescription)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrorDescription, False)
        End Try
    End Sub

End Module
