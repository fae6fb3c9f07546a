' Holds a set of polylines and text labels that indicators draw on a chart, kept in parallel
' arrays indexed by the handle that each add method returns. Line and string X values are record
' indices of the CNSDPBase passed in. ExportDYObj and EncodeDY turn these indices into dates, as
' boxed Date objects or as OLE Automation doubles. ImportDYObj and DecodeDYObj map the dates back
' with FindRecordByDate and empty the whole object when a date is not found. Lines are built with
' AddNewLine, extended with AppendToLine or replaced wholesale with LoadAllLines, and each public
' plot method draws them through PlotMultiLine; three of the four plot methods also draw the
' strings. Public members log exceptions accepted by modOTError.FilterNativeException and do not
' rethrow them, so such a function then returns its type's default, for example 0 for a handle.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTIndicators110

''' <summary>
''' Each line handle indexes the same slot of manX, mafY, manBox, manNumPoints and manStyleIndex,
''' and each string handle indexes the same slot of the four string arrays. Slots at or above
''' mnNumLines or mnNumStrings are spare capacity, allocated in blocks of nALLOCATIONSIZE.
''' </summary>
Public Class CMultiLines

    '******************************************************************************
    'CLASS: CMultiLines
    '
    'DESCRIPTION:
    ' NOTE: In strict mode all values must be explicitly defined.
    ' Used by indicators to plot a polyline by connecting points o a chart.
    ' Points are defined by X and Y valuues.
    ' Each polyline can be displayed in different ways encoded by a styleindex
    ' that represent a set of indicators drawing instructions
    '
    ' PUBLIC PROPERTY LIST:
    'NumLines
    'NumStrings
    '
    ' PUBLIC METHOD LIST:
    'Dispose
    'AddNewLine
    'AppendToLine
    'GetLine
    'AddString
    'GetString
    'LoadAllLines
    'ExportDYObj
    'ImportDYObj
    'EncodeDY
    'DecodeDYObj
    'PlotPriceMultiLine
    'PlotFullMultiLine
    '
    ' PRIVATE PROPERTY LIST:
    ' (NONE)
    '
    ' PRIVATE METHOD LIST:
    'PlotMultiLine
    '******************************************************************************

#Region "Private Constant Declarations"

    '-------------------------------------
    '   PRIVATE CONSTANTS
    '-------------------------------------
    Private Const nALLOCATIONSIZE As Integer = 16

#End Region

#Region "Private Member Variable Declarations"

    '-------------------------------------
    '    PRIVATE VARIABLES
    '-------------------------------------
#Region "Lines"
    ' Quick and dirty.
    ' Must set all arrays simultaneously.
    Private manX()() As Integer
    ''' <summary>
    ''' The outer arrays hold one entry per line slot and the inner arrays hold that line's points,
    ''' with each Y value in mafY matching the X record index at the same position in manX.
    ''' </summary>
    Private mafY()() As Single
    ''' <summary>
    ''' Box style per line, stored as Integer; the import and decode paths leave it at 0 because
    ''' their buffers carry no box value.
    ''' </summary>
    Private manBox() As Integer
    ''' <summary>
    ''' Point count of each line; its Length is also read as the capacity of all five line arrays,
    ''' which is why they have to be resized to the same length together.
    ''' </summary>
    Private manNumPoints() As Integer
    ''' <summary>
    ''' Index into the color, style and width arrays handed to the plot methods; PlotMultiLine draws
    ''' nothing if any used entry falls outside them.
    ''' </summary>
    Private manStyleIndex() As Short
    ''' <summary>
    ''' Count of used line slots, which is also the handle the next AddNewLine call returns.
    ''' </summary>
    Private mnNumLines As Integer
#End Region

#Region "Strings"
    ' Strings are displayed using a labelled reference.
    ' To show the same string at different places require
    ' multiple entries in the array.
    Private manXStr() As Integer
    ''' <summary>
    ''' Record index and Y value where each string is placed, parallel to masStr.
    ''' </summary>
    Private mafYStr() As Single
    Private masStr() As String
    ''' <summary>
    ''' Selects the width, height, color and format entries in the plot methods that take text
    ''' arrays; it is not range-checked when a string is added.
    ''' </summary>
    Private manFontIndex() As Integer
    ''' <summary>
    ''' Count of used string slots, which is also the handle the next AddString call returns.
    ''' </summary>
    Private mnNumStrings As Integer
#End Region

#End Region

