' Computes a seasonality profile from a price series and exposes it through the calculation
' interface inherited from CCalculationsBase. Calculate gets one-bar percent rate-of-change values
' from CIndicatorLib and groups them by each record's ordinal position within its calendar year.
' It averages each position geometrically across years, then compounds those averages into two
' Single arrays: a per-record series aligned with the input (array 0) and a one-year profile
' (array 1). Those two arrays are the only computed state: the array accessors read them, so
' Calculate must run before they return data, and Dispose releases them. Many other members of the
' base contract only raise E_NOTIMPL, and exceptions that modOTError.FilterNativeException accepts
' are logged and not rethrown, so in those cases a getter returns its type's default value.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices

''' <summary>
''' ComClass publishes the class to COM under the given class and interface GUIDs, so COM clients
''' depend on these values staying fixed.
''' </summary>
<ComClass("4E72BF64-C7E1-48CA-B24C-D3E54C399FCC", _
        "D5C970B8-B581-4728-9463-7C9F2EFD3AFD")> _
Public NotInheritable Class CCalc_SeasonalityModule
    Inherits CCalculationsBase
    Implements IDisposable

    Private mnNumPeriods As Short
    Private mlNumRec As Integer
    ''' <summary>
    ''' Output array 0: one value per input record, holding the compounded seasonal percent. Records
    ''' before the first full processed year stay 0.
    ''' </summary>
    Private mafSeasonality() As Single
    ''' <summary>
    ''' Output array 1: one value per ordinal record position within a year, holding the compounded
    ''' average-year percent. Its length is the largest record count seen in any processed year.
    ''' </summary>
    Private mafSeasonalityYear() As Single
    ''' <summary>
    ''' The only setting this calculation carries; Clone copies it to the new instance.
    ''' </summary>
    Private mnTerm As enuTerm

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROCEDURE As String = "Name"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            ' Every member uses the same guard: the Catch runs only when
            ' modOTError.FilterNativeException returns True for the current exception pointers.
            ' The error is then logged with sNATIVE_EXCEPTION_INFO appended and is not rethrown.
            Try

                Name = "Seasonality Module"
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                ' Logged and swallowed, so the property yields Nothing in this case.
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                    ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                    False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Const sPROCEDURE As String = "UniqueID"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' The unique identifier is the same text as the display name, so two instances of
                ' this class cannot be told apart by it.
                Return Name

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                    ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                    False)
            End Try

        End Get
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Const sPROCEDURE As String = "Term"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Term = mnTerm
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                    ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                    False)
            End Try

        End Get
        Set(ByVal Value As enuTerm)
            ' Plain store with no validation. Calculate does not read the value, but Clone carries
            ' it into the copy.
            mnTerm = Value
        End Set
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Const sPROCEDURE As String = "NumParameters"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' Zero parameters, which is why the ParameterName and ParameterValue members below
                ' have nothing to return and raise E_NOTIMPL for every index.
                NumParameters = 0
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                    ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                    False)
            End Try

        End Get
    End Property
    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Const PROCEDURE As String = "ParameterName"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' Raised inside the Try, so whether the caller sees the error depends on the
                ' filter. If the filter accepts it, the caller just gets Nothing.
                Err.Raise(E_NOTIMPL)
                ParameterName = Nothing
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Const sPROCEDURE As String = "ParameterValue"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' Raised for every index, consistent with NumParameters returning 0.
                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            ' This setter has no Try block, so the E_NOTIMPL error always reaches the caller,
            ' unlike the getter above.
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Const sPROCEDURE As String = "ParameterValueDefault"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Const sPROCEDURE As String = "NumArrays"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' Must match the cases handled in ArrayName, ArrayNumRec, ArrayType and
                ' ArraySingleData. Indices 0 and 1 are the only ones they accept.
                NumArrays = 2
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                    ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                    False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Const sPROCEDURE As String = "ArrayName"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Select Case nArrayIndex
                    Case 0
                        ' Index 0 is the per-record series held in mafSeasonality.
                        ArrayName = "Seasonality"

                        Exit Property

                    Case 1
                        ' Index 1 is the one-year profile held in mafSeasonalityYear.
                        ArrayName = "Pure Data"

                        Exit Property

                    Case Else
                        ' Any index other than 0 or 1 raises E_NOTIMPL. If the filter accepts it,
                        ' the caller gets Nothing.
                        Err.Raise(E_NOTIMPL)
                        ArrayName = Nothing
                        Exit Property

                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Const sPROCEDURE As String = "ArrayNumRec"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Select Case nArrayIndex
                    Case 0
                        ' Reads Length directly, so before Calculate has run or after Dispose the
                        ' array is Nothing and this throws instead of returning 0. After Calculate
                        ' it equals oDP.NumRec.
                        ArrayNumRec = mafSeasonality.Length

                        Exit Property

                    Case 1
                        ' The year profile length, which is 0 when Calculate found no full year to
                        ' process.
                        ArrayNumRec = mafSeasonalityYear.Length

                        Exit Property

                    Case Else
                        Err.Raise(E_NOTIMPL)
                        Exit Property

                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
    End Property

    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType
        Const sPROCEDURE As String = "ArrayType"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            Select Case nArrayIndex

                Case 0
                    ' Both arrays are Single, which is why only ArraySingleData and SingleData
                    ' serve real data.
                    ArrayType = enumCalculationArrayType.enuSingle
                    Exit Function

                Case 1
                    ArrayType = enumCalculationArrayType.enuSingle
                    Exit Function

                Case Else
                    ' Unlike the sibling members, a bad index here throws
                    ' ArgumentOutOfRangeException rather than raising E_NOTIMPL. It is still
                    ' subject to the same filter-and-log Catch.
                    Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                False)
        End Try

    End Function

    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Const PROCEDURE As String = "ArraySingleData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            Select Case nArrayIndex
                Case 0

                    ' Returns Nothing rather than throwing when Calculate has not run or Dispose
                    ' has cleared the array.
                    If (mafSeasonality Is Nothing) Then
                        ArraySingleData = Nothing
                        Exit Function
                    Else
                        ' Hands out a clone, so a caller that modifies the returned array does not
                        ' change the stored results.
                        ArraySingleData = DirectCast(mafSeasonality.Clone(), Single())
                    End If
                    Exit Function


                Case 1

                    If (mafSeasonalityYear Is Nothing) Then
                        ArraySingleData = Nothing
                        Exit Function
                    Else
                        ' Array 1 is also exposed as a clone. It is the only way to read the year
                        ' profile, because SingleData and SetArraySingleData handle index 0 only.
                        ArraySingleData = DirectCast(mafSeasonalityYear.Clone(), Single())
                    End If
                    Exit Function

                Case Else
                    Err.Raise(E_NOTIMPL)
                    ArraySingleData = Nothing
                    Exit Function

            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                 ex.StackTrace & vbCrLf & vbCrLf & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                 False)
        End Try

    End Function

    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Const sPROCEDURE As String = "SetArraySingleData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try
            Select Case nArrayIndex
                Case 0
                    ' Only array 0 can be replaced from outside. The next Calculate call
                    ' overwrites it with a fresh ReDim.
                    mafSeasonality = CopyArray(afData)
                Case Else
                    Err.Raise(E_NOTIMPL)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Sub

    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Const sPROCEDURE As String = "SingleData"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Select Case nArrayIndex
                    ' lRec is a zero-based record index into array 0. An out-of-range lRec, or a
                    ' Nothing array, throws inside the Try and is subject to the filter.
                    Case 0 : SingleData = mafSeasonality(lRec)
                    Case Else

                        Err.Raise(E_NOTIMPL)
                        Exit Property

                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal Value As Single)
            Select Case nArrayIndex
                ' Writes straight into the stored series with no Try block, so a bad index or a
                ' Nothing array throws directly to the caller.
                Case 0 : mafSeasonality(lRec) = Value
                Case Else
                    Err.Raise(E_NOTIMPL)
                    Exit Property

            End Select
        End Set
    End Property

    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Const sPROCEDURE As String = "ArrayIntegerData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try
            ' Integer arrays are not produced by this calculation, since ArrayType reports Single
            ' for both arrays.
            Err.Raise(E_NOTIMPL)
            ArrayIntegerData = Nothing
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Function

    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Const sPROCEDURE As String = "SetArrayIntegerData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try
            Err.Raise(E_NOTIMPL)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Sub

    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Const sPROCEDURE As String = "IntegerData"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try
                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal Value As Integer)
            ' Raised outside any Try, so the error always reaches the caller.
            Err.Raise(E_NOTIMPL)
            Exit Property
        End Set
    End Property

    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        Const sPROCEDURE As String = "TrendLineData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            ' Trend lines are not part of this calculation. This and the two trend-line members
            ' that follow only raise E_NOTIMPL.
            Err.Raise(E_NOTIMPL)
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Function

    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        Const sPROCEDURE As String = "SetTrendLineData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Sub

    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            Const sPROCEDURE As String = "TrendLineDataByRecord"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get

    End Property

    Public Overrides Function Clone() As CCalculationsBase
        Const sPROCEDURE As String = "Clone"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            ' The new instance gets only Term. Its result arrays stay Nothing until Calculate is
            ' called on it.
            Dim oResult As New CCalc_SeasonalityModule
            oResult.Term = mnTerm

            'return result
            Clone = oResult

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Function

    Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal nStartRec As Integer)
        Const PROCEDURE As String = "Calculate"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            ' A fresh indicator library is created on every call, so no state is shared between
            ' calculations.
            Dim oIndLib As New CIndicatorLib
            Dim afROC() As Single

            ' Both outputs are reset before any early exit, so a run that stops early leaves array
            ' 0 as NumRec zeros and array 1 empty, never stale data. With NumRec = 0, array 0
            ' becomes empty too.
            ReDim mafSeasonality(oDP.NumRec - 1)
            ReDim mafSeasonalityYear(-1)

            ' One record yields no rate of change, so the all-zero series stands.
            If (oDP.NumRec <= 1) Then Exit Sub

            ' afROC is filled by the library, and the code below treats each entry as the percent
            ' change for its record, using 1 + afROC(lRec) / 100 as a growth factor. If the call
            ' reports failure, the zeroed outputs stand.
            If (Not oIndLib.indPriceRateOfChange(0, oDP.NumRec, oDP.ArrClose(), 1, afROC)) Then Exit Sub


            ' get indices of this year an next year
            Dim adDate() As Date = oDP.ArrDate()

            ' Processing starts at the year after the first record's year, so records in that
            ' first calendar year stay 0 and add nothing to the averages. The last year is
            ' included even if its data stops mid-year.
            Dim nStartYear As Integer = adDate(0).Year + 1
            Dim nEndYear As Integer = adDate(oDP.NumRec - 1).Year

            Dim lYear As Integer
            Dim lTempStartIndex As Integer
            Dim lTempEndIndex As Integer
            Dim lTempNumRecs As Integer

            Dim afDataIn() As Single
            Dim afDataOut() As Single
            Dim lRec As Integer
            Dim fResult As Single
            Dim lYearlyNumRecs As Integer

            'initiate the compouind ROC's of this year
            For lYear = nStartYear To nEndYear
                ' Array.BinarySearch needs adDate sorted ascending. When 1 January is not itself a
                ' record, the result is the bitwise complement of the index of the first later
                ' record.
                lTempStartIndex = Array.BinarySearch(adDate, New Date(lYear, 1, 1))
                ' Complementing again gives that first later record. Because lYear never exceeds
                ' the last record's year, such a record always exists and the index stays in
                ' range.
                If (lTempStartIndex < 0) Then lTempStartIndex = Not lTempStartIndex
                ' If the first record on or after 1 January falls in a later year, this year has
                ' no data and is skipped.
                If (adDate(lTempStartIndex).Year <> lYear) Then Continue For
                ' Searching for the last instant of 31 December finds the year's last record. For
                ' example, if the final record is 31 Dec at midnight, the search misses, returns
                ' the complement of the first January record's index, and the next line steps back
                ' one to the 31 Dec record.
                lTempEndIndex = Array.BinarySearch(adDate, New Date(adDate(lTempStartIndex).Year, 12, 31, 23, 59, 59))
                If (lTempEndIndex < 0) Then lTempEndIndex = (Not lTempEndIndex) - 1
                ' Keeps the end inside the NumRec records that afROC and mafSeasonality cover, in
                ' case adDate is longer.
                If (lTempEndIndex >= oDP.NumRec) Then lTempEndIndex = oDP.NumRec - 1

                ' Positions are ordinal records within the year, not calendar days. In a
                ' 252-record year, position 251 is simply the 252nd record, whatever its date.
                lTempNumRecs = lTempEndIndex - lTempStartIndex + 1
                ' The buffers grow to the longest year seen. ReDim Preserve keeps the sums already
                ' built for the earlier positions, and the new slots start at 0.
                If (lTempNumRecs > lYearlyNumRecs) Then
                    'The redim preserve is necceseary as we may have three different lenght yars (365366,367) and
                    'I don't want to assume anything on what year has the most days so ....
                    lYearlyNumRecs = lTempNumRecs
                    ReDim Preserve afDataIn(lYearlyNumRecs - 1)
                    ReDim Preserve afDataOut(lYearlyNumRecs - 1)
                End If

                For lRec = lTempStartIndex To lTempEndIndex
                    ' A zero slot means no year has reached this position yet, so it is seeded
                    ' with 1 as the start of a running product. A product that reaches exactly
                    ' zero is seeded again the same way.
                    If (afDataIn(lRec - lTempStartIndex) = 0) Then
                        afDataIn(lRec - lTempStartIndex) = 1
                    End If

                    ' afDataIn accumulates the product of growth factors for this position across
                    ' years, while afDataOut counts how many years contributed. For example, +2%
                    ' and then -1% give 1.02 × 0.99 = 1.0098 with a count of 2.
                    afDataIn(lRec - lTempStartIndex) = afDataIn(lRec - lTempStartIndex) * (1 + afROC(lRec) / 100)
                    afDataOut(lRec - lTempStartIndex) = afDataOut(lRec - lTempStartIndex) + 1
                Next lRec
            Next lYear

            ' aveare di roi of year
            For lRec = 0 To lYearlyNumRecs - 1
                If afDataOut(lRec) > 0 Then 'Should never be 0 Actualy but then again thisn is from the Calcmodule .... !
                    ' The n-th root turns each product into a geometric-mean daily factor. In the
                    ' example, 1.0098 ^ (1/2) ≈ 1.00489, an average of about +0.489% for that
                    ' position.
                    afDataIn(lRec) = afDataIn(lRec) ^ (1 / afDataOut(lRec))
                End If
            Next lRec

            ' fResult is set once before the year loop, so the compounding carries on from one
            ' year into the next rather than restarting each January.
            fResult = 1
            For lYear = nStartYear To nEndYear
                ' The year boundaries are found exactly as in the first pass, so each record maps
                ' to the same position used when the averages were built.
                lTempStartIndex = Array.BinarySearch(adDate, New Date(lYear, 1, 1))
                If (lTempStartIndex < 0) Then lTempStartIndex = Not lTempStartIndex
                If (adDate(lTempStartIndex).Year <> lYear) Then Continue For
                lTempEndIndex = Array.BinarySearch(adDate, New Date(adDate(lTempStartIndex).Year, 12, 31, 23, 59, 59))
                If (lTempEndIndex < 0) Then lTempEndIndex = (Not lTempEndIndex) - 1
                If (lTempEndIndex >= oDP.NumRec) Then lTempEndIndex = oDP.NumRec - 1
                For lRec = lTempStartIndex To lTempEndIndex
                    fResult = fResult * afDataIn(lRec - lTempStartIndex)
                    ' Each record receives the running compound of the average factors, expressed
                    ' in percent. For example, factors 1.00489 then 1.01 give 0.489 and then 100 ×
                    ' (1.00489 × 1.01 − 1) ≈ 1.494.
                    mafSeasonality(lRec) = 100 * (fResult - 1)
                Next lRec
            Next lYear

            ' One slot per position of the longest year. If no year was processed, lYearlyNumRecs
            ' is 0 and this gives an empty array.
            ReDim mafSeasonalityYear(lYearlyNumRecs - 1)
            fResult = 1
            For lRec = 0 To mafSeasonalityYear.Length - 1
                ' Compounds the averaged factors over a single year starting from 1, giving the
                ' typical cumulative percent path from the first to the last position of a year.
                fResult = fResult * afDataIn(lRec)
                mafSeasonalityYear(lRec) = 100 * (fResult - 1)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Sub


    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, _
                                            ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, _
                                            ByRef afData()() As Single)
        Const PROCEDURE As String = "PointAndFigureData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            ' Point-and-figure output is not produced by this calculation.
            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                False)
        End Try

    End Sub

    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, _
                                                ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, _
                                                ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, _
                                                ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, _
                                                ByRef bSignalOK As Boolean) As Boolean
        Const sPROCEDURE As String = "WildersPivotData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            ' Pivot data is not produced. If the filter accepts the error, the function returns
            ' False.
            Err.Raise(E_NOTIMPL)
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Function

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Const sPROCEDURE As String = "UpdateOrder"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' A fixed value reported to the host, unaffected by any instance state.
                UpdateOrder = 9
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                    ex.StackTrace & vbCrLf & vbCrLf & _
                                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                    False)
            End Try

        End Get
    End Property

    ' ** Date **
    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Const sPROCEDURE As String = "DateData"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' No date arrays exist here. This and the other date accessors only raise
                ' E_NOTIMPL.
                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal dDate As Date)
            ' Outside any Try, so the error always reaches the caller.
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Const sPROCEDURE As String = "SetArrayDateData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            Err.Raise(E_NOTIMPL)
            Exit Sub

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Sub

    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Const sPROCEDURE As String = "ArrayDateData"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try

            Err.Raise(E_NOTIMPL)
            ArrayDateData = Nothing
            Exit Function

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Function

    ' ** String **
    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Const sPROCEDURE As String = "StringValue"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                ' No string, boolean, date or double values are kept. These value properties raise
                ' E_NOTIMPL on get and set, and the setters pass the error straight to the caller.
                Err.Raise(E_NOTIMPL)
                StringValue = Nothing
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal Value As String)
            ' Raised outside any Try, so the caller always sees it.
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    ' ** Boolean **
    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Const sPROCEDURE As String = "BooleanValue"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal Value As Boolean)
            ' Raised outside any Try, so the caller always sees it.
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    ' ** Date **
    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Const sPROCEDURE As String = "DateValue"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal Value As Date)
            ' Raised outside any Try, so the caller always sees it.
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    ' ** Double **
    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Const sPROCEDURE As String = "DoubleValue"

            Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
            Try

                Err.Raise(E_NOTIMPL)
                Exit Property

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                                      ex.StackTrace & vbCrLf & vbCrLf & _
                                      "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                      False)
            End Try

        End Get
        Set(ByVal Value As Double)
            ' Raised outside any Try, so the caller always sees it.
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    ' ** Public Methods **
    ' ** IDisposable **
    Public Sub Dispose() Implements IDisposable.Dispose
        Const PROCEDURE As String = "Dispose"

        Dim sNATIVE_EXCEPTION_INFO As String = String.Empty
        Try
            'Dispose of instances of classes.
            mafSeasonality = Nothing
            ' After this, ArraySingleData returns Nothing, while ArrayNumRec and SingleData throw
            ' until Calculate builds new arrays.
            mafSeasonalityYear = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNATIVE_EXCEPTION_INFO)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                                  ex.StackTrace & vbCrLf & vbCrLf & _
                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNATIVE_EXCEPTION_INFO, _
                                  False)
        End Try

    End Sub

End Class
