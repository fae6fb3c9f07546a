' Defines COM-visible value types for strategy-finder runs, simulation parameter lists,
' per-strategy statistics and finder settings, plus two stack holders. Most types have a ToBinary
' and FromBinary pair that writes fields to a BinaryWriter and reads them back in exactly the same
' order. Composite types nest by calling each element's own ToBinary or FromBinary, and each array
' is written as an Int32 count followed by its elements, so a stream can only be read sequentially
' from its start. Every method wraps its body in a Try whose filter calls FilterNativeException
' and then logs through LogError. The settings type adds an ordered field-by-field CompareTo, and
' the stack holders offer Destroy to empty their storage.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Serialized as exactly 16 bytes: two 8-byte OLE Automation doubles, begin date first.
''' </summary>
<StructLayout(LayoutKind.Sequential)> <Guid("56FE8F81-B6E7-4B96-B521-A255390C14BB")> Public Structure TypeHotStrategyFinderBin
    Public dDateBegin As Date
    Public dDateEnd As Date

    ''' <summary>
    ''' ToOADate turns each Date into a Double whose integer part counts days and whose fraction is
    ''' the time of day; FromOADate rounds back to the nearest millisecond, so finer ticks do not
    ''' survive a round trip.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        ' Passed to FilterNativeException in the exception filter and then appended to the logged
        ' stack text.
        Dim sNativeStackTrace As String = String.Empty
        Try
            oBin.Write(dDateBegin.ToOADate)
            oBin.Write(dDateEnd.ToOADate)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
        sNativeStackTrace)
            ' Runs only when the filter returns True; otherwise the exception propagates to the
            ' caller. LogError receives the managed stack followed by the native stack text.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeStackTrace As String = String.Empty
        Try
            ' Order must match ToBinary; swapping these reads would swap the two dates without any
            ' error.
            dDateBegin = Date.FromOADate(oBin.ReadDouble)
            dDateEnd = Date.FromOADate(oBin.ReadDouble)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
        sNativeStackTrace)
            ' Fields read before a failure keep their new values, so a failed read can leave the
            ' structure partly filled.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

''' <summary>
''' Stores a string and a value.  Used for passing the parameters from
''' VB.NET objects over to the COM embedded VTTesla object.
''' </summary>
<Guid("C05C49FD-9EEF-48EE-BC41-13369B87DADE"), StructLayout(LayoutKind.Sequential)> _
Public Structure TypeSimulationParams
    ''' <summary>
    ''' ToBinary loops on this count rather than on the array lengths, so both arrays must hold at
    ''' least nNumParams elements before writing.
    ''' </summary>
    Public nNumParams As Integer
    Public asNames() As String
    Public afValues() As Single

    ''' <summary>
    ''' Allocates new arrays instead of sharing the source's references, so later element changes on
    ''' either structure do not reach the other. A source array that is Nothing leaves this
    ''' structure's array as it was, and the count is copied last.
    ''' </summary>
    Public Sub CopyFrom(ByVal tFromParams As TypeSimulationParams)
        Dim sNativeStackTrace As String = String.Empty
        Try
            If tFromParams.asNames IsNot Nothing Then
                ' A zero-length source gives ReDim asNames(-1), which is an empty array rather
                ' than Nothing.
                ReDim asNames(tFromParams.asNames.Length - 1)
                Array.Copy(tFromParams.asNames, asNames, tFromParams.asNames.Length)
            End If

            If tFromParams.afValues IsNot Nothing Then
                ReDim afValues(tFromParams.afValues.Length - 1)
                Array.Copy(tFromParams.afValues, afValues, tFromParams.afValues.Length)
            End If

            nNumParams = tFromParams.nNumParams

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
           sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub


    ''' <summary>
    ''' Layout is an Int32 count followed by interleaved name/value pairs; for example two
    ''' parameters ("A", 1.5) and ("B", 2) write 2, "A", 1.5, "B", 2.
    ''' </summary>
    Public Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        Dim i As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            oWriter.Write(nNumParams)
            For i = 0 To nNumParams - 1
                ' BinaryWriter writes a length-prefixed string and throws ArgumentNullException on
                ' Nothing, so every name within the count must be set.
                oWriter.Write(asNames(i))
                oWriter.Write(afValues(i))
            Next i

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
 sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
        Dim i As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            ' A count of 0 turns into ReDim (-1), giving two empty arrays and skipping the loop.
            nNumParams = oReader.ReadInt32()
            ReDim asNames(nNumParams - 1)
            ReDim afValues(nNumParams - 1)
            For i = 0 To nNumParams - 1
                ' Reads must stay interleaved name-then-value to match ToBinary; ReadString
                ' consumes the length prefix that Write(String) produced.
                asNames(i) = oReader.ReadString()
                afValues(i) = oReader.ReadSingle()
            Next i

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
          sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