#Region "Public Methods"

    ' Dispose of this object (but only within vtbase!)
    Public Function Dispose() As CMultiLines
        ' Releases the five line arrays and returns Nothing.
        Dim sMsg As String = String.Empty
        Try
            manX = Nothing
            mafY = Nothing
            manBox = Nothing
            manNumPoints = Nothing
            manStyleIndex = Nothing
            Dispose = Nothing
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' NumLines
    ' Get number of lines defined in this object
    Public ReadOnly Property NumLines() As Integer
        Get
            Dim sMsg As String = String.Empty
            Try
                NumLines = mnNumLines
            Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
            End Try
        End Get
    End Property

    ' NumStrings
    ' Get number of strings defined in this object
    Public ReadOnly Property NumStrings() As Integer
        Get
            Dim sMsg As String = String.Empty
            Try
                NumStrings = mnNumStrings
            Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
                modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
            End Try
        End Get
    End Property

    ' AddNewLine
    ' Add a single line (2 points) to the list
    Public Function AddNewLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, ByVal nStyleIndex As Integer, ByVal nBox As enuBoxStyle, ByVal oDP As CNSDPBase) As Integer
        Dim sMsg As String = String.Empty
        Try
            ' Validate
            If (Math.Min(nX1, nX2) < 0) OrElse (Math.Max(nX1, nX2) >= oDP.NumRec) Then
                AddNewLine = -1
                Exit Function
            End If

            ' Expand arrays as necessary
            Dim nArraySize As Integer
            ' With no lines yet, fresh arrays of nALLOCATIONSIZE slots are created, discarding any
            ' arrays left by an earlier load or import.
            If mnNumLines = 0 Then
                nArraySize = nALLOCATIONSIZE
                ReDim manX(nArraySize - 1)
                ReDim mafY(nArraySize - 1)
                ReDim manBox(nArraySize - 1)
                ReDim manNumPoints(nArraySize - 1)
                ReDim manStyleIndex(nArraySize - 1)
            Else
                nArraySize = manNumPoints.Length
                ' Grows by one block only when full: with 16 slots and 16 lines, adding the 17th
                ' gives 17 > 16, so all five arrays are preserved and widened to 32.
                If mnNumLines + 1 > nArraySize Then
                    ' Must expand
                    nArraySize = nArraySize + nALLOCATIONSIZE
                    ReDim Preserve manX(nArraySize - 1)
                    ReDim Preserve mafY(nArraySize - 1)
                    ReDim Preserve manBox(nArraySize - 1)
                    ReDim Preserve manNumPoints(nArraySize - 1)
                    ReDim Preserve manStyleIndex(nArraySize - 1)
                End If
            End If

            ' Gives this slot a new two-element inner array, replacing whatever a spare slot still
            ' held.
            ReDim manX(mnNumLines)(1)
            ReDim mafY(mnNumLines)(1)

            manX(mnNumLines)(0) = nX1
            mafY(mnNumLines)(0) = fY1

            manX(mnNumLines)(1) = nX2
            mafY(mnNumLines)(1) = fY2

            manNumPoints(mnNumLines) = 2
            manBox(mnNumLines) = nBox
            manStyleIndex(mnNumLines) = CShort(nStyleIndex)
            ' The count rises only after every array is written, so the returned handle is the
            ' slot just filled.
            mnNumLines = mnNumLines + 1

            AddNewLine = mnNumLines - 1
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' AddNewLine
    ' Add a series of points to form a connected line
    Public Function AddNewLine(ByVal anX() As Integer, ByVal afY() As Single, ByVal nNumPoints As Integer, ByVal nStyleIndex As Integer, ByVal nBox As enuBoxStyle) As Integer
        Dim sMsg As String = String.Empty
        Try
            ' nNumPoints must be positive and must match the length of both arrays exactly; any
            ' mismatch returns -1 without storing anything.
            If nNumPoints = 0 Then
                AddNewLine = -1
                Exit Function
            End If

            If anX Is Nothing Or afY Is Nothing Then
                AddNewLine = -1
                Exit Function
            End If

            ' For 3 points both UBounds must be 2; an empty array has UBound -1 and can never
            ' match a positive count.
            If UBound(anX) <> nNumPoints - 1 Or UBound(afY) <> nNumPoints - 1 Then
                AddNewLine = -1
                Exit Function
            End If

            ' Expand arrays as necessary
            Dim nArraySize As Integer
            ' Same block growth as the two-point overload, using manNumPoints.Length as the
            ' current capacity.
            If mnNumLines = 0 Then
                nArraySize = nALLOCATIONSIZE
                ReDim manX(nArraySize - 1)
                ReDim mafY(nArraySize - 1)
                ReDim manBox(nArraySize - 1)
                ReDim manNumPoints(nArraySize - 1)
                ReDim manStyleIndex(nArraySize - 1)
            Else
                nArraySize = manNumPoints.Length
                If mnNumLines + 1 > nArraySize Then
                    ' Must expand
                    nArraySize = nArraySize + nALLOCATIONSIZE
                    ReDim Preserve manX(nArraySize - 1)
                    ReDim Preserve mafY(nArraySize - 1)
                    ReDim Preserve manBox(nArraySize - 1)
                    ReDim Preserve manNumPoints(nArraySize - 1)
                    ReDim Preserve manStyleIndex(nArraySize - 1)
                End If
            End If

            ' Copies are stored, so later changes to the caller's arrays do not alter the line; X
            ' values are stored here without checking them against a record count.
            manX(mnNumLines) = CType(anX.Clone, Integer())
            mafY(mnNumLines) = CType(afY.Clone, Single())

            manNumPoints(mnNumLines) = nNumPoints
            manBox(mnNumLines) = nBox
            manStyleIndex(mnNumLines) = CShort(nStyleIndex)

            mnNumLines = mnNumLines + 1

            AddNewLine = mnNumLines - 1
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' AppendToLine
    ' Append a single point to a currently existing line
    Public Function AppendToLine(ByVal nHandle As Integer, ByVal nX As Integer, ByVal afY As Single) As Integer
        Dim sMsg As String = String.Empty
        Try
            ' Only handles from 0 to mnNumLines - 1 are accepted.
            If nHandle < 0 Or nHandle >= mnNumLines Then
                AppendToLine = -1
                Exit Function
            End If

            ' Relies on the inner array length equalling manNumPoints: a 2-point line is widened
            ' to upper bound 2 and the new point lands at index 2, giving 3 points.
            ReDim Preserve manX(nHandle)(manNumPoints(nHandle))
            ReDim Preserve mafY(nHandle)(manNumPoints(nHandle))

            manX(nHandle)(manNumPoints(nHandle)) = nX
            mafY(nHandle)(manNumPoints(nHandle)) = afY

            manNumPoints(nHandle) += 1

            AppendToLine = nHandle

        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' AppendToLine
    ' Append a segment of points to a currently existing line
    ' Important note: There must be at least two points defined.
    ' The last point added by a previous segment must match the first point of this segment.
    Public Function AppendToLine(ByVal nHandle As Integer, ByVal anX() As Integer, ByVal afY() As Single) As Integer
        Dim sMsg As String = String.Empty
        Try
            If nHandle < 0 Or nHandle >= mnNumLines Then
                AppendToLine = -1
                Exit Function
            End If

            If anX Is Nothing Or afY Is Nothing Then
                AppendToLine = -1
                Exit Function
            End If

            ' Only equal lengths are required; the segment's first point is not compared with the
            ' line's last point.
            If UBound(anX) <> UBound(afY) Then
                AppendToLine = -1
                Exit Function
            End If

            Dim k As Integer
            ' The segment's first point overwrites the line's current last point, so the line
            ' grows by UBound(anX): a 3-point line plus a 4-point segment gets upper bound 3 + 3 -
            ' 1 = 5, which is 6 points.
            ReDim Preserve manX(nHandle)(manNumPoints(nHandle) + UBound(anX) - 1)
            ReDim Preserve mafY(nHandle)(manNumPoints(nHandle) + UBound(afY) - 1)

            ' Writing starts at the old last index; with 3 stored points and 4 new ones, indices 2
            ' to 5 are written.
            For k = 0 To UBound(anX)
                manX(nHandle)(manNumPoints(nHandle) - 1 + k) = anX(k)
                mafY(nHandle)(manNumPoints(nHandle) - 1 + k) = afY(k)
            Next

            ' A one-point segment only replaces the last point and leaves the count unchanged.
            manNumPoints(nHandle) += UBound(anX)

            AppendToLine = nHandle

        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' GetLine
    ' Get a copy of a single line
    Public Function GetLine(ByVal nHandle As Integer, ByRef anX() As Integer, ByRef afY() As Single, _
                            ByRef nNumPoints As Integer, ByRef nStyleIndex As Integer, ByRef nBox As enuBoxStyle) As Integer
        Dim sMsg As String = String.Empty
        Try
            ' An empty object or a handle at or past mnNumLines returns -1 and leaves the ByRef
            ' arguments untouched.
            If mnNumLines <= 0 Or mnNumLines <= nHandle Then
                GetLine = -1
                Exit Function
            End If

            ' Copies are returned, so the caller can change them without affecting the stored
            ' line; the stored Short style index is widened to Integer.
            anX = CType(manX(nHandle).Clone, Integer())
            afY = CType(mafY(nHandle).Clone, Single())
            nNumPoints = manNumPoints(nHandle)
            nStyleIndex = manStyleIndex(nHandle)
            nBox = CType(manBox(nHandle), enuBoxStyle)

            GetLine = nHandle
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' AddString
    ' Add a string
    Public Function AddString(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nFontIndex As Integer, ByVal sString As String) As Integer
        Dim sMsg As String = String.Empty
        Try
            ' Expand arrays as necessary
            Dim nArraySize As Integer
            ' Same block growth as the line arrays, with masStr.Length serving as the capacity of
            ' all four string arrays.
            If mnNumStrings = 0 Then
                nArraySize = nALLOCATIONSIZE
                ReDim manXStr(nArraySize - 1)
                ReDim mafYStr(nArraySize - 1)
                ReDim masStr(nArraySize - 1)
                ReDim manFontIndex(nArraySize - 1)
            Else
                nArraySize = masStr.Length
                If mnNumStrings + 1 > nArraySize Then
                    ' Must expand
                    nArraySize = nArraySize + nALLOCATIONSIZE
                    ReDim Preserve manXStr(nArraySize - 1)
                    ReDim Preserve mafYStr(nArraySize - 1)
                    ReDim Preserve masStr(nArraySize - 1)
                    ReDim Preserve manFontIndex(nArraySize - 1)
                End If
            End If

            ' Position and font index are stored as given; showing one text at two positions needs
            ' two calls and two handles.
            manXStr(mnNumStrings) = nX1
            mafYStr(mnNumStrings) = fY1
            masStr(mnNumStrings) = sString
            manFontIndex(mnNumStrings) = nFontIndex
            mnNumStrings = mnNumStrings + 1

            AddString = mnNumStrings - 1
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' GetString
    ' Get a copy of a single string info
    Public Function GetString(ByVal nHandle As Integer, ByRef anX As Integer, ByRef afY As Single, _
        ByRef nFontIndex As Integer, ByRef sString As String) As Integer
        Dim sMsg As String = String.Empty
        Try
            ' An empty object or a handle at or past mnNumStrings returns -1.
            If mnNumStrings <= 0 Or mnNumStrings <= nHandle Then
                GetString = -1
                Exit Function
            End If

            anX = manXStr(nHandle)
            afY = mafYStr(nHandle)
            nFontIndex = manFontIndex(nHandle)
            sString = masStr(nHandle)

            GetString = nHandle
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' LoadAllLines
    ' Special access method for anyone - used to load this structure more quickly than AddLines 
    ' by setting the internal variables directly
    Public Sub LoadAllLines(ByVal anX()() As Integer, ByVal afY()() As Single, ByVal anBox() As Integer, _
            ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer)
        Dim sMsg As String = String.Empty
        Try
            Dim n As Integer
            ' Every outer slot up to UBound(anX) is copied, spare ones included, so each slot must
            ' hold an array and afY must have at least as many entries as anX.
            Dim m As Integer = UBound(anX)
            ReDim manX(m), mafY(m)
            For n = 0 To m
                manX(n) = CType(anX(n).Clone, Integer())
                mafY(n) = CType(afY(n).Clone, Single())
            Next
            ' The other arrays are copied whole; because manNumPoints.Length later serves as the
            ' capacity of every line array, all five inputs must share one length, and nNumLines
            ' must not exceed it.
            manBox = CType(anBox.Clone, Integer())
            manNumPoints = CType(anNumPoints.Clone, Integer())
            manStyleIndex = CType(anStyleIndex.Clone, Short())
            ' The line count is taken as given rather than derived from the arrays.
            mnNumLines = nNumLines
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub

#Region "Data Buffer Functions"

    ' ExportDYObj
    ' When converting to a PCD indicator - export this object into the data buffer
    Public Function ExportDYObj(ByRef oDYObj() As Object, ByVal oDP As CNSDPBase) As Object()
        Dim sMsg As String = String.Empty
        Try
            ' Local declarations
            Dim nOldSize As Integer
            Dim nNumSeries As Integer
            Dim nNumPoints As Integer
            Dim i As Integer
            Dim nIndex As Integer

            ' Copy lines
            If oDYObj Is Nothing Then
                nOldSize = 0
            Else
                nOldSize = oDYObj.Length
            End If

            ' Adds one slot for the line count, stored as Short.
            ReDim Preserve oDYObj(nOldSize)

            oDYObj(nOldSize) = CShort(mnNumLines)
            nOldSize += 1

            ' Each line takes 2n + 1 slots: n dates, then n Single Y values, then the Short style
            ' index; the box style is not written.
            For nNumSeries = 0 To mnNumLines - 1
                ' n is the inner array length, which equals manNumPoints while the arrays are kept
                ' in step.
                nNumPoints = manX(nNumSeries).Length
                nIndex = 2 * nNumPoints + 1
                ReDim Preserve oDYObj(nOldSize + nIndex - 1)
                For i = 0 To UBound(manX(nNumSeries))
                    ' Record indices become dates through oDP.Date; ImportDYObj expects Date
                    ' values here and maps them back with FindRecordByDate.
                    oDYObj(nOldSize + i) = oDP.Date(manX(nNumSeries)(i))
                    oDYObj(nOldSize + i + nNumPoints) = mafY(nNumSeries)(i)
                Next
                oDYObj(nOldSize + nIndex - 1) = manStyleIndex(nNumSeries)
                nOldSize += nIndex
            Next

            ' Copy strings
            ReDim Preserve oDYObj(nOldSize + 4 * mnNumStrings)
            oDYObj(nOldSize) = CShort(mnNumStrings)
            nOldSize += 1
            For nNumSeries = 0 To mnNumStrings - 1
                oDYObj(nOldSize) = oDP.Date(manXStr(nNumSeries))
                oDYObj(nOldSize + 1) = mafYStr(nNumSeries)
                oDYObj(nOldSize + 2) = CShort(manFontIndex(nNumSeries))
                oDYObj(nOldSize + 3) = masStr(nNumSeries)
                nOldSize += 4
            Next

            ' For one 2-point line and no strings, starting from Nothing, the result is [1, D0,
            ' D1, Y0, Y1, style, 0], which is seven slots.
            ExportDYObj = oDYObj
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' ImportDYObj
    ' When converting from a PCD indicator - import values from data buffer into this object
    Public Function ImportDYObj(ByVal oDYObj() As Object, ByVal nStart As Integer, ByVal oDP As CNSDPBase) As Integer
        Dim sMsg As String = String.Empty
        Dim nIndex As Integer
        Dim bError As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim nXIndex As Integer
        Dim nNumSeries As Integer
        Dim nOldLineCount As Integer
        Dim nOldStringCount As Integer

        Try
            nIndex = nStart
            ' A Nothing or empty buffer is treated as an error and empties the object.
            If oDYObj Is Nothing OrElse oDYObj.Length < 1 Then
                bError = True
            Else
                ' Get line count
                nOldLineCount = CInt(oDYObj(nIndex))
                ' The count slot at nStart sizes the line arrays, which replace the current ones
                ' before anything is validated; a count of 0 gives empty arrays and skips the
                ' loop.
                Dim nLineCount As Integer = nOldLineCount - 1
                nIndex += 1

                ReDim manX(nLineCount), mafY(nLineCount)
                ReDim manNumPoints(nLineCount), manStyleIndex(nLineCount), manBox(nLineCount)

                For nNumSeries = 0 To nLineCount
                    ' Determine number of points
                    m = 0
                    ' The point count is not stored in the buffer; it is found by counting
                    ' consecutive Date slots, which ends at the first Single Y value.
                    Do While ((nIndex + m) < oDYObj.Length)
                        If Not oDYObj(nIndex + m).GetType Is GetType(Date) Then Exit Do
                        m += 1
                    Loop
                    nXIndex = m - 1
                    ' Needs at least one point and a buffer long enough for the style slot at
                    ' nIndex + 2m plus the string count after it, so Length must exceed nIndex +
                    ' 2m + 1.
                    If m = 0 OrElse oDYObj.Length <= nIndex + 2 * m + 1 Then
                        bError = True
                    Else
                        ' Validate data types
                        For k = 0 To nXIndex
                            ' The m slots after the dates must all be Single, and the slot after
                            ' them must be the Short style index.
                            If Not oDYObj(nIndex + k + m).GetType Is GetType(System.Single) Then bError = True
                        Next
                        If Not oDYObj(nIndex).GetType Is GetType(Date) Then bError = True
                        If Not oDYObj(nIndex + 2 * m).GetType Is GetType(Short) Then bError = True
                    End If

                    If bError Then Exit For

                    ' Each inner array is sized to exactly m points.
                    ReDim Preserve manX(nNumSeries)(nXIndex), mafY(nNumSeries)(nXIndex)
                    For j = 0 To nXIndex
                        ' Get the new date index for all points
                        manX(nNumSeries)(j) = oDP.FindRecordByDate(CDate(oDYObj(nIndex + j)))
                        ' Get data point
                        mafY(nNumSeries)(j) = CSng(oDYObj(nIndex + j + m))
                        ' A return of -1 means the date is not a record of oDP; this line is still
                        ' finished, and the error stops the import before the next line or the
                        ' strings are read.
                        If manX(nNumSeries)(j) = -1 Then bError = True
                    Next
                    ' manBox keeps the 0 it received when the arrays were redimensioned.
                    manNumPoints(nNumSeries) = m
                    manStyleIndex(nNumSeries) = CShort(oDYObj(nIndex + 2 * m))
                    ' Skips this line's 2m + 1 slots; starting at nIndex 1 with m = 2, reading
                    ' moves to 6.
                    nIndex += (2 * m + 1)
                Next

                ' A string count slot must follow the lines, otherwise the import fails.
                If bError OrElse oDYObj.Length <= nIndex Then
                    bError = True
                Else
                    ' Strings
                    nOldStringCount = CInt(oDYObj(nIndex))
                    Dim nStringCount As Integer = nOldStringCount - 1
                    nIndex += 1

                    ReDim manXStr(nStringCount), mafYStr(nStringCount)
                    ReDim manFontIndex(nStringCount), masStr(nStringCount)
                    For i = 0 To nStringCount
                        ' Each string needs four slots starting at nIndex: Date, Single, Short
                        ' font index and String.
                        If oDYObj.Length < nIndex + 4 Then
                            bError = True
                        Else
                            ' Validate data types
                            If Not oDYObj(nIndex).GetType Is GetType(Date) Then bError = True
                            If Not oDYObj(nIndex + 1).GetType Is GetType(Single) Then bError = True
                            If Not oDYObj(nIndex + 2).GetType Is GetType(Short) Then bError = True
                            If Not oDYObj(nIndex + 3).GetType Is GetType(String) Then bError = True
                        End If

                        If bError Then Exit For

                        ' The string's date must also be found in oDP, or the whole import fails.
                        manXStr(i) = oDP.FindRecordByDate(CDate(oDYObj(nIndex)))
                        mafYStr(i) = CSng(oDYObj(nIndex + 1))
                        manFontIndex(i) = CShort(oDYObj(nIndex + 2))
                        masStr(i) = CStr(oDYObj(nIndex + 3))
                        If manXStr(i) = -1 Then
                            bError = True
                            Exit For
                        End If
                        nIndex += 4
                    Next
                End If

            End If

            ' Any failure empties both lines and strings and returns -1, so the earlier contents
            ' are not kept.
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
                ImportDYObj = -1
                Exit Function
            End If

            ' The counts are set only here, once all data has passed the checks.
            mnNumLines = nOldLineCount
            mnNumStrings = nOldStringCount

            ' Returns the index just past the consumed slots, so the caller can read the next
            ' object from there; for [1, D0, D1, Y0, Y1, style, 0] with nStart 0 this is 7.
            ImportDYObj = nIndex

        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' EncodeDY
    ' Write this object into a binary data buffer
    Public Function EncodeDY(ByRef oDYObj() As Byte, ByVal oDP As CNSDPBase) As Byte()
        Dim sMsg As String = String.Empty
        Try
            ' Local declarations
            Dim nNumSeries As Integer
            Dim nNumPoints As Integer
            Dim nOldSize As Integer
            Dim nIndex As Integer
            Dim oWriter As System.IO.BinaryWriter
            ' BinaryWriter writes little-endian values into a growable MemoryStream; 1024 is only
            ' its initial capacity.
            Dim oStream As New System.IO.MemoryStream(1024)
            oWriter = New System.IO.BinaryWriter(oStream)
            nOldSize = 0
            ' The line count is written negated as a Short; DecodeDYObj negates it back and
            ' rejects a buffer whose first Short is positive.
            Try
                Dim i As Integer

                ' Copy lines
                oWriter.Write(CShort(0 - mnNumLines))
                nOldSize += 1
                ' Each line is written as a Short point count, then every X as the OLE Automation
                ' date double of oDP.Date, then all Single Y values, then the Short style.
                ' DecodeDYObj reads exactly the stored count of values, so manNumPoints must equal
                ' the inner array length.
                For nNumSeries = 0 To mnNumLines - 1
                    nNumPoints = manX(nNumSeries).Length
                    nIndex = 2 * nNumPoints + 1
                    oWriter.Write(CShort(manNumPoints(nNumSeries)))
                    For i = 0 To UBound(manX(nNumSeries))
                        oWriter.Write(oDP.Date(manX(nNumSeries)(i)).ToOADate())
                    Next
                    For i = 0 To UBound(manX(nNumSeries))
                        oWriter.Write(mafY(nNumSeries)(i))
                    Next
                    oWriter.Write(manStyleIndex(nNumSeries))
                    nOldSize += nIndex
                Next

                ' Copy strings
                oWriter.Write(CShort(mnNumStrings))
                nOldSize += 1
                ' Each string is written as a date double, a Single Y, a Short font index and a
                ' Short character count, then the text through BinaryWriter.Write(String), which
                ' adds its own length prefix.
                For nNumSeries = 0 To mnNumStrings - 1
                    oWriter.Write(oDP.Date(manXStr(nNumSeries)).ToOADate())
                    oWriter.Write(mafYStr(nNumSeries))
                    oWriter.Write(CShort(manFontIndex(nNumSeries)))
                    oWriter.Write(CShort(masStr(nNumSeries).Length))
                    oWriter.Write(masStr(nNumSeries))
                    nOldSize += 4
                Next

                ' One 2-point line and no strings give 2 + 2 + 16 + 8 + 2 + 2 = 32 bytes.
                oDYObj = oStream.ToArray()
                EncodeDY = oDYObj
                Exit Function
            Catch oInner As Exception
                Throw oInner
            Finally
                ' Runs on both the Exit Function path and the error path; closing the writer also
                ' closes the stream, after ToArray has already copied its bytes.
                oWriter.Close()
            End Try
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function

    ' DecodeDYObj
    ' Read values from a binary data buffer into this object
    Public Function DecodeDYObj(ByVal oDYObj() As Byte, ByVal nStart As Integer, ByVal oDP As CNSDPBase) As Integer
        Dim sMsg As String = String.Empty
        Dim bError As Boolean
        Dim nOldLineCount As Integer
        Dim nOldStringCount As Integer

        Try
            Dim nNumSeries As Integer
            Dim nNumPoints As Integer
            Dim nXIndex As Integer
            Dim nIndex As Integer = nStart
            Dim nLineCount As Integer
            Dim nStringCount As Integer
            Dim oReader As System.IO.BinaryReader
            ' Reading always starts at byte 0 of oDYObj; nStart only seeds nIndex, which then
            ' advances by slot counts as in ImportDYObj (1, 2n + 1, 1 and 4), not by bytes.
            Dim oStream As New System.IO.MemoryStream(If(oDYObj, New Byte() {}))
            oReader = New System.IO.BinaryReader(oStream)
            Try
                Dim j As Integer
                If oDYObj Is Nothing OrElse oDYObj.Length < 1 Then
                    bError = True
                Else
                    ' Get line count
                    nOldLineCount = -oReader.ReadInt16()
                    ' A positive stored count negates to below 0 and returns -1 before any array
                    ' is touched, so the object is left as it was.
                    If nOldLineCount < 0 Then
                        DecodeDYObj = -1
                        Exit Function
                    End If
                    nLineCount = nOldLineCount - 1
                    nIndex += 1

                    ReDim manX(nLineCount), mafY(nLineCount)
                    ReDim manNumPoints(nLineCount), manStyleIndex(nLineCount), manBox(nLineCount)

                    For nNumSeries = 0 To nLineCount
                        ' Determine number of points
                        nNumPoints = oReader.ReadInt16()
                        nXIndex = nNumPoints - 1
                        ' A zero point count is an error and stops reading lines.
                        If nNumPoints = 0 Then bError = True

                        If bError Then Exit For

                        ' Reads n dates, then n Y values, then the style, in the order EncodeDY
                        ' wrote them; a date not found in oDP gives -1 and fails the decode after
                        ' this line.
                        ReDim Preserve manX(nNumSeries)(nXIndex), mafY(nNumSeries)(nXIndex)
                        For j = 0 To nXIndex
                            ' Get the new date index for all points
                            manX(nNumSeries)(j) = oDP.FindRecordByDate(Date.FromOADate(oReader.ReadDouble()))
                            If manX(nNumSeries)(j) = -1 Then bError = True
                        Next
                        For j = 0 To nXIndex
                            ' Get data point
                            mafY(nNumSeries)(j) = oReader.ReadSingle()
                        Next
                        manNumPoints(nNumSeries) = nNumPoints
                        manStyleIndex(nNumSeries) = oReader.ReadInt16()
                        nIndex += (2 * nNumPoints + 1)
                    Next

                    ' Strings
                    nOldStringCount = If(bError, 0, oReader.ReadInt16())
                    ' After a line error the string count is not read but taken as 0, so
                    ' nStringCount is -1 and the string arrays are empty.
                    nStringCount = nOldStringCount - 1
                    nIndex += 1

                    ReDim manXStr(nStringCount), mafYStr(nStringCount)
                    ReDim manFontIndex(nStringCount), masStr(nStringCount)
                    For nNumSeries = 0 To nStringCount
                        If bError Then Exit For

                        manXStr(nNumSeries) = oDP.FindRecordByDate(Date.FromOADate(oReader.ReadDouble()))
                        mafYStr(nNumSeries) = oReader.ReadSingle()
                        manFontIndex(nNumSeries) = oReader.ReadInt16()
                        ' The Short character count written by EncodeDY is read and dropped, since
                        ' ReadString uses its own length prefix.
                        nNumPoints = oReader.ReadInt16()
                        masStr(nNumSeries) = oReader.ReadString()
                        If manXStr(nNumSeries) = -1 Then
                            bError = True
                            Exit For
                        End If
                        nIndex += 4
                    Next
                End If

                ' Any error empties lines and strings and returns -1.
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
                    DecodeDYObj = -1
                    Exit Function
                End If

                mnNumLines = nOldLineCount
                mnNumStrings = nOldStringCount
            Catch oInner As Exception
                Throw oInner
            Finally
                oReader.Close()
            End Try

            ' Returns nStart plus the slots consumed; one 2-point line and no strings read from
            ' nStart 0 give 1 + 5 + 1 = 7.
            DecodeDYObj = nIndex

        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Function
