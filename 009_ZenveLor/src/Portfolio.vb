' Stores and restores trading orders as binary records, together with the trade plans attached to
' each order. COrderStrategy writes its scalar fields in a fixed order and then a count followed
' by that many COrderTradePlan records, each of which writes itself. The matching FromBinary
' methods must read fields in exactly the same order and widths, so any field added to one side
' must be added to the other at the same position. The date-aware overloads first do a plain read
' and then map stored record indices onto a new, sorted date series, returning False when a date
' cannot be found. Every method routes exceptions through FilterNativeException and LogError.
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices


''' <summary>
''' Holds one order's signal, entry and exit records and dates, fulcrum, profit figures and trade
''' plans; the Guid and MarshalAs attributes affect COM interop only, not the binary layout written
''' below.
''' </summary>
<Guid("555A268A-1FCC-4A0C-A1A4-327ED0CDEFDE")> Public Class COrderStrategy
    <MarshalAs(UnmanagedType.BStr)> Public sSource As String
    <MarshalAs(UnmanagedType.VariantBool)> Public bMechanical As Boolean
    <MarshalAs(UnmanagedType.VariantBool)> Public bLong As Boolean
    Public nADV As Short
    Public nSigEntryRec As Integer
    Public dSigEntryDate As Date
    Public nSigEntryMask As Integer
    Public nEntryRec As Integer
    Public nEntryMask As Integer
    Public nEntryExecution As Integer
    Public fEntryValue As Single
    Public dEntryDate As Date
    Public fEntryExchangeRate As Single
    Public fEntrySignalRank As Single
    'Hyphothetical
    Public nSigExitRec As Integer
    Public dSigExitDate As Date
    Public nSigExitMask As Integer
    Public nExitRec As Integer
    Public nExitMask As Integer
    Public nExitExecution As Integer
    Public fExitValue As Single
    Public dExitDate As Date
    Public fExitExchangeRate As Single
    Public nFulcrumRec As Integer
    Public nFulcrumDirection As Integer
    Public nFulcrumEndRec As Integer
    Public fProfitPctGross As Single
    Public fProfitPctNet As Single
    Public fAPR As Single
    Public fMargin As Single
    ''' <summary>
    ''' The stop arrays, dStopPrice and dLimitPrice are not written by ToBinary, so after a binary
    ''' round trip they keep whatever the new instance holds.
    ''' </summary>
    Public asStops() As String
    Public afStopLevels() As Single
    Public abStopActive() As Boolean
    Public dStopPrice As Double
    Public dLimitPrice As Double
    Public fHighestHigh As Single
    Public fLowestLow As Single
    'PairTrading
    Public fEntryPairPrice1 As Single
    Public fEntryPairPrice2 As Single
    Public fExitPairPrice1 As Single
    Public fExitPairPrice2 As Single

    ''' <summary>
    ''' Written as a count plus records; a Nothing array is stored as count 0 and read back as an
    ''' empty array rather than Nothing.
    ''' </summary>
    Public aoOrderTradePlan As COrderTradePlan()

    ''' <summary>
    ''' Writes the record field by field; FromBinary(BinaryReader, CConditionManager) reads the same
    ''' sequence back, so the two lists must stay in step.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As BinaryWriter, _
                          ByVal oConditionsMgr As CConditionManager)

        ' Handed to FilterNativeException, and its text after filtering is appended to the logged
        ' stack trace.
        Dim sZone As String = String.Empty

        Try

            ' sSource uses the custom single-byte length prefix from StringToBinary, while trade
            ' plans use BinaryWriter's own string format.
            StringToBinary(sSource, oBin)
            oBin.Write(bMechanical)
            oBin.Write(bLong)
            oBin.Write(nADV)
            oBin.Write(nSigEntryRec)
            ' Dates are stored as UTC OLE Automation doubles so they read back the same local time
            ' wherever the reader runs.
            oBin.Write(dSigEntryDate.ToUniversalTime.ToOADate())
            oBin.Write(nSigEntryMask)
            oBin.Write(nEntryRec)
            oBin.Write(nEntryMask)
            oBin.Write(nEntryExecution)
            oBin.Write(fEntryValue)
            oBin.Write(dEntryDate.ToUniversalTime.ToOADate())
            oBin.Write(fEntryExchangeRate)
            oBin.Write(fEntrySignalRank)
            oBin.Write(nSigExitRec)
            oBin.Write(dSigExitDate.ToUniversalTime.ToOADate())
            oBin.Write(nSigExitMask)
            oBin.Write(nExitRec)
            oBin.Write(nExitMask)
            oBin.Write(nExitExecution)
            oBin.Write(fExitValue)
            oBin.Write(dExitDate.ToUniversalTime.ToOADate())
            oBin.Write(fExitExchangeRate)
            oBin.Write(nFulcrumRec)
            oBin.Write(nFulcrumDirection)
            oBin.Write(nFulcrumEndRec)
            oBin.Write(fProfitPctGross)
            oBin.Write(fProfitPctNet)
            oBin.Write(fAPR)
            oBin.Write(fMargin)
            oBin.Write(fHighestHigh)
            oBin.Write(fLowestLow)
            oBin.Write(fEntryPairPrice1)
            oBin.Write(fEntryPairPrice2)
            oBin.Write(fExitPairPrice1)
            oBin.Write(fExitPairPrice2)

            ' Writing 0 keeps the layout readable by FromBinary, which always expects a count
            ' here.
            If aoOrderTradePlan Is Nothing Then
                oBin.Write(0)
            Else
                oBin.Write(aoOrderTradePlan.Length)
                For i As Integer = 0 To aoOrderTradePlan.Length - 1
                    ' Each plan writes a variable-length record (strings, optional CSymbolX), so
                    ' plans can only be read back sequentially.
                    aoOrderTradePlan(i).ToBinary(oBin, oConditionsMgr)
                Next
            End If
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the layout written by ToBinary; any mismatch in order or width shifts every later
    ''' field.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader, ByVal oConditionsMgr As CConditionManager)

        Dim sZone As String = String.Empty

        Try

            sSource = StringFromBinary(oBin)
            bMechanical = oBin.ReadBoolean
            bLong = oBin.ReadBoolean
            nADV = oBin.ReadInt16
            nSigEntryRec = oBin.ReadInt32
            ' FromOADate yields an Unspecified kind, which ToLocalTime treats as UTC, reversing
            ' the ToUniversalTime used when writing.
            dSigEntryDate = DateTime.FromOADate(oBin.ReadDouble).ToLocalTime
            nSigEntryMask = oBin.ReadInt32
            nEntryRec = oBin.ReadInt32
            nEntryMask = oBin.ReadInt32
            nEntryExecution = oBin.ReadInt32
            fEntryValue = oBin.ReadSingle
            dEntryDate = DateTime.FromOADate(oBin.ReadDouble).ToLocalTime
            fEntryExchangeRate = oBin.ReadSingle
            fEntrySignalRank = oBin.ReadSingle
            nSigExitRec = oBin.ReadInt32
            dSigExitDate = DateTime.FromOADate(oBin.ReadDouble).ToLocalTime
            nSigExitMask = oBin.ReadInt32
            nExitRec = oBin.ReadInt32
            nExitMask = oBin.ReadInt32
            nExitExecution = oBin.ReadInt32
            fExitValue = oBin.ReadSingle
            dExitDate = DateTime.FromOADate(oBin.ReadDouble).ToLocalTime
            fExitExchangeRate = oBin.ReadSingle
            nFulcrumRec = oBin.ReadInt32
            nFulcrumDirection = oBin.ReadInt32
            nFulcrumEndRec = oBin.ReadInt32
            fProfitPctGross = oBin.ReadSingle
            fProfitPctNet = oBin.ReadSingle
            fAPR = oBin.ReadSingle
            fMargin = oBin.ReadSingle
            fHighestHigh = oBin.ReadSingle
            fLowestLow = oBin.ReadSingle
            fEntryPairPrice1 = oBin.ReadSingle
            fEntryPairPrice2 = oBin.ReadSingle
            fExitPairPrice1 = oBin.ReadSingle
            fExitPairPrice2 = oBin.ReadSingle

            ' A negative count is rejected before ReDim; on a seekable stream the count is also
            ' bounded by the remaining bytes, since each plan takes at least one byte.
            Dim nCount As Integer = oBin.ReadInt32
            If nCount < 0 Then
                Throw New InvalidDataException("Invalid trade plan count.")
            End If
            If oBin.BaseStream.CanSeek AndAlso _
               nCount > oBin.BaseStream.Length - oBin.BaseStream.Position Then
                Throw New InvalidDataException("Trade plan count exceeds remaining data.")
            End If
            ' With nCount = 0 this becomes ReDim (-1), giving an empty array.
            ReDim aoOrderTradePlan(nCount - 1)

            For i As Integer = 0 To nCount - 1
                aoOrderTradePlan(i) = New COrderTradePlan
                aoOrderTradePlan(i).FromBinary(oBin, oConditionsMgr)
            Next
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the order, then remaps its record indices from the series it was saved against
    ''' (adOriginalDates) onto adActualDates, which must be sorted ascending for the binary
    ''' searches. Returns False as soon as any required date is missing from the new series, and
    ''' also when an exception is caught, since the function then ends without a Return.
    ''' </summary>
    Public Function FromBinary(ByVal oBin As BinaryReader, _
                                  ByVal adOriginalDates() As Date, _
                                  ByVal adActualDates() As Date, _
                                  ByVal oConditionsMgr As CConditionManager) As Boolean

        Dim sZone As String = String.Empty

        Try

            'we ignore the condition mgr for now their implemented as text so they will be the same
            FromBinary(oBin, oConditionsMgr)

            'GET TEST ENTRY/EXIT
            nSigEntryRec = ConvertDateIndex(nSigEntryRec, adOriginalDates, adActualDates)
            If nSigEntryRec < 0 Then Return False
            ' Example: nEntryRec = 5 and adOriginalDates(5) sits at position 3 of adActualDates,
            ' so nEntryRec becomes 3 and the date is taken from adActualDates(3). Each of the four
            ' entry and exit indices is mapped this way, and the stored dates are replaced from
            ' the new series.
            dSigEntryDate = adActualDates(nSigEntryRec)
            nEntryRec = ConvertDateIndex(nEntryRec, adOriginalDates, adActualDates)
            If nEntryRec < 0 Then Return False
            dEntryDate = adActualDates(nEntryRec)
            nSigExitRec = ConvertDateIndex(nSigExitRec, adOriginalDates, adActualDates)
            If nSigExitRec < 0 Then Return False
            dSigExitDate = adActualDates(nSigExitRec)
            nExitRec = ConvertDateIndex(nExitRec, adOriginalDates, adActualDates)
            If nExitRec < 0 Then Return False
            dExitDate = adActualDates(nExitRec)

            'GET FULCRUM
            If nFulcrumRec > 0 Then
                ' Fulcrum indices are only remapped when greater than zero, so 0 or negative
                ' values pass through unchanged; the end index is only considered when the start
                ' index was remapped.
                nFulcrumRec = ConvertDateIndex(nFulcrumRec, adOriginalDates, adActualDates)
                If nFulcrumRec < 0 Then Return False
                If nFulcrumEndRec > 0 Then
                    nFulcrumEndRec = ConvertDateIndex(nFulcrumEndRec, adOriginalDates, adActualDates)
                    If nFulcrumEndRec < 0 Then Return False
                End If
            End If

            ' Trade plans are only checked, not altered; their dDate must match an entry of
            ' adActualDates exactly, time of day included.
            If aoOrderTradePlan Is Nothing = False Then
                For i As Integer = 0 To aoOrderTradePlan.Length - 1
                    Dim nIndex As Integer = Array.BinarySearch(adActualDates, aoOrderTradePlan(i).dDate)
                    If nIndex < 0 Then Return False
                Next
            End If

            ' Reached only when every mapped index and every plan date was found.
            Return True

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Function


    ''' <summary>
    ''' Writes a one-byte length followed by the characters in the writer's encoding;
    ''' StringFromBinary reads this format back.
    ''' </summary>
    Public Shared Sub StringToBinary(ByVal sString As String, _
                                     ByVal oBin As BinaryWriter)
        Dim sZone As String = String.Empty

        Try
            ' CByte throws OverflowException for strings longer than 255 characters, and a Nothing
            ' string throws before anything is written; either exception goes to the filter.
            oBin.Write(CByte(sString.Length))
            oBin.Write(sString.ToCharArray)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing if an exception is caught, since the function then ends without a Return.
    ''' </summary>
    Public Shared Function StringFromBinary(ByVal oBin As BinaryReader) As String
        Dim sZone As String = String.Empty

        Try

            Dim nLength As Byte = oBin.ReadByte
            ' ReadChars decodes nLength characters, not bytes, which matches the character count
            ' written by StringToBinary; the Char array is converted to String on return.
            Return oBin.ReadChars(nLength)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Function

    ''' <summary>
    ''' Finds the date at nIndex in adSourceDates and returns its position in adDestinationDates, or
    ''' -1 when nIndex is out of range or the date is absent.
    ''' </summary>
    Public Shared Function ConvertDateIndex(ByVal nIndex As Integer, _
                                            ByVal adSourceDates() As Date, _
                                            ByVal adDestinationDates() As Date) As Integer
        Dim sZone As String = String.Empty

        Try

            If nIndex < 0 OrElse nIndex >= adSourceDates.Length Then Return -1

            ' Array.BinarySearch needs adDestinationDates sorted ascending and returns a negative
            ' value when there is no exact match.
            Dim nDestIndex As Integer = Array.BinarySearch(adDestinationDates, adSourceDates(nIndex))
            If nDestIndex < 0 Then Return -1
            If nDestIndex < 0 Or nDestIndex >= adDestinationDates.Length Then Return -1
            Return nDestIndex

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Function

