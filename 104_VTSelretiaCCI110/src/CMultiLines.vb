' Keeps a set of polylines and text labels whose x values are record indices of a CNSDPBase data
' provider, and draws them on a CSystemPlotBase. Lines and strings are each held in parallel
' arrays that grow in blocks of nALLOCATIONSIZE, with a separate count of the slots in use. The
' index of a slot is the handle that the add methods return and that the get and append methods
' take. ExportDYObj/ImportDYObj and EncodeDY/DecodeDYObj save and restore both sets, writing each
' x as the provider's date for that record and mapping dates back to record indices on load. The
' plot methods hand the lines to PlotMultiLine and then draw each string themselves.
Imports ZenveLor

Public Class CMultiLines

    'caller should call oDP.BuildDateXRef() before calling this function
    'remember that the DateXRef may change in oDP so they should call BuildDateXRef at each OnCalculate where they are going to plot the line

    Private Const nALLOCATIONSIZE As Integer = 16

    ''' <summary>
    ''' Holds one inner array of x values per line. The add and append methods size each inner array
    ''' to exactly that line's point count. The outer array grows in blocks like the other per-line
    ''' arrays, so slots past mnNumLines are spare capacity.
    ''' </summary>
    Private manX()() As Integer 'one based on Price chart
    ''' <summary>
    ''' Holds the prices that match manX element by element; element n of both inner arrays together
    ''' form one point.
    ''' </summary>
    Private mafY()() As Single 'one based on Price chart
    ''' <summary>
    ''' Holds the box style of each line, which is passed straight to the plot call. The export and
    ''' encode methods do not write it, so after an import or decode every entry is 0.
    ''' </summary>
    Private manBox() As Integer
    ''' <summary>
    ''' Holds the number of points in each line. EncodeDY writes it as the line's point count, and
    ''' PlotMultiLine passes it with the rectangular arrays so the plotter knows how many columns of
    ''' each row are filled.
    ''' </summary>
    Private manNumPoints() As Integer
    ''' <summary>
    ''' Holds each line's index into the color, style and width arrays that the plot methods
    ''' receive; PlotMultiLine draws nothing if any line's index falls outside those arrays.
    ''' </summary>
    Private manStyleIndex() As Short 'one based
    ''' <summary>
    ''' Counts the lines in use, which is also the handle the next successful AddNewLine returns.
    ''' </summary>
    Private mnNumLines As Integer

    'Strings
    Private manXStr() As Integer 'one based on Price chart
    ''' <summary>
    ''' Holds each label's price position, matching manXStr by index.
    ''' </summary>
    Private mafYStr() As Single 'one based on Price chart
    Private masStr() As String
    ''' <summary>
    ''' Holds each label's index into the per-font width, height, color and format arrays given to
    ''' the text-plotting overloads.
    ''' </summary>
    Private manFontIndex() As Integer
    ''' <summary>
    ''' Counts the labels in use, which is also the handle the next AddString returns.
    ''' </summary>
    Private mnNumStrings As Integer


    ''' <summary>
    ''' Drops the per-line arrays so their memory can be reclaimed. It returns Nothing so a caller
    ''' can write obj = obj.Dispose() and drop its own reference in the same statement. The string
    ''' arrays and both counts keep their values.
    ''' </summary>
    Public Function Dispose() As CMultiLines
        'Because BarSpaceXRef may be huge
        'This should be called by the OnTerminate event of the highest level child
        Dim sNaErrStack As String = String.Empty
        Try
            manX = Nothing
            mafY = Nothing
            manBox = Nothing
            manNumPoints = Nothing
            manStyleIndex = Nothing
            Dispose = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            ' Only exceptions that the FilterNativeException filter accepts reach this handler,
            ' and the filter runs before the stack unwinds. The log entry appends sNaErrStack to
            ' the managed stack trace under a native-info heading. After logging, execution
            ' continues past End Try, so a function returns its type's default value. Exceptions
            ' the filter rejects propagate to the caller.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function


#Region " Properties "
    Public ReadOnly Property NumLines() As Integer
        Get
            Dim sNaErrStack As String = String.Empty
            Try
                Return mnNumLines
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property NumStrings() As Integer
        Get
            Dim sNaErrStack As String = String.Empty
            Try
                Return mnNumStrings
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
            End Try
        End Get
    End Property
#End Region