#End Region

#Region "Plot Functions"

    ' PlotPriceMultiLine
    ' Following method only used in Price zone
    Public Sub PlotPriceMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, _
            ByVal anLineWidth() As Short, ByVal oPlot As CSystemPlotBase)

        Dim sMsg As String = String.Empty
        Dim j As Integer
        Try
            ' Price-zone lines are plotted with no min or max arrays.
            PlotMultiLine(enuPCDChartZone.enuChartZonePricePlot, anLineColor, anLineStyle, anLineWidth, _
                          oPlot, Nothing, Nothing)

            ' Strings
            For j = 0 To mnNumStrings - 1
                ' Only the record index, Y value and text are passed, so manFontIndex plays no
                ' part in this overload.
                oPlot.PlotPriceText(manXStr(j), mafYStr(j), masStr(j))
            Next
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub

    ' PlotPriceMultiLine
    ' Following method only used in Price zone
    Public Sub PlotPriceMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, _
            ByVal anLineWidth() As Short, ByVal afWidth() As Single, ByVal afHeight() As Single, ByVal alColor() As Object, _
            ByVal aoFont() As Object, ByVal atFormat() As enuTextFormat, ByVal oPlot As CSystemPlotBase)

        Dim sMsg As String = String.Empty
        Dim j As Integer
        Dim nFont As Integer

        Try
            PlotMultiLine(enuPCDChartZone.enuChartZonePricePlot, anLineColor, anLineStyle, anLineWidth, _
                          oPlot, Nothing, Nothing)

            ' Strings - MultiText!
            For j = 0 To mnNumStrings - 1
                ' The string's font index picks its width, height, color and format entries, so
                ' every stored index must lie within those arrays.
                nFont = manFontIndex(j)
                oPlot.PlotPriceText(manXStr(j), mafYStr(j), masStr(j), afWidth(nFont), afHeight(nFont), _
                    alColor(nFont), Nothing, atFormat(nFont))
            Next
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub

    ' PlotFullMultiLine
    ' Following method only used for Full zone
    Public Sub PlotFullMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, _
            ByVal anLineWidth() As Short, ByVal oPlot As CSystemPlotBase, _
            ByVal afMin() As Single, ByVal afMax() As Single)

        Dim sMsg As String = String.Empty
        Try
            ' Only the lines are drawn by this overload; the stored strings are not plotted.
            PlotMultiLine(enuPCDChartZone.enuChartZoneSystemPlot, anLineColor, anLineStyle, anLineWidth, _
                          oPlot, afMin, afMax)
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub

    ' PlotFullMultiLine
    ' Following method only used for Full zone
    Public Sub PlotFullMultiLine(ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, _
            ByVal anLineWidth() As Short, ByVal afWidth() As Single, ByVal afHeight() As Single, ByVal alColor() As Object, _
            ByVal aoFont() As Object, ByVal atFormat() As enuTextFormat, ByVal oPlot As CSystemPlotBase, _
            ByVal afMin() As Single, ByVal afMax() As Single)

        Dim sMsg As String = String.Empty
        Dim j As Integer
        Dim nFont As Integer

        Try
            PlotMultiLine(enuPCDChartZone.enuChartZoneSystemPlot, anLineColor, anLineStyle, anLineWidth, _
                          oPlot, afMin, afMax)

            ' Strings - MultiText!
            For j = 0 To mnNumStrings - 1
                nFont = manFontIndex(j)
                ' afMin and afMax are passed to each text call as well as to the lines.
                oPlot.PlotFullText(manXStr(j), mafYStr(j), masStr(j), afMin, afMax, afWidth(nFont), _
                    afHeight(nFont), alColor(nFont), aoFont(nFont), atFormat(nFont))
            Next
        Catch oExcep As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(oExcep, Err.Number, Err.Description, oExcep.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, False)
        End Try
    End Sub