''' <summary>
''' Six arrays and four dates are written in a fixed order: date list, four period dates, bins, bin
''' maximums, bin minimums, results, plot flags.
''' </summary>
<Guid("BF418ABE-14B5-4754-9D7E-C5C09E23769E"), StructLayout(LayoutKind.Sequential)> _
Public Structure TypeHotStrategyFinderRunResults
    Public adDate() As Date
    Public dBTStartDate As Date
    Public dBTEndDate As Date
    Public dFTStartDate As Date
    Public dFTEndDate As Date
    Public atBins() As TypeHotStrategyFinderBin
    Public afBinMaxValues() As Single
    Public afBinMinValues() As Single
    Public atResults() As TypeHotStrategyFinderResults

    Public abPlot() As Boolean

    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        Dim i As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            ' A Nothing array is written as count 0, so after a round trip Nothing and empty look
            ' the same to the reader.
            If adDate IsNot Nothing Then
                oBin.Write(adDate.Length)
                For i = 0 To adDate.Length - 1
                    ' Each date costs 8 bytes as an OLE Automation double.
                    oBin.Write(adDate(i).ToOADate)
                Next
            Else
                oBin.Write(0)
            End If

            ' These four doubles have no count prefix; FromBinary reads them right after the date
            ' list.
            oBin.Write(dBTStartDate.ToOADate)
            oBin.Write(dBTEndDate.ToOADate)
            oBin.Write(dFTStartDate.ToOADate)
            oBin.Write(dFTEndDate.ToOADate)

            If atBins IsNot Nothing Then
                oBin.Write(atBins.Length)
                For i = 0 To atBins.Length - 1
                    ' Each bin appends its fixed 16 bytes.
                    atBins(i).ToBinary(oBin)
                Next
            Else
                oBin.Write(0)
            End If

            If afBinMaxValues IsNot Nothing Then
                oBin.Write(afBinMaxValues.Length)
                For i = 0 To afBinMaxValues.Length - 1
                    oBin.Write(afBinMaxValues(i))
                Next
            Else
                oBin.Write(0)
            End If

            If afBinMinValues IsNot Nothing Then
                oBin.Write(afBinMinValues.Length)
                For i = 0 To afBinMinValues.Length - 1
                    oBin.Write(afBinMinValues(i))
                Next
            Else
                oBin.Write(0)
            End If

            If atResults IsNot Nothing Then
                oBin.Write(atResults.Length)
                For i = 0 To atResults.Length - 1
                    ' Each result record has a variable length (a string plus two counted arrays),
                    ' so later data has no fixed offset.
                    atResults(i).ToBinary(oBin)
                Next
            Else
                oBin.Write(0)
            End If

            If abPlot IsNot Nothing Then
                oBin.Write(abPlot.Length)
                For i = 0 To abPlot.Length - 1
                    ' BinaryWriter stores each Boolean as a single byte.
                    oBin.Write(abPlot(i))
                Next
            Else
                oBin.Write(0)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
           sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeStackTrace As String = String.Empty
        Try
            Dim i, l As Integer
            Dim nSize As Integer
            Dim nSize2 As Integer

            ' A count of zero or less skips ReDim, leaving the field unchanged: Nothing on a fresh
            ' structure, or the previous array if the structure is reused.
            nSize = oBin.ReadInt32()
            If nSize > 0 Then
                ReDim adDate(nSize - 1)
                For i = 0 To nSize - 1
                    adDate(i) = Date.FromOADate(oBin.ReadDouble())
                Next
            End If

            dBTStartDate = Date.FromOADate(oBin.ReadDouble())
            dBTEndDate = Date.FromOADate(oBin.ReadDouble())
            dFTStartDate = Date.FromOADate(oBin.ReadDouble())
            dFTEndDate = Date.FromOADate(oBin.ReadDouble())

            nSize = oBin.ReadInt32
            If nSize > 0 Then
                ReDim atBins(nSize - 1)
                For i = 0 To nSize - 1
                    ' Calling FromBinary on an array element fills that element in place, because
                    ' an array element is a variable; copying it to a local first would fill only
                    ' the copy.
                    atBins(i).FromBinary(oBin)
                Next
            End If

            nSize2 = oBin.ReadInt32
            If nSize2 > 0 Then
                ReDim afBinMaxValues(nSize2 - 1)
                For l = 0 To nSize2 - 1
                    afBinMaxValues(l) = oBin.ReadSingle()
                Next
            End If

            nSize2 = oBin.ReadInt32()
            If nSize2 > 0 Then
                ReDim afBinMinValues(nSize2 - 1)
                For l = 0 To nSize2 - 1
                    afBinMinValues(l) = oBin.ReadSingle()
                Next
            End If

            ' Each result is read by its own FromBinary, which consumes its string, rank,
            ' cumulative stats and two counted arrays in turn.
            nSize = oBin.ReadInt32
            If nSize > 0 Then
                ReDim atResults(nSize - 1)
                For i = 0 To nSize - 1
                    atResults(i).FromBinary(oBin)
                Next
            End If

            nSize = oBin.ReadInt32()
            If nSize > 0 Then
                ReDim abPlot(nSize - 1)
                For i = 0 To nSize - 1
                    abPlot(i) = oBin.ReadBoolean()
                Next
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
           sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