End Class


''' <summary>
''' One leg of an order's trade plan; nStep and nLegID allow several legs, and a leg on another
''' symbol carries that symbol in oTradeOnSymbolX.
''' </summary>
<Guid("1C2385D2-75AA-450B-BFEC-DAE325F153D5")> Public Class COrderTradePlan
    Public sSymbol As String
    Public sCountry As String
    Public sExchange As String
    Public nSymbolType As enuSymbolType
    Public fQuantity As Single
    Public nOrderType As IOrder.enuOrderType
    Public nOrderEvent As IOrder.enuOrderEvent
    Public nTBO As Integer
    Public dDate As Date
    Public fPrice As Single
    Public fUnderlyerPrice As Single
    Public fCommissions As Single
    Public dMargin As Double
    Public fExchangeRate As Single
    <MarshalAs(UnmanagedType.BStr)> Public sCondition As String
    'added ability for multi-legged trades
    Public nStep As Short
    Public nLegID As Short
    Public bMainSymbol As Boolean
    Public oTradeOnSymbolX As CSymbolX
    Public dPriceFactor As Double
    Public dStopPrice As Double
    Public dLimitPrice As Double

    ''' <summary>
    ''' Defaulting to the main symbol means a new plan needs no CSymbolX to be serialised or cloned.
    ''' </summary>
    Sub New()
        bMainSymbol = True
    End Sub

    Public Sub ToBinary(ByVal oBin As BinaryWriter, _
                            ByVal oConditionMgr As CConditionManager)

        Dim sZone As String = String.Empty

        Try
            ' BinaryWriter.Write(String) adds its own length prefix and throws on Nothing, so the
            ' three symbol strings and sCondition must be set before writing.
            oBin.Write(sSymbol)
            oBin.Write(sCountry)
            oBin.Write(sExchange)
            ' Enums are stored at fixed widths (Int32, Int16, Int16) that FromBinary reads back at
            ' the same widths.
            oBin.Write(CInt(nSymbolType))
            oBin.Write(fQuantity)
            oBin.Write(CShort(nOrderType))
            oBin.Write(CShort(nOrderEvent))
            oBin.Write(nTBO)
            oBin.Write(dDate.ToUniversalTime.ToOADate())
            oBin.Write(fPrice)
            oBin.Write(fUnderlyerPrice)
            oBin.Write(fCommissions)
            oBin.Write(fExchangeRate)
            oBin.Write(dMargin)
            oBin.Write(sCondition)
            oBin.Write(nStep)
            oBin.Write(nLegID)
            oBin.Write(bMainSymbol)
            ' The CSymbolX block is only present when bMainSymbol is False, so the reader must
            ' check the flag before reading it; oTradeOnSymbolX must be set in that case.
            If bMainSymbol = False Then
                oTradeOnSymbolX.ToBinary(oBin)
            End If
            oBin.Write(dPriceFactor)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the layout written by ToBinary, creating a new CSymbolX only when the stored flag says
    ''' the leg is on another symbol.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader, _
                                  ByVal oConditionMgr As CConditionManager)

        Dim sZone As String = String.Empty

        Try

            sSymbol = oBin.ReadString
            sCountry = oBin.ReadString
            sExchange = oBin.ReadString
            nSymbolType = CType(oBin.ReadInt32, enuSymbolType)
            fQuantity = oBin.ReadSingle
            nOrderType = CType(oBin.ReadInt16, IOrder.enuOrderType)
            nOrderEvent = CType(oBin.ReadInt16, IOrder.enuOrderEvent)
            nTBO = oBin.ReadInt32
            ' Restores the local time from the stored UTC value, as in COrderStrategy.
            dDate = DateTime.FromOADate(oBin.ReadDouble).ToLocalTime
            fPrice = oBin.ReadSingle
            fUnderlyerPrice = oBin.ReadSingle
            fCommissions = oBin.ReadSingle
            fExchangeRate = oBin.ReadSingle
            dMargin = oBin.ReadDouble
            sCondition = oBin.ReadString
            nStep = oBin.ReadInt16
            nLegID = oBin.ReadInt16
            bMainSymbol = oBin.ReadBoolean
            If bMainSymbol = False Then
                oTradeOnSymbolX = New CSymbolX
                oTradeOnSymbolX.FromBinary(oBin)
            End If
            dPriceFactor = oBin.ReadDouble()
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the plan and reports whether its dDate exists in adActualDates, which must be sorted;
    ''' the date is not remapped and adOriginalDates is not used. An exception that is caught leaves
    ''' the result False.
    ''' </summary>
    Public Function FromBinary(ByVal oBin As BinaryReader, _
                                  ByVal adOriginalDates() As Date, _
                                  ByVal adActualDates() As Date, _
                                  ByVal oConditionsMgr As CConditionManager) As Boolean
        Dim sZone As String = String.Empty

        Try
            'we ignore the condition mgr for now their implemented as text so they will be the same
            FromBinary(oBin, oConditionsMgr)

            'GET DATE
            Dim nIndex As Integer = Array.BinarySearch(adActualDates, dDate)
            ' Any non-negative index means an exact date match.
            If nIndex < 0 Then Return False

            Return (nIndex >= 0)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Function

    ''' <summary>
    ''' Copies each serialised field into a new plan; strings are shared as they are immutable,
    ''' dStopPrice and dLimitPrice are not copied, and the CSymbolX is cloned rather than shared.
    ''' </summary>
    Public Function Clone() As COrderTradePlan
        Dim sZone As String = String.Empty

        Try
            Dim oMirror As New COrderTradePlan
            oMirror.sSymbol = sSymbol
            oMirror.sCountry = sCountry
            oMirror.sExchange = sExchange
            oMirror.nSymbolType = nSymbolType
            oMirror.fQuantity = fQuantity
            oMirror.nOrderType = nOrderType
            oMirror.nOrderEvent = nOrderEvent
            oMirror.nTBO = nTBO
            oMirror.dDate = dDate
            oMirror.fPrice = fPrice
            oMirror.fUnderlyerPrice = fUnderlyerPrice
            oMirror.fCommissions = fCommissions
            oMirror.fExchangeRate = fExchangeRate
            oMirror.dMargin = dMargin
            oMirror.sCondition = sCondition
            oMirror.nStep = nStep
            oMirror.nLegID = nLegID
            oMirror.dPriceFactor = dPriceFactor
            oMirror.bMainSymbol = bMainSymbol
            If bMainSymbol = False Then
                ' Cloning only on the non-main path mirrors ToBinary, so a main-symbol plan never
                ' touches oTradeOnSymbolX.
                oMirror.oTradeOnSymbolX = oTradeOnSymbolX.Clone
            End If
            Return oMirror
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sZone)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sZone, False)
        End Try
    End Function


End Class