#Region " Lines "

    ''' <summary>
    ''' Adds a two-point line after checking that both x values are records the provider holds (0 to
    ''' oDP.NumRec - 1). With NumRec = 100, x values 5 and 99 pass, while an x of 100 returns -1
    ''' without storing anything.
    ''' </summary>
    Public Function AddNewLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, ByVal nStyleIndex As Integer, ByVal nBox As enuBoxStyle, ByVal oDP As CNSDPBase) As Integer
        '1st point of multiline starts the line, end of line is marked by a DateTime.MinValue point
        'returns handle to line
        Dim sNaErrStack As String = String.Empty
        Try
            If Math.Min(nX1, nX2) < 0 OrElse Math.Max(nX1, nX2) >= oDP.NumRec Then
                Return -1
            End If

            'grow array if needed
            Dim nSize As Integer
            Dim anX() As Integer
            Dim afY() As Single
            ' With no lines in use, fresh arrays of nALLOCATIONSIZE slots replace whatever the
            ' fields held.
            If mnNumLines = 0 Then
                nSize = nALLOCATIONSIZE
                ReDim manX(nSize - 1)
                ReDim mafY(nSize - 1)
                ReDim manBox(nSize - 1)
                ReDim manNumPoints(nSize - 1)
                ReDim manStyleIndex(nSize - 1)
            Else
                ' Capacity is read from manNumPoints, and all five arrays grow together by one
                ' block. With 16 lines stored, adding the 17th grows them from 16 to 32 slots.
                nSize = manNumPoints.Length
                If (mnNumLines + 1) > nSize Then
                    nSize += nALLOCATIONSIZE
                    ReDim Preserve manX(nSize - 1)
                    ReDim Preserve mafY(nSize - 1)
                    ReDim Preserve manBox(nSize - 1)
                    ReDim Preserve manNumPoints(nSize - 1)
                    ReDim Preserve manStyleIndex(nSize - 1)
                End If
            End If

            ' ReDim gives this line a new two-element array, so its inner length matches the count
            ' of 2 stored below.
            ReDim anX(1)
            manX(mnNumLines) = anX
            ReDim afY(1)
            mafY(mnNumLines) = afY

            manX(mnNumLines)(0) = nX1
            mafY(mnNumLines)(0) = fY1
            manX(mnNumLines)(1) = nX2
            mafY(mnNumLines)(1) = fY2

            manNumPoints(mnNumLines) = 2
            manBox(mnNumLines) = nBox
            manStyleIndex(mnNumLines) = nStyleIndex

            mnNumLines += 1

            ' The handle is the slot index before the increment: the first line gets 0, the second
            ' gets 1.
            Return mnNumLines - 1
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores a line of any length. nNumPoints must be positive and equal the length of both
    ''' arrays; otherwise -1 is returned and nothing changes. Unlike the two-point overload, this
    ''' one does not check x values against the provider.
    ''' </summary>
    Public Function AddNewLine(ByVal anX() As Integer, ByVal afY() As Single, ByVal nNumPoints As Integer, ByVal nStyleIndex As Integer, ByVal nBox As enuBoxStyle) As Integer
        '1st point of multiline starts the line
        'returns handle to line
        Dim sNaErrStack As String = String.Empty
        Try
            If nNumPoints = 0 Then Return -1
            If anX Is Nothing Or afY Is Nothing Then Return -1
            ' With nNumPoints = 3, both arrays must have an upper bound of 2, so a 3-element x
            ' array paired with a 2-element price array returns -1.
            If UBound(anX) <> nNumPoints - 1 Or UBound(afY) <> nNumPoints - 1 Then Return -1

            'grow array if needed
            Dim nSize As Integer
            If mnNumLines = 0 Then
                nSize = nALLOCATIONSIZE
                ReDim manX(nSize - 1)
                ReDim mafY(nSize - 1)
                ReDim manBox(nSize - 1)
                ReDim manNumPoints(nSize - 1)
                ReDim manStyleIndex(nSize - 1)
            Else
                nSize = manNumPoints.Length
                If (mnNumLines + 1) > nSize Then
                    nSize += nALLOCATIONSIZE
                    ReDim Preserve manX(nSize - 1)
                    ReDim Preserve mafY(nSize - 1)
                    ReDim Preserve manBox(nSize - 1)
                    ReDim Preserve manNumPoints(nSize - 1)
                    ReDim Preserve manStyleIndex(nSize - 1)
                End If
            End If

            ' Clone stores separate copies, so later changes to the caller's arrays do not alter
            ' the line, and the stored inner length equals nNumPoints.
            manX(mnNumLines) = anX.Clone
            mafY(mnNumLines) = afY.Clone
            manNumPoints(mnNumLines) = nNumPoints
            manBox(mnNumLines) = nBox
            manStyleIndex(mnNumLines) = nStyleIndex

            mnNumLines += 1

            Return mnNumLines - 1
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds one point to the end of an existing line by growing that line's two inner arrays by one
    ''' element. A handle outside 0 to mnNumLines - 1 returns -1.
    ''' </summary>
    Public Function AppendToLine(ByVal nHandle As Integer, ByVal nX As Integer, ByVal afY As Single) As Integer
        'causes less memory copying than passing numpoints=1 to the other AppendToLine function
        Dim sNaErrStack As String = String.Empty
        Try
            If nHandle < 0 Or nHandle >= mnNumLines Then Return -1

            ' The new upper bound is the old point count. A line with 2 points gets upper bound 2
            ' (length 3), the new point goes into index 2, and the count becomes 3.
            ReDim Preserve manX(nHandle)(manNumPoints(nHandle))
            ReDim Preserve mafY(nHandle)(manNumPoints(nHandle))

            manX(nHandle)(manNumPoints(nHandle)) = nX
            mafY(nHandle)(manNumPoints(nHandle)) = afY

            manNumPoints(nHandle) += 1

            Return nHandle
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Appends a run of points. Both arrays must be non-null and of equal length, or -1 is
    ''' returned. An empty pair leaves the line as it was, because the arrays are redimensioned to
    ''' their current length and the loop does not run.
    ''' </summary>
    Public Function AppendToLine(ByVal nHandle As Integer, ByVal anX() As Integer, ByVal afY() As Single) As Integer
        Dim sNaErrStack As String = String.Empty
        Try
            If nHandle < 0 Or nHandle >= mnNumLines Then Return -1
            If anX Is Nothing Or afY Is Nothing Then Return -1
            If UBound(anX) <> UBound(afY) Then Return -1

            ' The new upper bound is the count plus the new upper bound. For 3 stored points and 2
            ' new ones that gives upper bound 4, the new points land in indices 3 and 4, and the
            ' count becomes 5.
            ReDim Preserve manX(nHandle)(manNumPoints(nHandle) + UBound(anX))
            ReDim Preserve mafY(nHandle)(manNumPoints(nHandle) + UBound(afY))

            Dim n As Integer
            For n = 0 To UBound(anX)
                manX(nHandle)(manNumPoints(nHandle) + n) = anX(n)
                mafY(nHandle)(manNumPoints(nHandle) + n) = afY(n)
            Next

            manNumPoints(nHandle) += UBound(anX) + 1

            Return nHandle
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns copies of a line's points, together with its count, style and box, through the ByRef
    ''' arguments. A handle at or above mnNumLines returns -1 and leaves the arguments untouched.
    ''' </summary>
    Public Function GetLine(ByVal nHandle As Integer, ByRef anX() As Integer, ByRef afY() As Single, ByRef nNumPoints As Integer, ByRef nStyleIndex As Integer, ByRef nBox As enuBoxStyle) As Integer
        Dim sNaErrStack As String = String.Empty
        Try
            If mnNumLines <= 0 Or mnNumLines <= nHandle Then Return -1

            ' Clone hands back separate arrays, so changes the caller makes do not reach the
            ' stored line.
            anX = manX(nHandle).Clone
            afY = mafY(nHandle).Clone
            nNumPoints = manNumPoints(nHandle)
            nStyleIndex = manStyleIndex(nHandle)
            nBox = manBox(nHandle)

            Return nHandle
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Adds a text label at (nX1, fY1) with the given font index; the x value is not range-checked.
    ''' Growth follows the same block scheme as lines, with capacity read from masStr.
    ''' </summary>
    Public Function AddString(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nFontIndex As Integer, ByVal sString As String) As Integer
        'returns handle to string
        Dim sNaErrStack As String = String.Empty
        Try
            'grow array if needed
            Dim nSize As Integer
            If mnNumStrings = 0 Then
                nSize = nALLOCATIONSIZE
                ReDim manXStr(nSize - 1)
                ReDim mafYStr(nSize - 1)
                ReDim masStr(nSize - 1)
                ReDim manFontIndex(nSize - 1)
            Else
                nSize = masStr.Length
                If (mnNumStrings + 1) > nSize Then
                    nSize += nALLOCATIONSIZE
                    ReDim Preserve manXStr(nSize - 1)
                    ReDim Preserve mafYStr(nSize - 1)
                    ReDim Preserve masStr(nSize - 1)
                    ReDim Preserve manFontIndex(nSize - 1)
                End If
            End If

            manXStr(mnNumStrings) = nX1
            mafYStr(mnNumStrings) = fY1
            masStr(mnNumStrings) = sString
            manFontIndex(mnNumStrings) = nFontIndex

            mnNumStrings += 1

            Return mnNumStrings - 1
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads a label back by handle. A handle at or above mnNumStrings returns -1 and leaves the
    ''' arguments unchanged.
    ''' </summary>
    Public Function GetString(ByVal nHandle As Integer, ByRef anX As Integer, ByRef afY As Single, ByRef nFontIndex As Integer, ByRef sString As String) As Integer
        Dim sNaErrStack As String = String.Empty
        Try
            If mnNumStrings <= 0 Or mnNumStrings <= nHandle Then Return -1

            anX = manXStr(nHandle)
            afY = mafYStr(nHandle)
            nFontIndex = manFontIndex(nHandle)
            sString = masStr(nHandle)

            Return nHandle
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces all line storage with copies of the caller's arrays. Each inner x and price array
    ''' is cloned, as are the box, count and style arrays. nNumLines is taken as given, and the
    ''' strings are not touched. Later AddNewLine calls read capacity from the length of
    ''' anNumPoints.
    ''' </summary>
    Public Sub LoadAllLines(ByVal anX()() As Integer, ByVal afY()() As Single, ByVal anBox() As Integer, ByVal anNumPoints() As Integer, ByVal anStyleIndex As Short(), ByVal nNumLines As Integer)
        'used by the WS Indicators
        Dim sNaErrStack As String = String.Empty
        Try
            ' The outer arrays are sized from anX's bounds rather than from nNumLines, so slots
            ' beyond nNumLines are copied as well.
            Dim nUBnd As Integer = UBound(anX)
            ReDim manX(nUBnd)
            ReDim mafY(nUBnd)
            Dim n As Integer
            For n = 0 To nUBnd
                manX(n) = anX(n).Clone
                mafY(n) = afY(n).Clone
            Next n
            manBox = anBox.Clone
            manNumPoints = anNumPoints.Clone
            manStyleIndex = anStyleIndex.Clone

            mnNumLines = nNumLines
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Sub
#End Region

#Region " DY/NST  "

    ''' <summary>
    ''' Appends the lines and strings to an Object array in a flat layout that ImportDYObj reads
    ''' back; the caller's array grows in place, since it is ByRef, and is also returned. The layout
    ''' is a Short line count, then for each line its x values converted by oDP.Date, its prices and
    ''' its Short style index. Then come a Short string count and four items per string: date,
    ''' price, font index and text.
    ''' </summary>
    Public Function ExportDYObj(ByRef oDYObj() As Object, ByVal oDP As CNSDPBase) As Object()
        Dim sNaErrStack As String = String.Empty
        Try
            Dim nNextIndex As Integer
            ' A Nothing array starts the layout at item 0. Otherwise the layout is appended after
            ' the existing items, so several objects can share one array.
            If oDYObj Is Nothing Then
                nNextIndex = 0
            Else
                nNextIndex = oDYObj.Length
            End If
            ReDim Preserve oDYObj(nNextIndex)

            'Lines
            oDYObj(nNextIndex) = CShort(mnNumLines)
            nNextIndex += 1
            Dim nPt As Integer
            Dim nNextX As Integer
            Dim nNextY As Integer
            For nPt = 0 To mnNumLines - 1
                'Dates/Prices/Box Style
                nNextX = manX(nPt).Length
                nNextY = 2 * nNextX + 1
                ReDim Preserve oDYObj(nNextIndex + nNextY - 1)
                Dim n As Integer
                For n = 0 To UBound(manX(nPt))
                    oDYObj(nNextIndex + n) = oDP.Date(manX(nPt)(n))
                    oDYObj(nNextIndex + n + nNextX) = mafY(nPt)(n)
                Next
                'Line style
                oDYObj(nNextIndex + nNextY - 1) = manStyleIndex(nPt)
                nNextIndex += nNextY
            Next nPt

            'Strings
            ReDim Preserve oDYObj(nNextIndex + 4 * mnNumStrings)
            oDYObj(nNextIndex) = CShort(mnNumStrings)
            nNextIndex += 1
            For nPt = 0 To mnNumStrings - 1
                oDYObj(nNextIndex) = oDP.Date(manXStr(nPt))
                oDYObj(nNextIndex + 1) = mafYStr(nPt)
                oDYObj(nNextIndex + 2) = manFontIndex(nPt)
                oDYObj(nNextIndex + 3) = masStr(nPt)
                nNextIndex += 4
            Next nPt

            Return oDYObj
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds lines and strings from the layout ExportDYObj writes, starting at nStart. Each
    ''' line's length is found by counting consecutive DateTime items, item types are checked before
    ''' anything is read, and every date is mapped back to a record with oDP.FindRecordByDate. Any
    ''' mismatch or unfound date clears everything and returns -1. On success it returns the index
    ''' just past the consumed items.
    ''' </summary>
    Public Function ImportDYObj(ByVal oDYObj() As Object, ByVal nStart As Integer, ByVal oDP As CNSDPBase) As Integer
        Dim bError As Boolean
        Dim nLines As Integer
        Dim nStrings As Integer
        Dim sNaErrStack As String = String.Empty

        Try
            Dim nCurrent As Integer = nStart
            'Lines
            If oDYObj Is Nothing OrElse oDYObj.Length < 1 Then
                bError = True
            Else
                Dim nNumStrings As Integer
                ' CInt accepts the boxed Short count. nNumLines is an upper bound, so a count of 0
                ' gives empty arrays and the loop does not run.
                nLines = CInt(oDYObj(nCurrent))
                Dim nNumLines As Integer = nLines - 1
                nCurrent += 1
                ReDim manX(nNumLines)
                ReDim mafY(nNumLines)
                ReDim manNumPoints(nNumLines)
                ReDim manStyleIndex(nNumLines)
                ReDim manBox(nNumLines)
                Dim nLnIndex As Integer
                For nLnIndex = 0 To nNumLines
                    Dim nNumPoints As Integer = 0
                    ' A line's dates end at the first item that is not a DateTime, which in
                    ' exported data is the line's first price.
                    While nCurrent + nNumPoints < oDYObj.Length AndAlso oDYObj(nCurrent + nNumPoints).GetType Is GetType(DateTime)
                        nNumPoints += 1
                    End While
                    Dim nUB As Integer = nNumPoints - 1
                    Dim nIndex As Integer
                    ' After the dates, prices and style, one more item must exist, because the
                    ' string count follows the lines. In the 11-item example the line starts at
                    ' nCurrent = 1 with 2 points, and 11 > 1 + 4 + 1 passes.
                    If nNumPoints = 0 OrElse oDYObj.Length <= nCurrent + 2 * nNumPoints + 1 Then
                        bError = True
                    Else
                        For nIndex = 0 To nUB
                            If oDYObj(nCurrent + nIndex + nNumPoints).GetType IsNot GetType(Single) Then
                                bError = True
                            End If
                        Next nIndex

                        If oDYObj(nCurrent).GetType IsNot GetType(DateTime) Then bError = True
                        If oDYObj(nCurrent + 2 * nNumPoints).GetType IsNot GetType(Short) Then bError = True
                    End If
                    ' Once bError is set, whether by these checks or by an unfound date in the
                    ' previous line, the loop stops and the string section is skipped.
                    If bError Then
                        Exit For
                    Else
                        ReDim Preserve manX(nLnIndex)(nUB)
                        ReDim Preserve mafY(nLnIndex)(nUB)
                        For nIndex = 0 To nUB
                            ' FindRecordByDate gives -1 for a date the provider does not hold. The
                            ' rest of the line is still read, but the whole load is then
                            ' discarded.
                            manX(nLnIndex)(nIndex) = oDP.FindRecordByDate(CDate(oDYObj(nCurrent + nIndex)))
                            mafY(nLnIndex)(nIndex) = CSng(oDYObj(nCurrent + nIndex + nNumPoints))
                            If manX(nLnIndex)(nIndex) = -1 Then 'some date not found
                                bError = True
                                'If some are invalid, make them all invalid, because others will be wrong too
                            End If
                        Next
                        manNumPoints(nLnIndex) = nNumPoints
                        manStyleIndex(nLnIndex) = CShort(oDYObj(nCurrent + 2 * nNumPoints))
                    End If
                    'End if!bError
                    nCurrent += 2 * nNumPoints + 1
                Next

                'Strings
                If bError OrElse oDYObj.Length <= nCurrent Then
                    bError = True
                Else
                    ' In the example, nCurrent is 6 here: item 6 gives one string, whose fields
                    ' occupy items 7-10.
                    nStrings = CInt(oDYObj(nCurrent))
                    nNumStrings = nStrings - 1
                    nCurrent += 1
                    ReDim manXStr(nNumStrings)
                    ReDim mafYStr(nNumStrings)
                    ReDim manFontIndex(nNumStrings)
                    ReDim masStr(nNumStrings)
                    For nLnIndex = 0 To nNumStrings
                        ' Each string needs four items starting at nCurrent; the load fails if the
                        ' array ends sooner.
                        If oDYObj.Length < nCurrent + 4 Then
                            bError = True
                        Else
                            If oDYObj(nCurrent).GetType IsNot GetType(DateTime) Then bError = True
                            If oDYObj(nCurrent + 1).GetType IsNot GetType(Single) Then bError = True
                            ' The font index may arrive as a Short or an Integer (ExportDYObj
                            ' writes the Integer field), and either one is converted with CShort.
                            If oDYObj(nCurrent + 2).GetType IsNot GetType(Short) AndAlso oDYObj(nCurrent + 2).GetType IsNot GetType(Integer) Then bError = True
                            If oDYObj(nCurrent + 3).GetType IsNot GetType(String) Then bError = True
                        End If
                        If bError Then
                            Exit For
                        Else
                            manXStr(nLnIndex) = oDP.FindRecordByDate(CDate(oDYObj(nCurrent)))
                            mafYStr(nLnIndex) = CSng(oDYObj(nCurrent + 1))
                            manFontIndex(nLnIndex) = CShort(oDYObj(nCurrent + 2))
                            masStr(nLnIndex) = CStr(oDYObj(nCurrent + 3))
                            If manXStr(nLnIndex) = -1 Then
                                bError = True
                                'If some are invalid, make them all invalid, because others will be wrong too
                                Exit For
                            End If
                        End If
                        'End if!bError
                        nCurrent += 4
                    Next
                End If
            End If

            ' Any error leaves the object with no lines and no strings rather than a partial set.
            ' On success the counts are set only now, so they match the arrays filled above.
            If bError Then
                mnNumLines = 0
                manX = Nothing
                mafY = Nothing
                manBox = Nothing
                manNumPoints = Nothing
                manStyleIndex = Nothing
                mnNumStrings = 0
                manXStr = Nothing
                mafYStr = Nothing
                manFontIndex = Nothing
                masStr = Nothing
                Return -1
            Else
                mnNumLines = nLines
                mnNumStrings = nStrings
                ' In the example starting at nStart = 0, this returns 11, the length of the
                ' layout.
                Return nCurrent
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Writes the same content as ExportDYObj as little-endian bytes through a BinaryWriter, stores
    ''' the bytes in the ByRef argument and also returns them. The format starts with an Int16
    ''' holding the negated line count. Each line follows as an Int16 point count, that many Doubles
    ''' (OLE Automation dates of each x via oDP.Date), that many Singles and an Int16 style. Then
    ''' come an Int16 string count and, for each string, a Double date, a Single price, an Int16
    ''' font index, an Int16 text length and the text.
    ''' </summary>
    Public Function EncodeDY(ByRef oDYObj() As Byte, ByVal oDP As CNSDPBase) As Byte()
        Dim sNaErrStack As String = String.Empty
        Try
            Dim omStream As New System.IO.MemoryStream(1024)
            Dim omWriter As New System.IO.BinaryWriter(omStream)

            Dim nCurrent As Integer = 0

            Try
                'Lines
                omWriter.Write(CShort(-mnNumLines))
                nCurrent += 1
                Dim nX As Integer
                Dim nNextX As Integer
                Dim nNextY As Integer
                Dim n As Integer
                ' A 2-point line takes 2 + 16 + 8 + 2 = 28 bytes, so one such line and no strings
                ' encode to 32 bytes including the two counts.
                For nX = 0 To mnNumLines - 1
                    'Dates/Prices/Box Style
                    nNextX = manX(nX).Length
                    nNextY = 2 * nNextX + 1
                    ' The decoder reads exactly this many dates and prices, so the inner array
                    ' length the loops below use must equal manNumPoints, as the add and append
                    ' methods keep it.
                    omWriter.Write(CShort(manNumPoints(nX))) 'number of points in this line
                    For n = 0 To UBound(manX(nX))
                        omWriter.Write(oDP.Date(manX(nX)(n)).ToOADate)
                    Next
                    For n = 0 To UBound(manX(nX))
                        omWriter.Write(CSng(mafY(nX)(n)))
                    Next
                    'Line style
                    omWriter.Write(manStyleIndex(nX))
                    nCurrent += nNextY
                Next nX

                'Strings
                omWriter.Write(CShort(mnNumStrings))
                nCurrent += 1
                For nX = 0 To mnNumStrings - 1
                    omWriter.Write(oDP.Date(manXStr(nX)).ToOADate)
                    omWriter.Write(CSng(mafYStr(nX)))
                    omWriter.Write(CShort(manFontIndex(nX)))
                    ' BinaryWriter.Write(String) adds its own 7-bit encoded length prefix and the
                    ' UTF-8 bytes. DecodeDYObj reads this Int16 first so the two stay aligned.
                    omWriter.Write(CShort(masStr(nX).Length))
                    omWriter.Write(CStr(masStr(nX)))
                    nCurrent += 4
                Next

                ' ToArray is taken before the Finally closes the writer, and closing the writer
                ' also closes the stream.
                oDYObj = omStream.ToArray
                Return oDYObj
            Catch ex As Exception
                ' The exception is rethrown to the outer handler, and the Finally still closes the
                ' writer.
                Throw ex
            Finally
                omWriter.Close()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Reads the byte format EncodeDY writes and rebuilds lines and strings, mapping each OLE
    ''' Automation date back to a record with oDP.FindRecordByDate. The stream always starts at byte
    ''' 0 of the array; nStart only seeds the returned counter. The counter advances in
    ''' ImportDYObj's item units (1 per count, 2 * points + 1 per line, 4 per string), not in bytes.
    ''' Any error or unfound date clears everything and returns -1.
    ''' </summary>
    Public Function DecodeDYObj(ByVal oDYObj() As Byte, ByVal nStart As Integer, ByVal oDP As CNSDPBase) As Integer
        Dim bError As Boolean
        Dim nLines As Integer
        Dim nStrings As Integer
        Dim sNaErrStack As String = String.Empty
        Try
            Dim nCurrent As Integer = nStart
            ' If() substitutes an empty array so the MemoryStream constructor gets a non-null
            ' buffer; a Nothing input is then flagged by the check below.
            Dim omStream As New System.IO.MemoryStream(If(oDYObj, New Byte() {}))
            Dim omReader As New System.IO.BinaryReader(omStream)

            Try

                'Lines
                If oDYObj Is Nothing OrElse oDYObj.Length < 1 Then
                    bError = True
                Else
                    Dim nNumStrings As Integer
                    nLines = -omReader.ReadInt16
                    ' A positive stored count negates to a negative value and returns -1 here.
                    ' This early return leaves the existing lines and strings unchanged, and the
                    ' Finally still closes the reader.
                    If nLines < 0 Then
                        Return -1
                    End If
                    Dim nNumLines As Integer = nLines - 1
                    nCurrent += 1
                    ReDim manX(nNumLines)
                    ReDim mafY(nNumLines)
                    ReDim manNumPoints(nNumLines)
                    ReDim manStyleIndex(nNumLines)
                    ReDim manBox(nNumLines)
                    Dim nLnIndex As Integer
                    For nLnIndex = 0 To nNumLines
                        ' A stored point count of zero flags an error, and the loop exits without
                        ' reading further.
                        Dim nNumPoints As Integer = omReader.ReadInt16
                        Dim nUB As Integer = nNumPoints - 1
                        If nNumPoints = 0 Then bError = True
                        If Not bError Then
                            ReDim Preserve manX(nLnIndex)(nUB)
                            ReDim Preserve mafY(nLnIndex)(nUB)
                            Dim nIndex As Integer
                            For nIndex = 0 To nUB
                                ' An unfound date flags the error, but the line's remaining dates,
                                ' prices and style are still read; the next iteration then exits
                                ' at the bError check.
                                manX(nLnIndex)(nIndex) = oDP.FindRecordByDate(DateTime.FromOADate(omReader.ReadDouble))
                                If manX(nLnIndex)(nIndex) = -1 Then 'some date not found
                                    bError = True
                                    'If some are invalid, make them all invalid, because others will be wrong too
                                End If
                            Next nIndex
                            For nIndex = 0 To nUB
                                mafY(nLnIndex)(nIndex) = omReader.ReadSingle
                            Next nIndex
                            manNumPoints(nLnIndex) = nNumPoints
                            manStyleIndex(nLnIndex) = omReader.ReadInt16
                        Else
                            Exit For
                        End If
                        'End If!bError
                        nCurrent += 2 * nNumPoints + 1
                    Next

                    'Strings
                    nStrings = If(bError, 0, omReader.ReadInt16)
                    nNumStrings = nStrings - 1
                    nCurrent += 1
                    ReDim manXStr(nNumStrings)
                    ReDim mafYStr(nNumStrings)
                    ReDim manFontIndex(nNumStrings)
                    ReDim masStr(nNumStrings)
                    For nLnIndex = 0 To nNumStrings
                        If Not bError Then
                            manXStr(nLnIndex) = oDP.FindRecordByDate(DateTime.FromOADate(omReader.ReadDouble))
                            mafYStr(nLnIndex) = omReader.ReadSingle
                            manFontIndex(nLnIndex) = omReader.ReadInt16
                            ' nLen steps over the Int16 length that EncodeDY writes before each
                            ' string.
                            Dim nLen As Integer = omReader.ReadInt16
                            masStr(nLnIndex) = omReader.ReadString 'the string is stored with its own length prefix after nLen
                            If manXStr(nLnIndex) = -1 Then
                                bError = True
                                'If some are invalid, make them all invalid, because others will be wrong too
                                Exit For
                            End If
                        Else
                            Exit For
                        End If
                        'End If!bError
                        nCurrent += 4
                    Next
                End If ' not bError from before
            Catch ex As Exception
                ' Read failures, such as running off the end of the stream, are rethrown to the
                ' outer handler, so the clear-out below does not run for them.
                Throw ex
            Finally
                omReader.Close()
            End Try

            ' For one 2-point line and no strings, starting at nStart = 0, the success path
            ' returns 1 + 5 + 1 = 7.
            If bError Then
                mnNumLines = 0
                manX = Nothing
                mafY = Nothing
                manBox = Nothing
                manNumPoints = Nothing
                manStyleIndex = Nothing
                mnNumStrings = 0
                manXStr = Nothing
                mafYStr = Nothing
                manFontIndex = Nothing
                masStr = Nothing
                Return -1
            Else
                mnNumLines = nLines
                mnNumStrings = nStrings
                Return nCurrent
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Function
#End Region


#Region " CALLERS ARE RESPONSIBLE FOR PLOTBASECHART "

    ''' <summary>
    ''' Draws the lines in the price zone through PlotMultiLine, then draws each label with
    ''' PlotPriceText, passing only its stored x, price and text.
    ''' </summary>
    Public Sub PlotPriceMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal oPlot As CSystemPlotBase)
        'does not add strings
        Dim sNaErrStack As String = String.Empty
        Try
            'callers should call oDP.BuildDateRef() below here for line length to be adjusted for latest BarSpaceXRef
            PlotMultiLine(enuPCDChartZone.zonePrice, anLineColor, anLineStyle, anLineWidth, oPlot, Nothing, Nothing)
            Dim n As Integer
            For n = 0 To mnNumStrings - 1
                oPlot.PlotPriceText(manXStr(n), mafYStr(n), masStr(n)) 'no need to convert chart zone values, input is already in datapoint values
            Next n
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same drawing, but each label takes its width, height, color and format from the
    ''' caller's arrays at the label's font index. Those arrays need an element for every stored
    ''' font index, and the font position is passed as Nothing.
    ''' </summary>
    Public Sub PlotPriceMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal afWidth() As Single, ByVal afHeight() As Single, ByVal alColor() As Object, ByVal aoFont() As Object, ByVal atFormat() As enuTextFormat, ByVal oPlot As CSystemPlotBase)
        'does add strings
        Dim sNaErrStack As String = String.Empty
        Try
            'callers should call oDP.BuildDateRef() below here for line length to be adjusted for latest BarSpaceXRef
            PlotMultiLine(enuPCDChartZone.zonePrice, anLineColor, anLineStyle, anLineWidth, oPlot, Nothing, Nothing)
            Dim n As Integer
            Dim nFontIndex As Integer
            For n = 0 To mnNumStrings - 1
                nFontIndex = manFontIndex(n)
                oPlot.PlotPriceText(manXStr(n), mafYStr(n), masStr(n), afWidth(nFontIndex), afHeight(nFontIndex), alColor(nFontIndex), Nothing, atFormat(nFontIndex)) 'no need to convert chart zone values, input is already in datapoint values
            Next n
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the lines in the full-chart zone, passing afMin and afMax through to
    ''' PlotFullMultiPolyLine.
    ''' </summary>
    Public Sub PlotFullMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal oPlot As CSystemPlotBase, ByVal afMin() As Single, ByVal afMax() As Single)
        'does not add strings
        Dim sNaErrStack As String = String.Empty
        Try
            'callers should call oDP.BuildDateRef() below here for line length to be adjusted for latest BarSpaceXRef
            PlotMultiLine(enuPCDChartZone.zoneFull, anLineColor, anLineStyle, anLineWidth, oPlot, afMin, afMax)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Draws full-zone lines plus labels. Each label's width, height, color, font and format come
    ''' from the caller's arrays at its font index, and afMin and afMax go with every PlotFullText
    ''' call.
    ''' </summary>
    Public Sub PlotFullMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal afWidth() As Single, ByVal afHeight() As Single, ByVal alColor() As Object, ByVal aoFont() As Object, ByVal atFormat() As enuTextFormat, ByVal oPlot As CSystemPlotBase, ByVal afMin() As Single, ByVal afMax() As Single)
        'does add strings
        Dim sNaErrStack As String = String.Empty
        Try
            'callers should call oDP.BuildDateRef() below here for line length to be adjusted for latest BarSpaceXRef
            PlotMultiLine(enuPCDChartZone.zoneFull, anLineColor, anLineStyle, anLineWidth, oPlot, afMin, afMax)
            Dim n As Integer
            Dim nFontIndex As Integer
            For n = 0 To mnNumStrings - 1
                nFontIndex = manFontIndex(n)
                oPlot.PlotFullText(manXStr(n), mafYStr(n), masStr(n), _
                                  afMin, afMax, _
                                  afWidth(nFontIndex), afHeight(nFontIndex), _
                                  alColor(nFontIndex), aoFont(nFontIndex), atFormat(nFontIndex)) 'no need to convert chart zone values, input is already in datapoint values
            Next n
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNaErrStack) 'Set stack to begin that of the calling code
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNaErrStack, False)
        End Try
    End Sub

