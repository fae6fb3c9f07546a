' Defines the abstract base that every chart pattern detector derives from, along with the enums
' and two record structures the detectors pass around. TypePatternData describes a located pattern
' by record range, dates, term, direction and codes. TypePatternResult is the reported outcome: it
' can be written to and read back from a binary stream, and sorted field by field. Subclasses
' supply detection, plotting and code or description lookups through the MustOverride members, and
' must call InitializeSystemMeasurements and InitializeDefaultStrengthSettings before the
' measurement and default-strength properties are read. Most members wrap their body in a Try
' whose Catch runs only when FilterNativeException returns True; the error is then logged and the
' member returns whatever value it had already assigned, or its type's default.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Public MustInherit Class CPatternBase
    Inherits ZenveLor.CPlottableBase

    '################################################################
    ' Public types needed for the implementation.
    '################################################################

    '################################################################
    ' Public enums needed for the implementation.
    '################################################################
    <Runtime.InteropServices.Guid("E0060F38-BFD0-423E-8D9D-D33E1C38E8E6")> _
    Public Enum enuPatternType
        ''' <summary>
        ''' ToBinary stores these values as Int16, so the numbers, including the unused 2, must stay
        ''' fixed for saved streams to read back with the same meaning.
        ''' </summary>
        enuPatternForming = 0
        enuPatternFormed = 1
        enuPatternExpired = 3
    End Enum

    ''' <summary>
    ''' The sign is written as a signed Int16, so enuShort's -1 survives a ToBinary/FromBinary round
    ''' trip, and enuNone is what an unset field holds.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("90B84565-DDF8-4C14-8F2C-59A8F3F3FED8")> _
    Public Enum enuSignalSign
        enuNone = 0
        enuLong = 1
        enuShort = -1
    End Enum


    ''' <summary>
    ''' Value-type record of one located pattern; assigning it to another variable copies every
    ''' field, so changes to the copy do not reach the original.
    ''' </summary>
    <Runtime.InteropServices.Guid("2DE410FF-3AA1-4579-BE19-F6F2A82292D1")> _
    Public Structure TypePatternData
        Dim nStartRec As Integer                        'Starting data record of pattern
        Dim dStartDate As Date                          'Starting date of pattern
        Dim nEndRec As Integer                          'Ending data record of pattern
        Dim dEndDate As Date                            'Ending date of pattern
        Dim nTerm As enuTerm                            'Which term does the pattern belong to
        Dim nDirection As enuSignalSign                 'Which direction pattern indicates
        Dim sPatternCode As String                      'Code for the named patterns (i.e. HS)
        Dim sSlopeCode As String                        'Code indicating the slope of the pattern
        Dim sTimeCode As String                         'Code indicating the time span of the pattern
        Dim nType As enuPatternType
        ''' <summary>
        ''' Declared Shadows rather than Overrides, so this version runs only when called through a
        ''' variable typed TypePatternData; through an Object reference the inherited
        ''' ValueType.Equals runs instead. All ten fields must match: numbers, enums and dates by
        ''' equality, and the three codes by StrComp with CompareMethod.Text, which ignores case and
        ''' treats Nothing like an empty string. For example, codes "HS" and "hs" compare equal.
        ''' </summary>
        Public Shadows Function Equals(ByVal tObj As Object) As Boolean
            Dim bRes As Boolean
            Dim sNativeStack As String = String.Empty

            Try
                If TypeOf (tObj) Is TypePatternData Then
                    Dim tComp As TypePatternData

                    tComp = tObj
                    ' And, not AndAlso, evaluates every comparison even after one fails; the
                    ' result is the same, only without a short cut.
                    bRes = (nStartRec = tComp.nStartRec) And _
                           (dStartDate = tComp.dStartDate) And _
                           (nEndRec = tComp.nEndRec) And _
                           (dEndDate = tComp.dEndDate) And _
                           (nTerm = tComp.nTerm) And _
                           (nDirection = tComp.nDirection) And _
                           (nType = tComp.nType) And _
                           (StrComp(sPatternCode, tComp.sPatternCode, CompareMethod.Text) = 0) And _
                           (StrComp(sSlopeCode, tComp.sSlopeCode, CompareMethod.Text) = 0) And _
                           (StrComp(sTimeCode, tComp.sTimeCode, CompareMethod.Text) = 0)

                Else
                    bRes = False
                End If
                Equals = bRes

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' If this Catch runs, Equals was never assigned and the function returns False.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Function


    End Structure

    ''' <summary>
    ''' Result record reported for a found pattern. ToBinary, FromBinary and Size all follow one
    ''' byte layout, and IComparable lets arrays of results be sorted in CompareTo's field order.
    ''' </summary>
    <Runtime.InteropServices.Guid("7E7F24B9-41F2-4E77-B210-124A496B4369")> _
    Public Structure TypePatternResult
        Implements IComparable
        Dim sPatternName As String          'Name of the pattern
        Dim sPatternKey As String           'Key of the pattern
        Dim sDescription As String          'Text of the description
        Dim nStrength As enuPatternPower    'How much confidence can we place on this pattern
        Dim nDirection As enuSignalSign     'Indicates bullish/long(1) or bearish/short(-1)
        Dim nType As enuPatternType         'Pattern type: forming, formed, etc..
        Dim dStartDate As Date              'Starting date of pattern
        Dim dFormDate As Date               'Date upon which formation is verified.
        Dim dEndDate As Date                'Ending date of pattern
        Dim bCPRM3 As Boolean               'Pattern discovered using CPR-M3 settings?
        Dim bCustom As Boolean              'Pattern discovered using a custom settings?
        '#######################################################################
        ' For the custom settings the following are required but will be only
        ' calculated and stored in the results if the custom flag is True
        Dim nTerm As enuTerm                'Term to the pattern
        Dim fProfit As Double               'Total profit over the trades made by signals in this pattern
        Dim nBarsInTrade As Integer         'Total bars during a trade (exit rec total - entr rec total)
        Dim fAPR As Double                  'Annual profit of the pattern signals
        Dim fWDD As Double                  'Highest WDD experienced by the trades initiated by signals in this pattern
        '#######################################################################

        Dim anBlobData() As Byte            'This is the data blob related to the pattern. Each pattern can use
        Dim afMeasurements() As Single      'System measurements for the pattern in question.
        'this data blob as it sees fit.

        'Initializes all variables that would otherwise evaluate to nothing so thta
        ' binary write stops failing when suing the ? operator.
        Public Sub InitializeBinaryWrite()
            ' Call this before ToBinary or Size on a result whose strings or blob were never set:
            ' both read .Length on them and would throw on Nothing.
            Dim sNativeStack As String = String.Empty

            Try
                If sPatternName Is Nothing Then sPatternName = ""
                If sPatternKey Is Nothing Then sPatternKey = ""
                If sDescription Is Nothing Then sDescription = ""
                ' ReDim to -1 leaves a zero-length array, so the blob is later written as a
                ' four-byte zero length with no data bytes.
                If anBlobData Is Nothing Then ReDim anBlobData(-1)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Sub

        ''' <summary>
        ''' Writes the three strings, each as a one-byte character count plus characters, then Int16
        ''' type, strength and direction, the three dates as OLE Automation Doubles, the two flags
        ''' as one byte each, Int16 term, Double profit, Int32 bars, Double APR, Double WDD, and
        ''' finally the blob as an Int32 length plus its bytes. FromBinary reads exactly this order,
        ''' so any change here must be mirrored there and in Size.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As BinaryWriter)
            Dim sNativeStack As String = String.Empty

            Try
                StringToBinary(sPatternName, oBin)
                StringToBinary(sPatternKey, oBin)
                StringToBinary(sDescription, oBin)
                ' CShort narrows each enum to two bytes, which holds every value these enums
                ' define.
                oBin.Write(CShort(nType))
                oBin.Write(CShort(nStrength))
                oBin.Write(CShort(nDirection))
                ' Each date costs eight bytes as the Double returned by ToOADate and is rebuilt by
                ' Date.FromOADate on reading.
                oBin.Write(dStartDate.ToOADate)
                oBin.Write(dFormDate.ToOADate)
                oBin.Write(dEndDate.ToOADate)
                oBin.Write(bCPRM3)
                oBin.Write(bCustom)
                oBin.Write(CShort(nTerm))
                oBin.Write(fProfit)
                oBin.Write(nBarsInTrade)
                oBin.Write(fAPR)
                oBin.Write(fWDD)
                ByteArrayToBinary(anBlobData, oBin)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Sub

        ''' <summary>
        ''' The reader must be positioned at the start of a record written by ToBinary; starting
        ''' anywhere else shifts every following field. A stream that ends inside a fixed-size field
        ''' makes the Read call throw EndOfStreamException.
        ''' </summary>
        Public Sub FromBinary(ByVal oBin As BinaryReader)
            Dim sNativeStack As String = String.Empty

            Try
                sPatternName = StringFromBinary(oBin)
                sPatternKey = StringFromBinary(oBin)
                sDescription = StringFromBinary(oBin)

                ' Option Strict Off lets the Int16 values convert implicitly back to the enum
                ' fields; a number with no named member is kept as is.
                nType = oBin.ReadInt16
                nStrength = oBin.ReadInt16
                nDirection = oBin.ReadInt16

                dStartDate = Date.FromOADate(oBin.ReadDouble)
                dFormDate = Date.FromOADate(oBin.ReadDouble)
                dEndDate = Date.FromOADate(oBin.ReadDouble)
                bCPRM3 = oBin.ReadBoolean
                bCustom = oBin.ReadBoolean
                nTerm = oBin.ReadInt16
                fProfit = oBin.ReadDouble
                nBarsInTrade = oBin.ReadInt32
                fAPR = oBin.ReadDouble
                fWDD = oBin.ReadDouble
                ' ReadBytes returns fewer bytes than the stored length if the stream ends first,
                ' so a truncated blob comes back shorter rather than failing.
                anBlobData = ByteArrayFromBinary(oBin)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Sub

        ''' <summary>
        ''' Computes the byte count ToBinary produces, counting each string at one byte per
        ''' character plus its one-byte prefix. With empty strings and blob, the fixed part is 69
        ''' bytes: 3 prefix bytes, 8 for four Shorts, 48 for six Doubles, 8 for two Integers and 2
        ''' for two Booleans. A name of 2, a key of 9 and a description of 20 characters with no
        ''' blob give 100. The character count equals the written bytes only when each character
        ''' encodes to one byte.
        ''' </summary>
        Public Function Size() As Integer
            Dim sNativeStack As String = String.Empty

            Try
                Dim nOBjectHeader As Integer

                ' One length-prefix byte for each of the three strings.
                nOBjectHeader = 3
                ' Len gives 1 for Byte, 2 for Short, 4 for Integer and 8 for Double. One of the
                ' two Integers stands for nBarsInTrade and the other for the blob's Int32 length
                ' prefix, and the two Bytes stand for the Boolean flags.
                Size = nOBjectHeader * Len(New Byte) + sPatternName.Length + sPatternKey.Length + _
                        sDescription.Length + Len(New Short) + _
                        Len(New Short) + Len(New Short) + _
                        Len(New Double) + Len(New Double) + _
                        Len(New Double) + Len(New Integer) + Len(New Byte) + Len(New Byte) + _
                        Len(New Short) + Len(New Double) + Len(New Integer) + _
                        Len(New Double) + Len(New Double) + anBlobData.Length

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Function

        ''' <summary>
        ''' The Int32 count written first tells ByteArrayFromBinary how many bytes follow; a
        ''' zero-length array writes only the four zero bytes.
        ''' </summary>
        Private Sub ByteArrayToBinary(ByVal anBytes() As Byte, ByVal oBin As BinaryWriter)
            Dim nLen As Integer

            nLen = anBytes.Length
            oBin.Write(nLen)
            oBin.Write(anBytes)

        End Sub

        ''' <summary>
        ''' A stored count of 0 yields an empty array rather than Nothing, so a read result can be
        ''' written again without InitializeBinaryWrite for the blob.
        ''' </summary>
        Private Function ByteArrayFromBinary(ByVal oBin As BinaryReader) As Byte()
            Dim nLen As Integer
            Dim anBytes() As Byte

            nLen = oBin.ReadInt32
            anBytes = oBin.ReadBytes(nLen)
            ByteArrayFromBinary = anBytes

        End Function

        ''' <summary>
        ''' The length is kept in one byte, so CByte throws OverflowException for a string over 255
        ''' characters. The prefix counts characters, not encoded bytes, and ReadChars reads back
        ''' that many characters, so writer and reader must use the same encoding.
        ''' </summary>
        Private Sub StringToBinary(ByVal sString As String, ByVal oBin As BinaryWriter)

            oBin.Write(CByte(sString.Length))
            oBin.Write(sString.ToCharArray())

        End Sub

        ''' <summary>
        ''' ReadChars returns a Char array that Option Strict Off converts to a String; near the end
        ''' of the stream it can return fewer characters than the prefix says.
        ''' </summary>
        Private Function StringFromBinary(ByVal oBin As BinaryReader) As String
            Dim nLen As Byte

            nLen = oBin.ReadByte
            StringFromBinary = oBin.ReadChars(nLen)

        End Function

        ''' <summary>
        ''' Returns the first non-zero comparison in this order: name, key, description, type,
        ''' strength, direction, start date, form date, CPRM3 flag, custom flag, end date, term,
        ''' profit, bars in trade, APR and WDD. The blob and measurements take no part, so results
        ''' that differ only there compare as 0. An argument that is not a TypePatternResult skips
        ''' the block, and the function returns 0.
        ''' </summary>
        Public Function CompareTo(ByVal oCompareTo As Object) As Integer Implements System.IComparable.CompareTo
            Dim nRes As Integer
            Dim sNativeStack As String = String.Empty

            Try
                If TypeOf oCompareTo Is TypePatternResult Then
                    Dim oOther As TypePatternResult

                    oOther = DirectCast(oCompareTo, TypePatternResult)
                    ' String.CompareTo is culture-sensitive, and a Nothing sPatternName here
                    ' throws. For names "A" and "B" the result is negative, and no later field is
                    ' examined.
                    nRes = sPatternName.CompareTo(oOther.sPatternName)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = sPatternKey.CompareTo(oOther.sPatternKey)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = sDescription.CompareTo(oOther.sDescription)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = nType.CompareTo(oOther.nType)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = nStrength.CompareTo(oOther.nStrength)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = nDirection.CompareTo(oOther.nDirection)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = dStartDate.CompareTo(oOther.dStartDate)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = dFormDate.CompareTo(oOther.dFormDate)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    ' Boolean.CompareTo puts False before True, so among results equal so far,
                    ' those with bCPRM3 False sort first.
                    nRes = bCPRM3.CompareTo(oOther.bCPRM3)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = bCustom.CompareTo(oOther.bCustom)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    ' End date is compared only after both flags, so a difference in the flags
                    ' outranks a difference in end date.
                    nRes = dEndDate.CompareTo(oOther.dEndDate)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = nTerm.CompareTo(oOther.nTerm)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    ' Double.CompareTo places NaN below every number and equal to another NaN, so
                    ' a NaN profit still gives a consistent order.
                    nRes = fProfit.CompareTo(oOther.fProfit)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = nBarsInTrade.CompareTo(oOther.nBarsInTrade)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = fAPR.CompareTo(oOther.fAPR)
                    If nRes <> 0 Then
                        CompareTo = nRes
                        Exit Function
                    End If
                    nRes = fWDD.CompareTo(oOther.fWDD)
                    CompareTo = nRes
                    Exit Function
                End If

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' If this Catch runs, CompareTo was never assigned and the function returns 0.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Function

    End Structure

    '################################################################
    ' Private members
    '################################################################
    Private mnNumMeasurements As Integer
    ''' <summary>
    ''' Holds the names for indexes 0 to mnNumMeasurements-1; MeasurementName and
    ''' GetMeasurementIndex index it directly and assume it has at least that many entries.
    ''' </summary>
    Private masSystemMeasurements() As String
    ''' <summary>
    ''' Defaults read by MinHitsDefault; this array and mafMinProfitDefault are both indexed by the
    ''' same nIndex.
    ''' </summary>
    Private manMinHitsDefault() As Integer
    Private mafMinProfitDefault() As Single
    Private mbCPRM3 As Boolean
    Private mbCustom As Boolean
    Private msCustomName As String
    Private mbSystemRun As Boolean      'Used to indicate if this system was run during a given test.
    ''' <summary>
    ''' Protected so subclasses can read the bar count directly; callers outside set it through
    ''' NumBarsToRun.
    ''' </summary>
    Protected mnNumBarsToRun As Integer

    '################################################################
    ' Public functions that must be implemented be each pattern.
    '################################################################
    Public MustOverride Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
    Public MustOverride Function FindPatterns(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal atResults() As CPatternBase.TypePatternResult, _
                                        ByVal nStartRec As Integer, ByVal nEndRec As Integer) As CPatternBase.TypePatternResult()
    Public MustOverride Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Public MustOverride Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, _
                                                ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, _
                                                ByVal nStartRec As Integer, ByVal nEndRec As Integer)
    Public MustOverride Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
    Public MustOverride Function PatternDescriptionFromCode(ByVal sCode As String) As String
    Public MustOverride Function GetAllPatternCodes() As String()
    Public MustOverride Function GetPatternCodeFromKey(ByVal sKey As String) As String
    Public MustOverride ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean

    ''' <summary>
    ''' Keeps the caller's array itself, not a copy, so later changes to it show through. Until this
    ''' is called the count is 0, and MeasurementName finds the array Nothing.
    ''' </summary>
    Protected Sub InitializeSystemMeasurements(ByVal nNumber As Integer, ByVal asMeasurementNames() As String)
        mnNumMeasurements = nNumber
        masSystemMeasurements = asMeasurementNames
    End Sub

    ''' <summary>
    ''' Both arrays are kept as passed; MinHitsDefault and MinProfitDefault throw on any index
    ''' beyond their length.
    ''' </summary>
    Protected Sub InitializeDefaultStrengthSettings(ByVal anMinHits() As Integer, ByVal afMinProfit() As Single)
        manMinHitsDefault = anMinHits
        mafMinProfitDefault = afMinProfit
    End Sub

    '################################################################
    ' Public properties
    '################################################################
    Default Public Overridable ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            ' Default property, so pattern(sKey) works without naming it. The key becomes a code
            ' through GetPatternCodeFromKey, and that code becomes text through
            ' PatternDescriptionFromCode, both supplied by the subclass.
            Dim sNativeStack As String = String.Empty
            Try
                PatternDescription = PatternDescriptionFromCode(GetPatternCodeFromKey(sKey))

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' The base ignores sCode; a subclass overrides this to hide chosen sub-patterns.
    ''' </summary>
    Public Overridable ReadOnly Property SubPatternVisible(ByVal sCode As String) As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                'ByDefault all subpatterns are visible
                SubPatternVisible = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' The base class only stores and returns this flag; nothing in this class reads it.
    ''' </summary>
    Public Overridable Property SystemRun() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                SystemRun = mbSystemRun

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try

        End Get
        Set(ByVal Value As Boolean)
            mbSystemRun = Value

        End Set
    End Property

    ''' <summary>
    ''' Base default is True; subclasses can override it.
    ''' </summary>
    Public Overridable ReadOnly Property UsesTerm() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UsesTerm = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

    ''' <summary>
    ''' Base default is False; subclasses can override it.
    ''' </summary>
    Public Overridable ReadOnly Property UsesPriorResults() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UsesPriorResults = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

    Public ReadOnly Property NumMeasurements() As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                NumMeasurements = mnNumMeasurements

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

    ''' <summary>
    ''' Valid indexes run from 0 to NumMeasurements-1; any other index throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property MeasurementName(ByVal nIndex As Integer) As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                MeasurementName = masSystemMeasurements(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

    ''' <summary>
    ''' Reads the array passed to InitializeDefaultStrengthSettings, which is Nothing before that
    ''' call.
    ''' </summary>
    Public ReadOnly Property MinHitsDefault(ByVal nIndex As Integer) As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                MinHitsDefault = manMinHitsDefault(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

    Public ReadOnly Property MinProfitDefault(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty
            Try
                MinProfitDefault = mafMinProfitDefault(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

    ''' <summary>
    ''' The setter stores any value without checks, and subclasses see it at once through
    ''' mnNumBarsToRun.
    ''' </summary>
    Public Property NumBarsToRun() As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                NumBarsToRun = mnNumBarsToRun

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNumBarsToRun = Value

        End Set
    End Property

    Public Property CPRM3() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                CPRM3 = mbCPRM3

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbCPRM3 = Value

        End Set
    End Property

    Public Property Custom() As Boolean
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Custom = mbCustom

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbCustom = Value

        End Set
    End Property

    Public Property CustomName() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                CustomName = msCustomName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get
        Set(ByVal Value As String)
            msCustomName = Value

        End Set
    End Property

    ''' <summary>
    ''' Uses the runtime class name without its namespace, so each subclass gets its own ID unless
    ''' it overrides this, while two subclasses with the same class name in different namespaces
    ''' return the same ID.
    ''' </summary>
    Public Overridable ReadOnly Property UniqueID() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UniqueID = Me.GetType().Name()

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' Joins the term letter and the three codes with hyphens; for example, long term, code "HS",
    ''' slope "U" and time "W" give "L-HS-U-W".
    ''' </summary>
    Protected Function MakePatternKey(ByVal nTerm As enuTerm, ByVal sPatternCode As String, ByVal sSlopeCode As String, ByVal sTimeCode As String) As String
        MakePatternKey = TermToString(nTerm) & "-" & sPatternCode & "-" & sSlopeCode & "-" & sTimeCode
    End Function

    ''' <summary>
    ''' Maps the three known terms to single letters. Any other value gives "Unknown term(n)", where
    ''' &amp; supplies the enum's numeric value, so a key can still be built.
    ''' </summary>
    Protected Function TermToString(ByVal nTerm As enuTerm) As String

        Select Case nTerm
            Case enuTerm.enuTermLong
                TermToString = "L"
            Case enuTerm.enuTermMedium
                TermToString = "M"
            Case enuTerm.enuTermShort
                TermToString = "S"
            Case Else
                TermToString = "Unknown term(" & nTerm & ")"
        End Select

    End Function

    ''' <summary>
    ''' Linear search over the first mnNumMeasurements names that returns the first match. It
    ''' returns -1 when nothing matches, including before InitializeSystemMeasurements, when the
    ''' count is 0 and the loop never runs. With names {"APR","WDD"}, "WDD" gives 1 and "Profit"
    ''' gives -1.
    ''' </summary>
    Public Function GetMeasurementIndex(ByVal sMeasurementName As String) As Integer
        Dim nIndex As Integer
        Dim sNativeStack As String = String.Empty

        Try
            For nIndex = 0 To mnNumMeasurements - 1
                If masSystemMeasurements(nIndex) = sMeasurementName Then
                    GetMeasurementIndex = nIndex
                    Exit Function
                End If
            Next nIndex

            GetMeasurementIndex = -1

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

    ''' <summary>
    ''' NotOverridable, so every pattern subclass reports enuPlotTypePatterns.
    ''' </summary>
    Public NotOverridable Overrides ReadOnly Property PlotType() As ZenveLor.enuPlotType
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Return enuPlotType.enuPlotTypePatterns

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

            End Try
        End Get

    End Property

End Class