<Guid("448ABD85-3525-4B95-BB7E-40094A1A7079"), StructLayout(LayoutKind.Sequential)> _
Public Structure TypeHotStrategyFinderStats
    ''' <summary>
    ''' Serialized as a fixed 32 bytes: one Single, three Int32 values, then four Singles.
    ''' </summary>
    Public fPPTNT As Single
    Public nNT As Integer
    Public nNL As Integer
    Public nNS As Integer
    Public fHR As Single
    Public fAPR As Single
    Public fPPT As Single
    Public fPPercent As Single

    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        Dim sNativeStackTrace As String = String.Empty
        Try
            ' Write order here is the read order in FromBinary; both must change together.
            oBin.Write(fPPTNT)
            oBin.Write(nNT)
            oBin.Write(nNL)
            oBin.Write(nNS)
            oBin.Write(fHR)
            oBin.Write(fAPR)
            oBin.Write(fPPT)
            oBin.Write(fPPercent)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                      sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeStackTrace As String = String.Empty
        Try
            fPPTNT = oBin.ReadSingle()
            nNT = oBin.ReadInt32()
            nNL = oBin.ReadInt32()
            nNS = oBin.ReadInt32()
            fHR = oBin.ReadSingle()
            fAPR = oBin.ReadSingle()
            fPPT = oBin.ReadSingle()
            fPPercent = oBin.ReadSingle()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                      sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

<Guid("687A64C1-6456-42EA-8CBD-D319C12E4401"), StructLayout(LayoutKind.Sequential)> _
Public Structure TypeHotStrategyFinderResults
    ''' <summary>
    ''' Must not be Nothing when ToBinary runs, since BinaryWriter.Write(String) rejects Nothing.
    ''' </summary>
    Public sStrategy As String
    Public nRank As Integer
    Public tCumulativeStats As TypeHotStrategyFinderStats
    Public atBinStats() As TypeHotStrategyFinderStats
    Public afBinStatValues() As Single

    Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter)
        Dim i, j As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            oBin.Write(sStrategy)
            oBin.Write(nRank)
            ' The cumulative stats occupy a fixed 32 bytes between the rank and the first count.
            tCumulativeStats.ToBinary(oBin)

            ' Nothing is written as count 0, matching the other counted arrays in this file.
            If atBinStats IsNot Nothing Then
                oBin.Write(atBinStats.Length)
                For i = 0 To atBinStats.Length - 1
                    atBinStats(i).ToBinary(oBin)
                Next
            Else
                oBin.Write(0)
            End If

            If afBinStatValues IsNot Nothing Then
                oBin.Write(afBinStatValues.Length)
                For j = 0 To afBinStatValues.Length - 1
                    oBin.Write(afBinStatValues(j))
                Next
            Else
                oBin.Write(0)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                      sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    Public Sub FromBinary(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeStackTrace As String = String.Empty
        Try
            Dim nSizeBinStats As Integer
            Dim nSizeValues As Integer
            Dim i, j As Integer

            ' Reads the length-prefixed string written by ToBinary.
            sStrategy = oBin.ReadString
            nRank = oBin.ReadInt32()
            tCumulativeStats.FromBinary(oBin)

            ' A non-positive count leaves atBinStats as it was.
            nSizeBinStats = oBin.ReadInt32()
            If nSizeBinStats > 0 Then
                ReDim atBinStats(nSizeBinStats - 1)
                For i = 0 To nSizeBinStats - 1
                    atBinStats(i).FromBinary(oBin)
                Next
            End If

            nSizeValues = oBin.ReadInt32()
            If nSizeValues > 0 Then
                ReDim afBinStatValues(nSizeValues - 1)
                For j = 0 To nSizeValues - 1
                    afBinStatValues(j) = oBin.ReadSingle()
                Next
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                      sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

<Guid("0D0631CD-31D8-423E-9495-6569191BA2A2"), StructLayout(LayoutKind.Sequential)> _
Public Structure TSTATS
    Public sig As Integer
    Public sigOP As Integer
    Public sigUnMasked As Integer
    Public adv As Short
    ''' <summary>
    ''' When this structure is marshaled to unmanaged code, the string crosses as a COM BSTR.
    ''' </summary>
    <MarshalAs(UnmanagedType.BStr)> Public sStrategy As String


    'tests
    Public fATR As Single
    Public nAdvCutoff As Short

    'backtest closed reports stats
    Public StatsRec As Integer
    Public dBTBeginDate As Date
    Public dBTEndDate As Date
    Public BTBegin As Integer
    Public BTLength As Integer
    Public FTBegin As Integer
    Public FTLength As Integer
    Public bthr As Integer
    Public btsr As Single
    Public btapr As Single
    Public btnp As Single
    Public fBTAvgPerTrade As Single
    Public btnl As Integer
    Public btns As Integer
    Public btnt As Integer
    Public btpl As Integer
    Public btps As Integer
    Public btpt As Integer
    Public btzs As Single
    Public bttdays As Integer

    'fwdtest closed reports stats/stats
    Public fthr As Integer
    Public ftsr As Single
    Public ftapr As Single
    Public ftnp As Single
    Public fFTAvgPerTrade As Single
    Public ftnl As Integer
    Public ftns As Integer
    Public ftnt As Integer
    Public ftpl As Integer
    Public ftps As Integer
    Public ftpt As Integer
    Public ftzs As Single
    Public fttdays As Integer

    'common filter stats
    Public DaysInSig As Integer
    Public SigType As Short
    Public BarsPerYear As Integer

    'find best symbols
    Public lGSig As Integer
    Public fGSigCount As Single
    Public Fulcrum As Short
    Public DSSRank As Integer
    Public dSignalDate As Date

    ''' <summary>
    ''' Writes 14 four-byte fields, 56 bytes in all. Signals, dates, btzs and every forward-test
    ''' field are not part of this record.
    ''' </summary>
    Public Sub ToBinaryBTOnly(ByVal oBin As System.IO.BinaryWriter)
        Dim sNativeStackTrace As String = String.Empty
        Try
            oBin.Write(bthr)
            oBin.Write(btsr)
            oBin.Write(btapr)
            oBin.Write(btnp)
            oBin.Write(fBTAvgPerTrade)
            oBin.Write(btnl)
            oBin.Write(btns)
            oBin.Write(btnt)
            oBin.Write(btpl)
            oBin.Write(btps)
            oBin.Write(btpt)
            oBin.Write(bttdays)
            oBin.Write(BarsPerYear)
            oBin.Write(DSSRank)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
      sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Only the 14 written fields are assigned; every other field keeps its current value, so
    ''' reading into a reused structure keeps its forward-test and signal data.
    ''' </summary>
    Public Sub FromBinaryBTOnly(ByVal oBin As System.IO.BinaryReader)
        Dim sNativeStackTrace As String = String.Empty
        Try
            bthr = oBin.ReadInt32()
            btsr = oBin.ReadSingle()
            btapr = oBin.ReadSingle()
            btnp = oBin.ReadSingle()
            fBTAvgPerTrade = oBin.ReadSingle()
            btnl = oBin.ReadInt32()
            btns = oBin.ReadInt32()
            btnt = oBin.ReadInt32()
            btpl = oBin.ReadInt32()
            btps = oBin.ReadInt32()
            btpt = oBin.ReadInt32()
            bttdays = oBin.ReadInt32()
            BarsPerYear = oBin.ReadInt32()
            DSSRank = oBin.ReadInt32()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
      sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

' Structure used to store parameters for "FindHotStrategy"

<Guid("3E5A4E3F-036E-486E-AC7F-2F9FF53461CB"), StructLayout(LayoutKind.Sequential)> _
Public Structure TypeHotStrategyFinderSettings
    ''' <summary>
    ''' CompareTo checks these fields in declaration order, then the strategy list.
    ''' </summary>
    Public nTestPeriod As enuSimulationPeriod
    Public nTradeType As enuTradeTypes
    Public nList As enuListRunOptions
    Public nNumBins As Integer
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public sRankBy As String                        'this is the DSS name
    Public nPlotTop As Integer
    Public nStrategyExitType As enuStrategyExitType         '[VT-TestingDefaultExit]
    Public nStrategyOptimizationType As enuStrategyOptimizationType '[VT-OptimizationStrategies]

    Public nNumStrategiesToTest As Integer
    Public asStrategiesToTest() As String

    ''' <summary>
    ''' The first field that differs decides the result, so only its sign matters: if nTestPeriod
    ''' and nTradeType are equal but this nList is lower, the result is negative and later fields
    ''' are not looked at.
    ''' </summary>
    Public Function CompareTo(tSettings As TypeHotStrategyFinderSettings) As Integer
        Dim sNativeStackTrace As String = String.Empty
        Try
            Dim nReturn, i As Integer
            ' These collections are used only for the membership test at the end.
            Dim sMyStrategyList As New System.Collections.Specialized.StringCollection
            Dim sTheirStrategyList As New System.Collections.Specialized.StringCollection

            'this comparison will fail if arrays are null or uninitialized - only set up for actual user settings
            nReturn = nTestPeriod.CompareTo(tSettings.nTestPeriod)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            nReturn = nTradeType.CompareTo(tSettings.nTradeType)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            nReturn = nList.CompareTo(tSettings.nList)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            nReturn = nNumBins.CompareTo(tSettings.nNumBins)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            nReturn = nPeriodicity.CompareTo(tSettings.nPeriodicity)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            nReturn = nCompression.CompareTo(tSettings.nCompression)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            ' When exactly one side is Nothing, that side sorts first.
            ' String.CompareTo compares using the current culture.
            Select Case True
                ' And evaluates both sides, which is harmless here because each side is only a
                ' null test; the four cases cover every combination, so nReturn is always
                ' assigned.
                Case sRankBy IsNot Nothing And tSettings.sRankBy IsNot Nothing
                    nReturn = (sRankBy.CompareTo(tSettings.sRankBy))
                Case sRankBy Is Nothing And tSettings.sRankBy Is Nothing
                    nReturn = 0
                Case sRankBy Is Nothing And tSettings.sRankBy IsNot Nothing
                    nReturn = -1
                Case sRankBy IsNot Nothing And tSettings.sRankBy Is Nothing
                    nReturn = 1
            End Select
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            nReturn = nPlotTop.CompareTo(tSettings.nPlotTop)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            '[VT-TestingDefaultExit] test default exit
            nReturn = nStrategyExitType.CompareTo(tSettings.nStrategyExitType)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If


            '[VT-OptimizationStrategies]
            nReturn = nStrategyOptimizationType.CompareTo(tSettings.nStrategyOptimizationType)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If


            ' Equal counts are settled before the list check, so the loop below indexes both lists
            ' over the same range.
            nReturn = nNumStrategiesToTest.CompareTo(tSettings.nNumStrategiesToTest)
            If nReturn <> 0 Then
                CompareTo = nReturn
                Exit Function
            End If

            'if we are up here than nNumStartegiesToTest is equal and we care
            If nNumStrategiesToTest > 0 Then
                'take all strategies to test from my list and make sure they exist in their list

                sMyStrategyList.AddRange(asStrategiesToTest)
                sTheirStrategyList.AddRange(tSettings.asStrategiesToTest)

                ' Only membership is tested, so order is ignored: {"X","Y"} against {"Y","X"}
                ' gives 0, while {"X","Y"} against {"X","Z"} gives -1 because "Y" is absent.
                For i = 0 To nNumStrategiesToTest - 1
                    If sTheirStrategyList.Contains(sMyStrategyList(i)) = False Then
                        ' A missing name always yields -1, whichever side holds the extra entry.
                        CompareTo = -1
                        Exit Function
                    End If
                Next

            End If

            ' Every earlier comparison returned 0 to reach here, so this returns 0 (equal).
            CompareTo = nReturn

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                 sNativeStackTrace)
            ' When this catch runs, the function result keeps its default of 0, the same value as
            ' equal.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try

    End Function

End Structure

' Structure used to store Temp Line Array and its parameters
' Necessary for find strategory
Public Structure tTEMPLINEARRAY
    Public nMax As Integer
    Public nIdx As Integer
    Public atStack() As tTrendLine

    ''' <summary>
    ''' Resets both counters and the stack so the structure can be filled again from scratch.
    ''' </summary>
    Public Sub Destroy()
        Dim sNativeStackTrace As String = String.Empty
        Try
            nMax = 0
            nIdx = 0
            ' ReDim with upper bound -1 leaves a zero-length array, not Nothing, so atStack.Length
            ' is 0 afterwards.
            ReDim atStack(-1)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                  sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Structure

' Structure used to store HULL and its parameters
' Necessary for find strategory
Public Structure tHULL
    Public nSize As Integer ' current size of the Array allocated
    Public nSP As Integer ' stack pointer of the Hull ( HullSize is used for find strategy )
    Public anStack() As Integer
    Public nAllocation As Integer ' how many hull we had created ?
    ''' <summary>
    ''' Empties the stack the same way tTEMPLINEARRAY.Destroy does and sets all three counters back
    ''' to 0.
    ''' </summary>
    Public Sub Destroy()
        Dim sNativeStackTrace As String = String.Empty
        Try

            ReDim anStack(-1)
            nSP = 0
            nSize = 0
            nAllocation = 0
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), _
                  sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try

    End Sub
End Structure