#End Region


#Region " LOCAL "
    ''' <summary>
    ''' Copies the jagged point arrays into two rectangular Single arrays, one row per line, and
    ''' passes them with the per-line box, count and style arrays to the plotter for the chosen
    ''' zone. It returns without drawing when there are no lines, when any input is Nothing, when
    ''' the color, style and width arrays differ in bounds, or when any line's style index lies
    ''' outside them.
    ''' </summary>
    Private Sub PlotMultiLine(ByVal enuChartZone As enuPCDChartZone, ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, ByVal oPlot As CSystemPlotBase, ByVal afMin() As Single, ByVal afMax() As Single)
        'lines are NOT grouped into polylines with similar colors/styles/widths in order to allow Full Box Selection

        'callers should call oDP.BuildDateRef() below here for line length to be adjusted for latest BarSpaceXRef
        If mnNumLines = 0 Then Exit Sub
        If oPlot Is Nothing Or anLineColor Is Nothing Or anLineStyle Is Nothing Or anLineWidth Is Nothing Then Exit Sub
        If UBound(anLineColor) <> UBound(anLineStyle) _
                Or UBound(anLineStyle) <> UBound(anLineWidth) Then Exit Sub

        Dim nIndex As Integer
        For nIndex = 0 To mnNumLines - 1
            If manStyleIndex(nIndex) < 0 _
                    Or manStyleIndex(nIndex) > UBound(anLineColor) Then Exit Sub
        Next
        Dim nNumPoints As Integer
        For nIndex = 0 To mnNumLines - 1
            ' Columns are sized to the longest line. With lines of 2 and 5 points the arrays are 2
            ' by 5; row 0 fills only columns 0-1, and its count of 2 goes in manNumPoints.
            If manNumPoints(nIndex) > nNumPoints Then nNumPoints = manNumPoints(nIndex)
        Next
        Dim afLineX(mnNumLines - 1, nNumPoints - 1) As Single
        Dim afLineY(mnNumLines - 1, nNumPoints - 1) As Single
        Dim n As Integer
        For nIndex = 0 To mnNumLines - 1
            For n = 0 To manNumPoints(nIndex) - 1
                afLineX(nIndex, n) = manX(nIndex)(n)
                afLineY(nIndex, n) = mafY(nIndex)(n)
            Next
        Next

        ' Any exception from the plotter is swallowed, so a failed draw leaves no log entry.
        Try
            Select Case enuChartZone
                Case enuPCDChartZone.zonePrice
                    ' Because of block growth, manBox, manNumPoints and manStyleIndex may be
                    ' longer than mnNumLines, so mnNumLines is passed as the number of rows in
                    ' use.
                    oPlot.PlotPriceMultiPolyLine(afLineX, afLineY, manBox, manNumPoints, manStyleIndex, mnNumLines, anLineColor, anLineStyle, anLineWidth)
                Case enuPCDChartZone.zoneFull
                    oPlot.PlotFullMultiPolyLine(afLineX, afLineY, manBox, manNumPoints, manStyleIndex, mnNumLines, anLineColor, anLineStyle, anLineWidth, afMin, afMax)
            End Select
        Catch ex As Exception
            'Probably called before Me has been fully added
        End Try
    End Sub
#End Region

End Class