#End Region
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Converts the jagged line data into rectangular X and Y arrays and hands them, with the
    ''' per-line arrays, to the plotter for the chosen zone.
    ''' </summary>
    Private Sub PlotMultiLine(ByVal enuChartZone As enuPCDChartZone, ByVal anLineColor() As Integer, _
            ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short, _
            ByVal oPlot As CSystemPlotBase, ByVal afMin() As Single, ByVal afMax() As Single)
        ' Each check below leaves silently without drawing: no lines, a Nothing argument, color,
        ' style and width arrays of different lengths, or a style index outside them.
        Dim i As Integer
        Dim j As Integer
        Dim nMaxPoints As Integer
        Dim afX(,) As Single
        Dim afY(,) As Single

        ' Check no. of lines
        If mnNumLines = 0 Then Exit Sub

        ' Check for nulls
        If oPlot Is Nothing Or anLineColor Is Nothing Or anLineStyle Is Nothing Or anLineWidth Is Nothing Then
            Exit Sub
        End If

        ' Check for all values for color, font, format...
        If Not (UBound(anLineColor) = UBound(anLineStyle) And UBound(anLineStyle) = UBound(anLineWidth)) Then
            Exit Sub
        End If

        ' Check that all line indices lie within the specified range
        For i = 0 To mnNumLines - 1
            ' With 3 colors, style indices 0 to 2 pass, and a single index of 3 stops the whole
            ' plot.
            If Not (manStyleIndex(i) >= 0 And manStyleIndex(i) <= UBound(anLineColor)) Then
                Exit Sub
            End If
        Next

        ' Find the max number of points amongst all lines
        For i = 0 To mnNumLines - 1
            ' The longest line sets the second dimension of both arrays.
            If manNumPoints(i) > nMaxPoints Then nMaxPoints = manNumPoints(i)
        Next

        ' Create subarrays; note the difference in dimensioning order is a consequence to creating
        ' rectangular arrays!
        ReDim afX(mnNumLines - 1, nMaxPoints - 1)
        ' Shorter lines leave trailing zeros in their rows: with lines of 2 and 5 points both
        ' arrays are 2 by 5 and columns 2 to 4 of row 0 stay 0, so manNumPoints tells the plotter
        ' how many entries of each row are real.
        ReDim afY(mnNumLines - 1, nMaxPoints - 1)

        ' Transfer vertex arrays - THIS IS A BEAST!
        For i = 0 To mnNumLines - 1
            For j = 0 To manNumPoints(i) - 1
                ' Note the difference in dimensioning order is a consequence to creating
                ' rectangular arrays!
                afX(i, j) = CSng(manX(i)(j))
                afY(i, j) = mafY(i)(j)
            Next
        Next

        ' Exceptions from the plot calls are caught and dropped here, while errors in the steps
        ' above reach the calling method's handler.
        Try
            ' Plot the line
            Select Case enuChartZone
                Case enuPCDChartZone.enuChartZonePricePlot
                    ' manBox, manNumPoints and manStyleIndex are passed at their full capacity
                    ' length, so mnNumLines tells the plotter how many entries are in use.
                    oPlot.PlotPriceMultiPolyLine(afX, afY, manBox, manNumPoints, manStyleIndex, mnNumLines, _
                           anLineColor, anLineStyle, anLineWidth)
                Case enuPCDChartZone.enuChartZoneSystemPlot
                    oPlot.PlotFullMultiPolyLine(afX, afY, manBox, manNumPoints, manStyleIndex, mnNumLines, _
                           anLineColor, anLineStyle, anLineWidth, afMin, afMax)
                Case Else ' Do nothing
            End Select
        Catch oExcep As Exception
        End Try
    End Sub
#End Region
End Class
