' Shared helpers for pattern detection. A pattern is stored in a SortedList under its record-range
' key, but only if the key is new and the pattern's type passes the enuPatterns filter. The list
' is later flattened into CPatternBase result or data arrays, and RebuildPattern turns a stored
' result back into a pattern by looking up record numbers from its dates and splitting its key
' string. The other routines turn slopes into degree-banded codes with a P/M/Z sign letter, bucket
' lengths into terms, measure distances and build ATR bands. Each routine catches an exception
' only when FilterNativeException accepts it and passes it to LogError; functions then return
' their type's default, and other exceptions propagate.
Option Explicit On

Imports ZenveLor
Imports VTIndicators110
Imports System.Runtime.InteropServices
Public Module modCommonPattern

    Public Const nLOW = 0
    Public Const nHIGH = 1

    Partial Public Structure structPatternKey
        Implements System.Collections.IComparer, IComparable


        ''' <summary>
        ''' Together these three fields form the SortedList key used by AddNewPattern; the list
        ''' orders entries and detects duplicates through CompareTo, which hands the comparison to
        ''' Compare.
        ''' </summary>
        Public nStartRec As Integer
        Public nEndRec As Integer
        Public nType As CPatternBase.enuPatternType

        ''' <summary>
        ''' Passes this key as the first argument to Compare; SortedList calls this through
        ''' IComparable whenever keys are added or looked up. After a logged exception it returns 0,
        ''' which the list treats as equal keys.
        ''' </summary>
        Public Function CompareTo(ByVal y As Object) As Integer Implements IComparable.CompareTo
            Dim sError As String = String.Empty
            Try
                CompareTo = Compare(Me, y)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, _
                              ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' Chooses which patterns AddNewPattern keeps: -1 keeps only formed patterns, 0 keeps every
    ''' type, and 1 keeps formed and forming patterns.
    ''' </summary>
    Public Enum enuPatterns
        enuPatternsFormedOnly = -1
        enuPatternsReturnAll = 0
        enuPatternsFormedAndFormingOnly = 1
    End Enum

    ''' <summary>
    ''' Full pattern record stored as the value in the SortedList; tKey holds the same value used as
    ''' its list key, and the two Copy functions project different subsets of the fields into
    ''' CPatternBase types.
    ''' </summary>
    Public Structure structPatterns

        Public tKey As structPatternKey
        Public dEndDate As Date
        Public dStartDate As Date
        Public dFormDate As Date
        Public nFormRec As Integer
        Public nDirection As CPatternBase.enuSignalSign
        Public nTerm As enuTerm
        Public sPatternCode As String
        Public sSlopeCode As String
        Public sTimeCode As String
        Public sPatternKey As String
        Public oBlob As Object
        Public anBlobData() As Byte
        Public sDescription As String
        Public sPatternName As String
        Public nMinDistanceBtwPoints As Integer
        Public nMaxDistanceBtwPoints As Integer
        Public afMeasurments() As Single

        ''' <summary>
        ''' Copies dates, direction, term, type, text fields, blob bytes and measurements; record
        ''' numbers, the code strings, oBlob and the distance limits are left out, which is why
        ''' RebuildPattern must derive record numbers from the dates. After a logged exception the
        ''' partly filled result is still returned.
        ''' </summary>
        Public Function CopyToPatternResult() As CPatternBase.TypePatternResult
            Dim sError As String = String.Empty
            Try
                With CopyToPatternResult
                    .anBlobData = anBlobData
                    .dEndDate = dEndDate
                    .dFormDate = dFormDate
                    .dStartDate = dStartDate
                    .nDirection = nDirection
                    .nTerm = nTerm
                    .nType = tKey.nType
                    .sDescription = sDescription
                    .sPatternKey = sPatternKey
                    .sPatternName = sPatternName
                    .afMeasurements = afMeasurments

                End With

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, _
                              ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Function

        ''' <summary>
        ''' Copies the record range, type, direction, term, start and end dates and the three code
        ''' strings; the form record and date, the texts, the blob data and the measurements are not
        ''' carried over.
        ''' </summary>
        Public Function CopyToPatternData() As CPatternBase.TypePatternData
            Dim sError As String = String.Empty
            Try
                With CopyToPatternData
                    .dEndDate = dEndDate
                    .dStartDate = dStartDate
                    .nEndRec = tKey.nEndRec
                    .nDirection = nDirection
                    .nStartRec = tKey.nStartRec
                    .nTerm = nTerm
                    .sPatternCode = sPatternCode
                    .sSlopeCode = sSlopeCode
                    .sTimeCode = sTimeCode
                    .nType = tKey.nType
                End With

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, _
                              ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Function

        ''' <summary>
        ''' Refills this pattern from a stored result against oDP, so record numbers refer to that
        ''' provider's series. Returns True when any of the start, end or form lookups gives -1, so
        ''' True flags a pattern that could not be fully placed; False means all three lookups
        ''' succeeded or an exception was logged. oBlob, the measurements and the distance limits
        ''' are not restored.
        ''' </summary>
        Public Function RebuildPattern(ByVal tResult As CPatternBase.TypePatternResult, _
                                    ByVal oDP As CNSDPBase) As Boolean

            Dim sError As String = String.Empty
            Dim sTermCode As String
            Try
                With tResult
                    'Convert back the result to this structure
                    dStartDate = .dStartDate
                    dEndDate = .dEndDate
                    dFormDate = .dFormDate

                    ' Record numbers are looked up from the dates rather than copied, because the
                    ' result type carries only dates.
                    tKey.nStartRec = oDP.FindRecordByDate(.dStartDate)
                    tKey.nEndRec = oDP.FindRecordByDate(.dEndDate)
                    tKey.nType = .nType

                    nFormRec = oDP.FindRecordByDate(.dFormDate)
                    nDirection = .nDirection
                    sDescription = .sDescription
                    sPatternKey = .sPatternKey
                    sPatternName = .sPatternName

                    ' sTermCode has no value before this call; the Select below reads whatever
                    ' ParseThePatternKey leaves in it.
                    ParseThePatternKey(sPatternKey, sTermCode, sPatternCode, sSlopeCode, sTimeCode)

                    ' Only S, M and L map to a term; any other letter, or Nothing, leaves nTerm at
                    ' its previous value.
                    Select Case sTermCode
                        Case "S" : nTerm = enuTerm.enuTermShort
                        Case "M" : nTerm = enuTerm.enuTermMedium
                        Case "L" : nTerm = enuTerm.enuTermLong
                    End Select

                    anBlobData = tResult.anBlobData

                    ' Or evaluates all three comparisons, e.g. start 10, end 25 and form -1 give
                    ' True.
                    Return tKey.nStartRec = -1 Or tKey.nEndRec = -1 Or nFormRec = -1

                End With
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, _
                              ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Function


    End Structure

    ''' <summary>
    ''' Fills the three dates from the record numbers already in tPattern, then stores the structure
    ''' only if its key is new and nPatternsToReturn admits its type.
    ''' </summary>
    Public Sub AddNewPattern(ByRef tPattern As structPatterns, _
                             ByRef slPatternData As System.Collections.SortedList, _
                             ByVal oDP As CNSDPBase, _
                             ByVal nPatternsToReturn As enuPatterns)
        Dim sTradingStyle As String = String.Empty
        Try
            With tPattern
                ' These dates are written before the duplicate check, and tPattern is ByRef, so
                ' the caller's structure gets its dates even when it is not added.
                .dStartDate = oDP.Date(.tKey.nStartRec)
                .dFormDate = oDP.Date(.nFormRec)
                .dEndDate = oDP.Date(.tKey.nEndRec)

                ' A key that Contains reports as present is skipped, so the first pattern added
                ' for a key is the one that stays.
                If Not slPatternData.Contains(.tKey) Then
                    'If pattern is a forming pattern just return last pattern
                    '  Or return all not depending whether get last pattern or all
                    '  Or just return formed and any forming pattern but this one!
                    If .tKey.nType = CPatternBase.enuPatternType.enuPatternFormed Or
                       nPatternsToReturn = enuPatterns.enuPatternsReturnAll Or _
                                          (nPatternsToReturn = enuPatterns.enuPatternsFormedAndFormingOnly And _
                                           .tKey.nType = CPatternBase.enuPatternType.enuPatternForming) Then

                        ' Adding a structure boxes a copy, so later changes to tPattern do not
                        ' reach the stored entry.
                        slPatternData.Add(.tKey, tPattern)

                    End If

                End If

            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTradingStyle)
            LogError(ex, Err.Number, Err.Description, _
                       ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTradingStyle, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the pattern from separate values, converting the three record numbers to dates
    ''' through oDP, then applies the same duplicate and type filter as the overload above. Unlike
    ''' RebuildPattern, it also keeps oBlob, the measurements and the min/max distances.
    ''' </summary>
    Public Sub AddNewPattern(ByVal nTerm As enuTerm, _
                             ByVal sPatternCode As String, _
                             ByVal sSlopeCode As String, _
                             ByVal sTimeCode As String, _
                             ByVal sPatternKey As String, _
                             ByVal sPatternDesc As String, _
                             ByVal sPatternName As String, _
                             ByVal nStartRec As Integer, _
                             ByVal nFormRec As Integer, _
                             ByVal nEndRec As Integer, _
                             ByVal nType As CPatternBase.enuPatternType, _
                             ByVal nDirection As CPatternBase.enuSignalSign, _
                             ByVal oBlob As Object, _
                             ByVal anBlob() As Byte, _
                             ByRef slPatternData As System.Collections.SortedList, _
                             ByVal oDP As CNSDPBase, _
                             ByVal afMeasurements() As Single, _
                             ByVal nPatternsToReturn As enuPatterns, _
                             ByVal nMinDistance As Integer, _
                             ByVal nMaxDistance As Integer)


        Dim sTradingStyle As String = String.Empty, tPattern As structPatterns

        Try
            With tPattern
                .tKey.nStartRec = nStartRec
                .tKey.nEndRec = nEndRec
                .tKey.nType = nType

                .nFormRec = nFormRec
                .dStartDate = oDP.Date(nStartRec)
                .dFormDate = oDP.Date(nFormRec)
                .dEndDate = oDP.Date(nEndRec)

                .nMinDistanceBtwPoints = nMinDistance
                .nMaxDistanceBtwPoints = nMaxDistance

                .nDirection = nDirection

                .sDescription = sPatternDesc

                .sPatternName = sPatternName

                .sPatternKey = sPatternKey
                .nTerm = nTerm
                .sPatternCode = sPatternCode
                .sSlopeCode = sSlopeCode
                .sTimeCode = sTimeCode

                .oBlob = oBlob
                .anBlobData = anBlob

                .afMeasurments = afMeasurements

                ' Example: with nPatternsToReturn = -1 a forming pattern fails all three tests and
                ' is dropped, while with 0 or 1 it is stored.
                If Not slPatternData.Contains(.tKey) Then
                    'If pattern is a forming pattern just return last pattern
                    '  Or return all not depending whether get last pattern or all
                    '  Or just return formed and any forming pattern but this one!
                    If (.tKey.nType = CPatternBase.enuPatternType.enuPatternFormed) _
                       Or nPatternsToReturn = enuPatterns.enuPatternsReturnAll _
                       Or (nPatternsToReturn = enuPatterns.enuPatternsFormedAndFormingOnly And _
                           .tKey.nType = CPatternBase.enuPatternType.enuPatternForming) Then

                        slPatternData.Add(.tKey, tPattern)

                    End If

                End If

            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sTradingStyle)
            LogError(ex, Err.Number, Err.Description, _
                       ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTradingStyle, False)
        End Try
    End Sub

    ''' <summary>
    ''' Flattens the list into a result array in key order, since GetByIndex walks the sorted keys.
    ''' Returns Nothing rather than an empty array for a missing or empty list, and also after a
    ''' logged exception.
    ''' </summary>
    Public Function GetResults(ByRef slPatternData As System.Collections.SortedList) As CPatternBase.TypePatternResult()
        Dim sError As String = String.Empty
        Try
            Dim nCntr As Integer, tPattern As structPatterns

            If slPatternData Is Nothing OrElse slPatternData.Count = 0 Then Return Nothing
            Dim tResults(slPatternData.Count - 1) As CPatternBase.TypePatternResult

            For nCntr = 0 To slPatternData.Count - 1
                ' CType unboxes the stored copy, so every value in the list must be a
                ' structPatterns or the cast throws.
                tPattern = CType(slPatternData.GetByIndex(nCntr), structPatterns)
                tResults(nCntr) = tPattern.CopyToPatternResult
            Next nCntr
            Return tResults
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Same walk as GetResults, but produces the record-range view through CopyToPatternData;
    ''' Nothing again stands for no patterns.
    ''' </summary>
    Public Function GetData(ByRef slPatternData As System.Collections.SortedList) As CPatternBase.TypePatternData()
        Dim sError As String = String.Empty
        Try
            Dim nCntr As Integer, tPattern As structPatterns

            If slPatternData Is Nothing OrElse slPatternData.Count = 0 Then Return Nothing
            Dim tData(slPatternData.Count - 1) As CPatternBase.TypePatternData

            For nCntr = 0 To slPatternData.Count - 1
                tPattern = CType(slPatternData.GetByIndex(nCntr), structPatterns)
                tData(nCntr) = tPattern.CopyToPatternData
            Next nCntr
            Return tData
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Scales the slope by periodicity, then multiplies by 250: weekly slopes are first multiplied
    ''' by 5, minute slopes by 60 / Compression and then 6.5, and any other periodicity is not
    ''' pre-scaled. E.g. 0.01 on daily data gives 2.5, on weekly data 0.01 * 5 * 250 = 12.5, and
    ''' with minutes at Compression 15 it gives 0.01 * 4 * 6.5 * 250 = 65.
    ''' </summary>
    Public Function NormalizedSlope(ByVal oTLData As CTrendline.structData, ByVal fSlope As Single) As Single
        Dim sError As String = String.Empty
        Try
            If oTLData.oDP.Periodicity = enuPeriodicity.enuPeriodWeekly Then
                fSlope *= 5
            ElseIf oTLData.oDP.Periodicity = enuPeriodicity.enuPeriodMinutes Then
                fSlope = fSlope * (60 / oTLData.oDP.Compression) * 6.5
            End If

            Return fSlope * 250

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function

    ''' <summary>
    ''' Joins the sign letter to the magnitude of the slope code, e.g. a code of -3 gives "M3" and 0
    ''' gives "Z0".
    ''' </summary>
    Public Function LineSlopeWithSign(ByVal dSlope As Double) As String
        Dim sError As String = String.Empty
        Dim nTemp As Integer, sSign As String
        Try
            nTemp = LineSlopeAsInteger(dSlope, sSign)

            Return sSign & Math.Abs(nTemp)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function

    ''' <summary>
    ''' Turns a raw slope into a signed band code from its angle in degrees; sSign receives P, M or
    ''' Z according to the code's sign.
    ''' </summary>
    Public Function LineSlopeAsInteger(ByVal dSlope As Double, ByRef sSign As String) As Integer
        Dim sError As String = String.Empty
        Try
            Dim dTemp As Double, nTemp As Integer
            ' Bands by angle: up to 0.05 degrees is 0, up to 0.25 is ±1, up to 1 is ±2, and
            ' steeper angles give round(angle / 2.5) plus ±2, so codes stay symmetric around zero.
            dTemp = LineSlopeInDegrees(dSlope)

            'From the data given decided what the slope-code should be
            If Math.Abs(dTemp) <= 0.05 Then
                nTemp = 0
            ElseIf Math.Abs(dTemp) <= 0.25 Then
                nTemp = 1 * Math.Sign(dTemp)

            ElseIf Math.Abs(dTemp) <= 1.0 Then
                nTemp = 2 * Math.Sign(dTemp)

            Else
                ' Example: a slope of 0.1 is about 5.71 degrees; 5.71 / 2.5 = 2.28 rounds to 2,
                ' plus 2 gives 4. Math.Round rounds halves to even, so 1.25 degrees gives 0.5,
                ' which rounds to 0, giving code 2, the same as the band below.
                nTemp = CInt(Math.Round(dTemp / 2.5)) + (2 * Math.Sign(dTemp))

            End If

            ' Z appears only for angles within ±0.05 degrees, because every other band yields a
            ' nonzero code.
            sSign = IIf(Math.Sign(nTemp) > 0, "P", IIf(Math.Sign(nTemp) < 0, "M", "Z"))

            Return nTemp

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function

    ''' <summary>
    ''' Gives the angle the slope bands compare against, e.g. a slope of 1 gives 45 and -1 gives
    ''' -45.
    ''' </summary>
    Public Function LineSlopeInDegrees(ByVal dSlope As Double) As Double
        Dim sError As String = String.Empty
        Try
            '180 / PI = 1 radian which is why we are multiplying it with the arctan value
            ' Finite slopes give values strictly between -90 and 90. An infinite slope gives ±90,
            ' and NaN stays NaN.
            Return Math.Atan(dSlope) * (180.0 / Math.PI)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Buckets a length into a term: up to 16 is short, 17 to 32 medium, and above 32 long; zero
    ''' and negative lengths count as short. E.g. 20 gives medium.
    ''' </summary>
    Public Function TermDesc(ByVal nLength As Integer) As ZenveLor.enuTerm
        Dim sError As String = String.Empty
        Try
            If nLength <= 16 Then
                Return enuTerm.enuTermShort
            ElseIf nLength <= 32 Then
                Return enuTerm.enuTermMedium
            End If
            Return enuTerm.enuTermLong

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Passes nTerm back unchanged.
    ''' </summary>
    Public Function TermAsPivotTerm(ByVal nTerm As enuTerm) As ZenveLor.enuTerm
        Dim sError As String = String.Empty
        Try
            Return nTerm

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    Public Function LengthDescriptor(ByVal nLength As Integer) As String
        Dim sError As String = String.Empty
        Try
            ' Rounds length / 10 with halves to even, drops the sign, and the Integer becomes a
            ' String by implicit conversion: 25 gives "2", 35 gives "4", -47 gives "5".
            Return Math.Abs(CInt(Math.Round(nLength / 10)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same bands and sign letters as LineSlopeAsInteger, so both return the same code and
    ''' sign for any slope.
    ''' </summary>
    Public Function LineSlopeAsIntegerDescriptor(ByVal dSlope As Double, ByRef sSign As String) As Integer
        Dim sError As String = String.Empty
        Try
            Dim dTemp As Double, nTemp As Integer
            dTemp = LineSlopeInDegrees(dSlope)

            'From the data given decided what the slope-code should be
            If Math.Abs(dTemp) <= 0.05 Then
                nTemp = 0
            ElseIf Math.Abs(dTemp) <= 0.25 Then
                nTemp = 1 * Math.Sign(dTemp)

            ElseIf Math.Abs(dTemp) <= 1.0 Then
                nTemp = 2 * Math.Sign(dTemp)

            Else
                nTemp = CInt(Math.Round(dTemp / 2.5)) + (2 * Math.Sign(dTemp))

            End If

            sSign = IIf(Math.Sign(nTemp) > 0, "P", IIf(Math.Sign(nTemp) < 0, "M", "Z"))

            Return nTemp

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function


    ''' <summary>
    ''' Record gap regardless of order, e.g. 7 and 3 give 4.
    ''' </summary>
    Public Function XDist(ByVal nX1 As Integer, ByVal nX2 As Integer) As Integer
        Dim sError As String = String.Empty
        Try
            Return Math.Abs(nX2 - nX1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Price gap regardless of order, e.g. 12.5 and 10 give 2.5.
    ''' </summary>
    Public Function YDist(ByVal fY1 As Single, ByVal fY2 As Single) As Single
        Dim sError As String = String.Empty
        Try
            Return Math.Abs(fY2 - fY1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Straight-line distance; the Double from Math.Sqrt narrows to Single on return. E.g. (0, 0)
    ''' to (3, 4) gives 5.
    ''' </summary>
    Public Function XYDist(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Single
        Dim sError As String = String.Empty
        Try
            Return Math.Sqrt(Math.Pow(fX2 - fX1, 2) + Math.Pow(fY2 - fY1, 2))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function


    ''' <summary>
    ''' Vertical change as a percentage of fAPS: from 10 to 12 with fAPS 4 gives 50. The division is
    ''' floating point, so an fAPS of 0 yields infinity or NaN instead of an exception.
    ''' </summary>
    Public Function APSY(ByVal fY1 As Single, ByVal fY2 As Single, ByVal fAPS As Single) As Double
        Dim sError As String = String.Empty
        Try
            Return ((fY2 - fY1) / fAPS) * 100

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    Public Function APSSlope(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fAPS As Single) As Double
        Dim sError As String = String.Empty
        Try
            Dim fAPSDeltaY As Double

            fAPSDeltaY = ((fY2 - fY1) / fAPS) * 100

            ' Divides the percentage change by the record gap, e.g. 50 over x from 0 to 5 gives
            ' 10; equal x values give infinity or NaN rather than an exception.
            Return fAPSDeltaY / (fX2 - fX1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Grows an integer buffer when it is exactly full: a missing array gets one slot, and an array
    ''' whose upper bound is nNumItems - 1 grows to upper bound 2 * nNumItems with its contents
    ''' kept. E.g. 4 items in a 4-slot array grow it to 9 slots. Any other size is left as is.
    ''' </summary>
    Public Sub Alloc(ByRef aItems() As Integer, ByVal nNumItems As Integer)
        Dim sError As String = String.Empty
        Try
            If aItems Is Nothing Then
                ReDim aItems(0)
            Else
                If UBound(aItems) = nNumItems - 1 Then
                    ReDim Preserve aItems(2 * nNumItems)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds upper and lower bands for records nStartRec through nEndRec inclusive: each Y is the
    ''' CLeastSquares.Value result at that record plus or minus the ATR times fMultiplier, and both
    ''' X arrays hold the record numbers. E.g. records 100 to 102 give three points per band.
    ''' </summary>
    Public Sub ATRBands(ByVal fMultiplier As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                            ByVal fCoefA As Double, ByVal fCoefB As Double, _
                            ByRef anXHi() As Integer, ByRef afYHi() As Single, _
                            ByRef anXLo() As Integer, ByRef afYLo() As Single, _
                            ByVal oData As CTrendline.structData, ByVal oIndicatorLib As CIndicatorLibBase)


        Dim sError As String = String.Empty
        Try
            'check if atr isn't initalized then do it right here
            If oData.afATR Is Nothing Then
                ' The ATR series is filled with a period of 14 on first use so the loop below can
                ' index afATR by record number.
                oData.InitAverageTrueRange(14, oIndicatorLib)
            End If

            Dim nCntr As Integer, nNumRecords As Integer, nRec As Integer
            ' The arrays get one more slot than this difference because the range is inclusive;
            ' nEndRec = nStartRec - 1 gives empty arrays and the loop does not run.
            nNumRecords = nEndRec - nStartRec
            nRec = nStartRec
            ReDim anXHi(nNumRecords)
            ReDim afYHi(nNumRecords)
            ReDim anXLo(nNumRecords)
            ReDim afYLo(nNumRecords)

            For nCntr = 0 To nNumRecords
                anXHi(nCntr) = nRec
                afYHi(nCntr) = CSng(CLeastSquares.Value(fCoefA, fCoefB, CSng(nRec)) + (oData.afATR(nRec) * fMultiplier))
                anXLo(nCntr) = nRec
                afYLo(nCntr) = CSng(CLeastSquares.Value(fCoefA, fCoefB, CSng(nRec)) - (oData.afATR(nRec) * fMultiplier))
                nRec += 1
            Next nCntr
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same bands for Single coefficients, reading ATR from oDP.ATR with no initialisation step; X
    ''' values are stored as Short, so CShort throws OverflowException for record numbers above
    ''' 32767.
    ''' </summary>
    Public Sub ATRBands(ByVal fMultiplier As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                        ByVal fCoefA As Single, ByVal fCoefB As Single, _
                        ByRef anXHi() As Short, ByRef afYHi() As Single, _
                        ByRef anXLo() As Short, ByRef afYLo() As Single, ByVal oDP As CNSDPBase)
        Dim sError As String = String.Empty
        Try
            Dim nCntr As Integer, nNumRecords As Integer, nRec As Integer
            nNumRecords = nEndRec - nStartRec
            nRec = nStartRec
            ReDim anXHi(nNumRecords)
            ReDim afYHi(nNumRecords)
            ReDim anXLo(nNumRecords)
            ReDim afYLo(nNumRecords)

            For nCntr = 0 To nNumRecords
                anXHi(nCntr) = CShort(nRec)
                afYHi(nCntr) = CLeastSquares.Value(fCoefA, fCoefB, nRec) + (oDP.ATR(nRec) * fMultiplier)
                anXLo(nCntr) = CShort(nRec)
                afYLo(nCntr) = CLeastSquares.Value(fCoefA, fCoefB, nRec) - (oDP.ATR(nRec) * fMultiplier)
                nRec += 1
            Next nCntr
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Flat bands around a fixed fPrice instead of a line; e.g. price 50, ATR 2 and multiplier 1.5
    ''' give 53 above and 47 below. X values are Short here too, with the same 32767 limit.
    ''' </summary>
    Public Sub ATRBands(ByVal fMultiplier As Single, ByVal nStartRec As Integer, _
                           ByVal nEndRec As Integer, ByVal fPrice As Single, _
                           ByRef anXHi() As Short, ByRef afYHi() As Single, _
                           ByRef anXLo() As Short, ByRef afYLo() As Single, ByVal oDP As CNSDPBase)
        Dim sError As String = String.Empty
        Try
            Dim nCntr As Integer, nNumRecords As Integer, nRec As Integer
            nNumRecords = nEndRec - nStartRec
            nRec = nStartRec
            ReDim anXHi(nNumRecords)
            ReDim afYHi(nNumRecords)
            ReDim anXLo(nNumRecords)
            ReDim afYLo(nNumRecords)

            For nCntr = 0 To nNumRecords
                anXHi(nCntr) = CShort(nRec)
                afYHi(nCntr) = fPrice + (oDP.ATR(nRec) * fMultiplier)
                anXLo(nCntr) = CShort(nRec)
                afYLo(nCntr) = fPrice - (oDP.ATR(nRec) * fMultiplier)
                nRec += 1
            Next nCntr
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

End Module
