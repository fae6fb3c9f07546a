Option Strict Off
Option Explicit On

Partial Public Class CControlGrid

    ''' <summary>
    ''' The scrollbars, which InitializeControls adds and which get the mouse and drawing first.
    ''' </summary>
    Private mcolControls As New Collection

    ''' <summary>
    ''' Pixel height of a row: the cell font size plus 8 (Draw sets it from the grid font).
    ''' </summary>
    Private mnRowHeight As Integer = 16

    ''' <summary>
    ''' The cell area: the control less the visible scrollbars (RecalculateScrollbars).
    ''' </summary>
    Private mfGridWidth As Single
    Private mfGridHeight As Single

    ''' <summary>
    ''' The parent origin of the last mouse move, for the ConvertXYToRowCol without one.
    ''' </summary>
    Private mfOriX As Single
    Private mfOriY As Single

    ''' <summary>
    ''' The header font (bold) and the cell font.
    ''' </summary>
    Private moFontCells As stdole.Font
    Private moFontBold As stdole.Font

    ''' <summary>
    ''' The parent origin of the last Draw.
    ''' </summary>
    Private p As Single
    Private q As Single

    Private Enum enuColors
        allWhite = &HFFFFFF
    End Enum

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsGrid, IVTControls.enuTextureID.enuTextureWhiteSquare)

        moFontCells = New OleAut.StdFont
        moFontCells.Name = "MS Sans Serif"
        moFontCells.Size = CDec(8)
        moFontBold = New OleAut.StdFont
        moFontBold.Name = "MS Sans Serif"
        moFontBold.Size = CDec(8)
        moFontBold.Bold = True

        mbHeadersVisible = True
        mbVerticalScrollbarEnabled = True
        mlBookmarkRow = -1
        mlBookmarkRec = -1
        mnBookmarkHierarchy = -1
    End Sub

    ''' <summary>
    ''' One column's settings in one hierarchy (matColumns).
    ''' </summary>
    Private Structure tColumnInfo
        Dim sName As String
        Dim sCaption As String
        Dim sMemo As String
        Dim sFormat As String
        Dim nType As enuColumnType
        Dim nAlign As IVTControls.enuAlignment
        Dim fWidth As Single
        Dim fMinWidth As Single
        Dim bFixedWidth As Boolean
        Dim bVisible As Boolean
        Dim bDrawRowLine As Boolean
        Dim bDrawColLine As Boolean
        Dim lBackgroundColor As Integer
        Dim bUsePerRowBackgroundColor As Boolean
    End Structure

    ''' <summary>
    ''' A leading-indicator cell: the trend and leading values drawn as a clock, and its colour.
    ''' </summary>
    Private Structure tLeadingIndicatorData
        Dim fTrend As Single
        Dim fLeading As Single
        Dim lClockColor As Integer
    End Structure

    ''' <summary>
    ''' A setup cell: one colour per timeframe, whether each is the current timeframe, and the text
    ''' the column sorts by.
    ''' </summary>
    Private Structure tSetupData
        Dim nNumColors As Integer
        Dim abCurrTimeframes() As Boolean
        Dim alColors() As Integer
        Dim sSetupDataSort As String
    End Structure

    ''' <summary>
    ''' The release after a press on the grid. The scrollbars take it first; otherwise a press
    ''' that started on the grid ends as a click: a header drag ends on the column it is released
    ''' over (GetDestColName), a header raises HeadClick, the area past the rows DeadAreaClick,
    ''' and a data cell Click, which also sets the bookmark when bookmarks follow the clicks.
    ''' </summary>
    Friend Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim oControl As IVTControls
        Dim nColumn As Integer
        Dim lRecord As Integer
        Dim nHierarchy As Integer
        Dim lRow As Integer
        Dim bDeadArea As Boolean

        If Not (mbEnabled And mbVisible) Then Exit Function

        For Each oControl In mcolControls
            If CType(oControl, ZenveLor.IOTGraph).MouseUp(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0) Then
                MouseUp = True
                Exit Function
            End If
        Next

        If Not mbClicked OrElse matColumns Is Nothing Then Exit Function
        mbClicked = False
        SetDirty("IOTGraph_MouseUp")
        MouseUp = True

        ConvertXYToRowCol(fX, fY, fOriX, fOriY, nHierarchy, nColumn, lRecord, bDeadArea, lRow)
        If Len(msDraggedCol) > 0 Then
            If Not bDeadArea Then msDestColName = matColumns(nHierarchy, nColumn).sName
            msDraggedCol = ""
            RaiseEvent DragDropEnd()
        ElseIf bDeadArea Then
            RaiseEvent DeadAreaClick()
        ElseIf lRecord < 0 Then
            RaiseEvent HeadClick(nHierarchy, matColumns(nHierarchy, nColumn).sName)
        Else
            If mbBookmarksAutomatic Then SetBookmarkByRow(lRow, False)
            RaiseEvent Click(nHierarchy, matColumns(0, nColumn).sName, lRecord)
        End If
    End Function

End Class
