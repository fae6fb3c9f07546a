' Implements a grid control that stores cell values by hierarchy, column and record, and draws
' them into an off-screen picture buffer. Callers must size it in a fixed order. First set
' NumHierarchies, which refuses changes once columns or data rows exist. Then set NumColumns and
' call AddColumn, and after that set NumDataRows, NumRows and SetRecordSort to map each display
' row to a hierarchy and record. Most data setters and every scroll change call SetDirty, and Draw
' rebuilds the buffer through DrawGrid and DrawRow only while that flag is set; otherwise it
' replays the cached buffer. Two child scrollbars, created in InitializeControls, choose the first
' drawn row and the number of visible columns to skip, while Resize, ResizeColumns and
' RecalculateScrollbars keep column widths and scroll ranges in step with the control size.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports VelnoMex.modUtility
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports ZenveLor
Imports ZenveLor.modOTError

''Grid stores data hierarchically!!!
'THIS IS A SPECIAL CONTROL!!!
<ComClass("148041F7-8773-42C9-A0E8-515C5EA7BF4D", "8676D77A-6C8A-49CB-B631-7BCF99866089", "13C2C0EE-1732-48A4-A77B-11DC2A202C19")>
Partial Public Class CControlGrid
    Inherits CControlBase
    Implements IVTControls


    ''' <summary>
    ''' DrawRow dispatches on these values, not on declaration order, so Double is 14 even though it
    ''' is listed before LeadingIndicator (12) and Setup (13). Single and Double share one drawing
    ''' branch, Boolean and Long are drawn as converted text, and ContinuationLine ignores the cell
    ''' data entirely.
    ''' </summary>
    Public Enum enuColumnType
        enuColumnTypeText = 0
        enuColumnTypeBoolean = 1
        enuColumnTypeLong = 2
        enuColumnTypeSingle = 3
        enuColumnTypeDate = 4
        enuColumnTypeCylinder = 5
        enuColumnTypeCylinderTickMarks = 6
        enuColumnTypeContinuationLine = 7
        enuColumnTypeColoredRectangle = 8
        enuColumnTypeBitmap = 9
        enuColumnTypeSignal = 10
        enuColumnTypePattern = 11
        enuColumnTypeDouble = 14
        enuColumnTypeLeadingIndicator = 12
        enuColumnTypeSetup = 13
    End Enum

    ''' <summary>
    ''' Parallel arrays indexed by display row. matSort holds the record index into each matData
    ''' list and matSortHierarchy holds which hierarchy that record belongs to. Both are sized to
    ''' mlNumRows, with a single element when there are no rows. DrawGrid, the bookmark methods and
    ''' hit-testing all read them, so they must stay the same length.
    ''' </summary>
    Private matSort() As Integer
    Private matSortHierarchy() As Integer

    ''' <summary>
    ''' Column metadata indexed by hierarchy and column. Because ReDim Preserve can only change the
    ''' last dimension, the hierarchy dimension stays fixed once columns exist, which is why
    ''' NumHierarchies cannot change afterwards.
    ''' </summary>
    Private matColumns(,) As tColumnInfo

    ''' <summary>
    ''' One list per hierarchy and column, holding one tData per data record. tData is a class, so
    ''' the setters below fetch the element and modify it in place without writing it back.
    ''' </summary>
    Private matData(,) As List(Of tData)
    Private bDead As Boolean

    Private mbBothView As Boolean
    Private mbGroupView As Boolean

    Private mnNumHierarchies As Integer

    ''' <summary>
    ''' One case-insensitive name-to-index map per hierarchy, using current-culture comparison.
    ''' Every name-based accessor goes through it, and an unknown name makes the SortedList indexer
    ''' throw KeyNotFoundException. AdjustColsOrder rewrites the indices when columns move.
    ''' </summary>
    Private mcolColumnNames() As SortedList(Of String, Integer)

    ''' <summary>
    ''' mlNumRows counts display rows, which is the length of the sort arrays, while mlNumDataRows
    ''' counts stored records per column list. The two are set independently, and several display
    ''' rows may refer to records in different hierarchies.
    ''' </summary>
    Private mlNumRows As Integer
    Private mlNumDataRows As Integer
    Private mnNumColumns As Integer

    ''' <summary>
    ''' The bookmark is kept as a display row plus the record and hierarchy that row mapped to when
    ''' it was set. -1 in all three means no bookmark. NumRows and ResetSelection reset all three to
    ''' -1.
    ''' </summary>
    Private mlBookmarkRow As Integer
    Private mlBookmarkRec As Integer
    Private mnBookmarkHierarchy As Integer


    ''' <summary>
    ''' The vertical scrollbar's Value is the first display row drawn. The horizontal one's Value is
    ''' the number of visible columns skipped from the left, both in DrawRow and in
    ''' ConvertXYToRowCol.
    ''' </summary>
    Private WithEvents mhscPosition As CControlHScrollbar
    Private WithEvents mvscPosition As CControlVScrollbar

    Private mlTexture As Integer

    Private msToolTip As String

    Private mbVerticalScrollbarEnabled As Boolean
    Private mbBookmarksEnabled As Boolean
    Private mbBookmarksAutomatic As Boolean

    ''' <summary>
    ''' Set by SetDataSetupEx and cleared by ClearSavedColumns. AdjustSetupColWidth does nothing
    ''' until it is True, so the setup column keeps its configured width until setup data arrives.
    ''' </summary>
    Private mbSetupDataSet As Boolean
    ''' <summary>
    ''' DrawRow compares the running column index with these two indices to apply setup-width and
    ''' signal-position handling. AdjustColsOrder and AdjustColumnOrder move them along when columns
    ''' are reordered.
    ''' </summary>
    Private mnSetupColIndex As Short
    Private mnSignalColIndex As Short
    Private mbHeadersVisible As Boolean
    Private msDestColName As String

    Public Event DblClick(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRecord As Integer)
    Public Event Click(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRecord As Integer)
    Public Event HeadClick(ByVal nHierarchy As Short, ByVal sColumnName As String)
    Public Event DeadAreaClick()
    Public Event ScrollBarsChanged()
    Public Event UpdateTooltip(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRecord As Integer, ByVal bDeadArea As Boolean)
    Public Event MouseOver(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRecord As Integer, ByVal bDeadArea As Boolean, ByVal fX As Single, ByVal fY As Single)
    Public Event DragDropStart(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRecord As Integer)
    Public Event DragDropEnd()

    Private mbClockViewNormal As Boolean

    ''' <summary>
    ''' Column name captured when a header drag starts in MouseDown.
    ''' </summary>
    Private msDraggedCol As String

    ''' <summary>
    ''' Set at the end of InitializeControls. Until then RecalculateScrollbars and Resize return at
    ''' once, because the scrollbars they touch do not exist yet.
    ''' </summary>
    Private mbInitialized As Boolean

    Public Overloads ReadOnly Property VTControls() As IVTControls
        Get
            Const sPROC As String = "VTControls.Get"
            Dim sSource As String = String.Empty

            Try
                VTControls = Me
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    Public Overloads ReadOnly Property OTGraph() As IOTGraph
        Get
            Const sPROC As String = "OTGraph.Get"
            Dim sSource As String = String.Empty

            Try
                OTGraph = Me
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' When set, DrawGrid draws the header row from hierarchy 1's columns, and ConvertXYToRowCol
    ''' reports header hits as hierarchy 1.
    ''' </summary>
    Public WriteOnly Property GroupView() As Boolean
        Set(ByVal Value As Boolean)
            Const sPROC As String = "GroupView.Let"
            Dim sSource As String = String.Empty

            Try
                mbGroupView = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' When set, DrawRow lays out hierarchy 1 rows against the signal column position of hierarchy
    ''' 0 instead of stretching the last column.
    ''' </summary>
    Public WriteOnly Property BothView() As Boolean
        Set(ByVal Value As Boolean)
            Const sPROC As String = "BothView.Let"
            Dim sSource As String = String.Empty

            Try
                mbBothView = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Controls whether DrawGrid draws the header row and whether data rows start one row height
    ''' down.
    ''' </summary>
    Public Property HeadersVisible() As Boolean
        Set(ByVal Value As Boolean)
            Const sPROC As String = "HeadersVisible.Let"
            Dim sSource As String = String.Empty

            Try
                mbHeadersVisible = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
        Get
            HeadersVisible = mbHeadersVisible
        End Get
    End Property

    Public Property NumHierarchies() As Integer
        Get
            Const sPROC As String = "NumHierarchies.Get"
            Dim sSource As String = String.Empty

            Try
                NumHierarchies = mnNumHierarchies
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Setting the current value again is a no-op, even after data exists.
            If (mnNumHierarchies = Value) Then
                Exit Property
            End If

            ' Once any columns or data rows exist, the per-hierarchy arrays are shaped around the
            ' old count, so any change is refused with a raised error.
            If (mnNumColumns > 0 Or mlNumDataRows > 0) Then
                Err.Raise(-1, "CControlGrid.NumHierarchies (Let)", "Can't change number of hierarchies after data has been set.")
            Else
                mnNumHierarchies = Value

                ' Creates a fresh, empty name map for each hierarchy. Any names registered before
                ' are discarded, so AddColumn must come after this.
                ReDim mcolColumnNames(mnNumHierarchies - 1)

                Dim i As Integer

                For i = 0 To mnNumHierarchies - 1
                    mcolColumnNames(i) = New SortedList(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
                Next i

                If (mnNumHierarchies > 0 And mnNumColumns > 0 And mlNumDataRows > 0) Then
                    ReSizeDataCollecion()
                End If
            End If
        End Set
    End Property

    Public Property BookmarksEnabled() As Boolean
        Get
            Const sPROC As String = "BookmarksEnabled.Get"
            Dim sSource As String = String.Empty

            Try
                BookmarksEnabled = mbBookmarksEnabled
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbBookmarksEnabled = Value
        End Set
    End Property

    Public Property BookmarksAutomatic() As Boolean
        Get
            Const sPROC As String = "BookmarksAutomatic.Get"
            Dim sSource As String = String.Empty

            Try
                BookmarksAutomatic = mbBookmarksAutomatic
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbBookmarksAutomatic = Value
        End Set
    End Property

    Public Property NumColumns() As Integer
        Get
            Const sPROC As String = "NumColumns.Get"
            Dim sSource As String = String.Empty

            Try
                NumColumns = mnNumColumns
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Growing keeps existing column metadata and gives every new column visible,
            ' left-aligned defaults. For example, going from 3 to 5 columns initializes columns 3
            ' and 4 in every hierarchy.
            Dim nOldColumns As Integer = 0

            Dim lRow As Integer
            Dim nColumn As Integer

            If (mnNumColumns = Value) Then
                Exit Property
            End If

            ' Zero columns leaves an array with an empty column dimension. The method exits before
            ' the data lists are resized or the scrollbars recalculated.
            If (Value = 0) Then
                mnNumColumns = Value
                ReDim matColumns(mnNumHierarchies - 1, mnNumColumns - 1)
                Exit Property
            End If

            ' Only the column dimension changes, which ReDim Preserve allows. The hierarchy count
            ' must therefore already be set, or this runs with an upper bound of -1.
            ReDim Preserve matColumns(mnNumHierarchies - 1, Value - 1)

            If (mnNumColumns > 0) Then
                nOldColumns = mnNumColumns
            End If

            ' nOldColumns is 0 on the first sizing, so all columns are initialized then. Later,
            ' only the added ones are, and shrinking initializes none.
            For lRow = 0 To mnNumHierarchies - 1
                For nColumn = nOldColumns To Value - 1
                    matColumns(lRow, nColumn).bVisible = True
                    matColumns(lRow, nColumn).nAlign = IVTControls.enuAlignment.vbLeftJustify
                    matColumns(lRow, nColumn).lBackgroundColor = &HFFFFFF
                Next nColumn
            Next lRow

            mnNumColumns = Value

            ' Data lists are only built once all three dimensions are positive, so columns, data
            ' rows and hierarchies can be set in any order after NumHierarchies.
            If (mnNumHierarchies > 0 And mnNumColumns > 0 And mlNumDataRows > 0) Then
                ReSizeDataCollecion()
            End If

            RecalculateScrollbars()
        End Set
    End Property

    Public Property NumRows() As Integer
        Get
            Const sPROC As String = "NumRows.Get"
            Dim sSource As String = String.Empty

            Try
                NumRows = mlNumRows
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Any change to the display row count invalidates the bookmark and rebuilds the sort
            ' mapping from scratch, so custom SetRecordSort calls must be repeated afterwards.
            If (mlNumRows = Value) Then
                Exit Property
            End If

            mlNumRows = Value

            mlBookmarkRow = -1
            mlBookmarkRec = -1
            mnBookmarkHierarchy = -1

            SetDirty("NumRows (Let)")

            ' With zero rows the arrays keep one element instead of becoming empty. Code that
            ' indexes them still checks mlNumRows before reading.
            If (mlNumRows > 0) Then
                ReDim Preserve matSort(mlNumRows - 1)
                ReDim Preserve matSortHierarchy(mlNumRows - 1)
            Else
                ReDim Preserve matSort(0)
                ReDim Preserve matSortHierarchy(0)
            End If

            Dim i As Integer

            ' Default order: display row i shows record i of hierarchy 0. For example, with
            ' NumRows = 3 the arrays become matSort = {0,1,2} and matSortHierarchy = {0,0,0}.
            For i = 0 To mlNumRows - 1
                SetRecordSort(i, 0, i)
            Next i

            RecalculateScrollbars()
        End Set
    End Property

    Public Property NumDataRows() As Integer
        Get
            Const sPROC As String = "NumDataRows.Get"
            Dim sSource As String = String.Empty

            Try
                NumDataRows = mlNumDataRows
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Changing the record count marks the grid dirty and reshapes every column list when
            ' the grid is fully sized, then recomputes the scrollbar ranges.
            If mlNumDataRows = Value Then
                Exit Property
            End If

            SetDirty("NumDataRows (Let)")

            mlNumDataRows = Value

            If mnNumHierarchies > 0 And mnNumColumns > 0 And mlNumDataRows > 0 Then
                ReSizeDataCollecion()
            End If

            RecalculateScrollbars()
        End Set
    End Property

    ''' <summary>
    ''' Brings every matData list to exactly mlNumDataRows elements while keeping existing records.
    ''' Missing lists are created full of new tData objects, so every record slot is non-null. Short
    ''' lists are padded at the end, and long ones are cut with RemoveRange and TrimExcess. For
    ''' example, a list of 10 with mlNumDataRows = 6 loses records 6 to 9.
    ''' </summary>
    Private Sub ReSizeDataCollecion()


        ReDim Preserve matData(mnNumHierarchies - 1, mnNumColumns - 1)
        Dim lRec As Integer
        Dim col As Integer
        Dim nHierarchy As Integer
        Dim colData As List(Of tData)

        For nHierarchy = 0 To mnNumHierarchies - 1
            For col = 0 To mnNumColumns - 1
                ' Columns added since the last resize have no list yet, so the new list is
                ' pre-filled up to the record count.
                If (matData(nHierarchy, col) Is Nothing) Then
                    colData = New List(Of tData)(mlNumDataRows)
                    For lRec = 0 To mlNumDataRows - 1
                        colData.Add(New tData)
                    Next
                    matData(nHierarchy, col) = colData
                Else
                    colData = matData(nHierarchy, col)

                    ' Lists already at the right length are skipped through the NextColumn label.
                    If (colData.Count = mlNumDataRows) Then
                        GoTo NextColumn
                    End If

                    If (colData.Count < mlNumDataRows) Then
                        For lRec = colData.Count To mlNumDataRows - 1
                            If ((lRec > colData.Count - 1) OrElse colData(lRec) Is Nothing) Then
                                colData.Add(New tData)
                            End If
                        Next
                    Else
                        colData.RemoveRange(mlNumDataRows, colData.Count - mlNumDataRows)
                        colData.TrimExcess()
                    End If
                End If

NextColumn:

            Next
        Next

    End Sub

    ''' <summary>
    ''' All name-based Col* properties follow one pattern: look the name up in the hierarchy's map,
    ''' then read or write that matColumns field. Getters route exceptions through
    ''' FilterNativeException in a filter, while setters have no handler, so an unknown name or
    ''' hierarchy reaches the caller.
    ''' </summary>
    Public Property ColCaption(ByVal nHierarchy As Short, ByVal sColumnName As String) As String
        Get
            Const sPROC As String = "ColCaption.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

                ColCaption = matColumns(nHierarchy, col).sCaption
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As String)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            matColumns(nHierarchy, col).sCaption = Value
        End Set
    End Property

    Public Property ColMemo(ByVal nHierarchy As Short, ByVal sColumnName As String) As String
        Get
            Const sPROC As String = "ColMemo.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColMemo = matColumns(nHierarchy, col).sMemo
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As String)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            matColumns(nHierarchy, col).sMemo = Value
        End Set
    End Property

    Public ReadOnly Property ColIndex(ByVal nHierarchy As Short, ByVal sColName As String) As Integer
        Get
            Const sPROC As String = "ColIndex.Get"
            Dim sSource As String = String.Empty

            Try
                ColIndex = mcolColumnNames(nHierarchy)(sColName)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ColName(ByVal nHierarchy As Short, ByVal nColIndex As Integer) As String
        Get
            Const sPROC As String = "ColName.Get"
            Dim sSource As String = String.Empty

            Try
                ColName = matColumns(nHierarchy, nColIndex).sName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    Public Property ColVisible(ByVal nHierarchy As Short, ByVal sColumnName As String) As Boolean
        Get
            Const sPROC As String = "ColVisible.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColVisible = matColumns(nHierarchy, col).bVisible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Visibility changes the total visible width and which column is last, so the
            ' scrollbar ranges and stretched widths are recomputed at once.
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).bVisible = Value

            RecalculateScrollbars()
            Resize()
        End Set
    End Property

    ''' <summary>
    ''' Index-based variant that skips the name map. It recomputes scrollbars and widths just like
    ''' the ColVisible setter.
    ''' </summary>
    Public Sub ColVisibleEx(ByVal nHierarchy As Short, ByVal nColIndex As Short, ByVal bValue As Boolean)
        Const sPROC As String = "ColVisibleEx"
        Dim sSource As String = String.Empty

        Try
            matColumns(nHierarchy, nColIndex).bVisible = bValue

            RecalculateScrollbars()
            Resize()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Property ColDrawRowLine(ByVal nHierarchy As Short, ByVal sColumnName As String) As Boolean
        Get
            Const sPROC As String = "ColDrawRowLine.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColDrawRowLine = matColumns(nHierarchy, col).bDrawRowLine
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).bDrawRowLine = Value
        End Set
    End Property

    Public Property ColDrawColLine(ByVal nHierarchy As Short, ByVal sColumnName As String) As Boolean
        Get
            Const sPROC As String = "ColDrawColLine.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColDrawColLine = matColumns(nHierarchy, col).bDrawColLine
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).bDrawColLine = Value
        End Set
    End Property

    Public Property ColBackgroundColor(ByVal nHierarchy As Short, ByVal sColumnName As String) As Integer
        Get
            Const sPROC As String = "ColBackgroundColor.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColBackgroundColor = matColumns(nHierarchy, col).lBackgroundColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).lBackgroundColor = Value
        End Set
    End Property

    ''' <summary>
    ''' When True, DrawRowColumnLine fills unselected cells of this column with each record's own
    ''' background colour (DataRowBackgroundColor) instead of the column colour.
    ''' </summary>
    Public Property UsePerRowBackgroundColor(ByVal nHierarchy As Short, ByVal sColumnName As String) As Boolean
        Get
            Const sPROC As String = "UsePerRowBackgroundColor.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                UsePerRowBackgroundColor = matColumns(nHierarchy, col).bUsePerRowBackgroundColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).bUsePerRowBackgroundColor = Value
        End Set
    End Property

    Public Property ColWidth(ByVal nHierarchy As Short, ByVal sColumnName As String) As Single
        Get
            Const sPROC As String = "ColWidth.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColWidth = matColumns(nHierarchy, col).fWidth
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            ' The value becomes both the current width and the floor that ResizeColumns adds spare
            ' space to. A column set to 80 therefore never shrinks below 80 in a resize.
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).fMinWidth = Value
            matColumns(nHierarchy, col).fWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' The type decides which Draw* routine DrawRow uses for every cell of this column and which
    ''' tData field it reads.
    ''' </summary>
    Public Property ColType(ByVal nHierarchy As Short, ByVal sColumnName As String) As enuColumnType
        Get
            Const sPROC As String = "ColType.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColType = matColumns(nHierarchy, col).nType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As enuColumnType)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).nType = Value
        End Set
    End Property


    Public Property ColFormat(ByVal nHierarchy As Short, ByVal sColumnName As String) As String
        Get
            Const sPROC As String = "ColFormat.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColFormat = matColumns(nHierarchy, col).sFormat
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As String)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).sFormat = Value
        End Set
    End Property

    Public Property ColAlign(ByVal nHierarchy As Short, ByVal sColumnName As String) As IVTControls.enuAlignment
        Get
            Const sPROC As String = "ColAlign.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColAlign = matColumns(nHierarchy, col).nAlign
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As IVTControls.enuAlignment)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).nAlign = Value
        End Set
    End Property

    Public WriteOnly Property SignalColIndex() As Short
        Set(ByVal Value As Short)
            Const sPROC As String = "SignalColIndex.Let"
            Dim sSource As String = String.Empty

            Try
                mnSignalColIndex = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
    End Property

    Public WriteOnly Property ClockViewNormal() As Boolean
        Set(ByVal Value As Boolean)
            Const sPROC As String = "ClockViewNormal.Let"
            Dim sSource As String = String.Empty

            Try
                mbClockViewNormal = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
    End Property

    Public WriteOnly Property SetupColIndex() As Short
        Set(ByVal Value As Short)
            Const sPROC As String = "SetupColIndex.Let"
            Dim sSource As String = String.Empty

            Try
                mnSetupColIndex = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Fixed-width columns are left out when ResizeColumns shares spare width, and DrawRow does not
    ''' stretch them when they are the last visible column.
    ''' </summary>
    Public Property ColFixedWidth(ByVal nHierarchy As Short, ByVal sColumnName As String) As Boolean
        Get
            Const sPROC As String = "ColFixedWidth.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                ColFixedWidth = matColumns(nHierarchy, col).bFixedWidth
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
            matColumns(nHierarchy, col).bFixedWidth = Value
        End Set
    End Property

    Public Property DataString(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As String
        Get
            Const sPROC As String = "DataString.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataString = matData(nHierarchy, col)(lRow).sData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' The cell is read from the column list by reference and changed in place. The same
            ' lookup, SetDirty, modify sequence is used by the other typed Data setters below. An
            ' lRow outside the list makes List(Of T) throw ArgumentOutOfRangeException.
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataString()")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.sData = Value
        End Set
    End Property

    Public Property DataLong(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As Integer
        Get
            Const sPROC As String = "DataLong.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataLong = matData(nHierarchy, col)(lRow).lData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataLong")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.lData = Value
        End Set
    End Property

    ''' <summary>
    ''' Index-based access to the Long value, bypassing the name map. DrawCylinderTickMarks uses
    ''' this same lData field as the tick count, and DrawSignal and DrawPattern use it as the signal
    ''' or pattern code.
    ''' </summary>
    Public Property DataLongEx(ByVal nHierarchy As Short, ByVal nColumn As Short, ByVal lRow As Integer) As Integer
        Get
            Const sPROC As String = "DataLongEx.Get"
            Dim sSource As String = String.Empty

            Try
                DataLongEx = matData(nHierarchy, nColumn)(lRow).lData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim d As tData = matData(nHierarchy, nColumn)(lRow)

            d.lData = Value
        End Set
    End Property

    Public Property DataBoolean(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As Boolean
        Get
            Const sPROC As String = "DataBoolean.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataBoolean = matData(nHierarchy, col)(lRow).bData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataBoolean")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.bData = Value
        End Set
    End Property

    Public Property DataSingle(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As Single
        Get
            Const sPROC As String = "DataSingle.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataSingle = matData(nHierarchy, col)(lRow).fData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataSingle")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.fData = Value
        End Set
    End Property

    Public Property DataDouble(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As Double
        Get
            Const sPROC As String = "DataDouble.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataDouble = matData(nHierarchy, col)(lRow).dblData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataDouble")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.dblData = Value
        End Set
    End Property

    Public Property DataDate(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As System.DateTime
        Get
            Const sPROC As String = "DataDate.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataDate = matData(nHierarchy, col)(lRow).dData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As System.DateTime)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataDate")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.dData = Value
        End Set
    End Property

    ''' <summary>
    ''' Only drawn when the column's UsePerRowBackgroundColor is True and the row is not selected.
    ''' </summary>
    Public Property DataRowBackgroundColor(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As Integer
        Get
            Const sPROC As String = "DataRowBackgroundColor.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)
                DataRowBackgroundColor = matData(nHierarchy, col)(lRow).lBackgroundColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            SetDirty("DataRowBackgroundColor")

            Dim d As tData = matData(nHierarchy, col)(lRow)

            d.lBackgroundColor = Value
        End Set
    End Property


    'I must pass a column name because multiple columns are shown in the same setup column


    Public Property DataTextColorEx(ByVal nHierarchy As Short, ByVal sColumn As String, ByVal lRow As Integer) As Integer
        Get
            ' DrawRow forces the alpha byte of this colour opaque. For a selected row it first
            ' subtracts the RGB part from the white mask, so a black text value is drawn white on
            ' the selection fill.
            Const sPROC As String = "DataTextColorEx.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

                DataTextColorEx = matData(nHierarchy, col)(lRow).lTextColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

            Dim d As tData = matData(nHierarchy, col)(lRow)
            d.lTextColor = Value
        End Set
    End Property

    ''' <summary>
    ''' lImageColor is shared with SetDataCylinderEx: cylinder and coloured-rectangle cells both
    ''' fill with it.
    ''' </summary>
    Public Property DataColorEx(ByVal nHierarchy As Short, ByVal sColumn As String, ByVal lRow As Integer) As Integer
        Get
            Const sPROC As String = "DataColorEx.Get"
            Dim sSource As String = String.Empty

            Try
                Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

                DataColorEx = matData(nHierarchy, col)(lRow).lImageColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

            Dim d As tData = matData(nHierarchy, col)(lRow)
            d.lImageColor = Value
        End Set
    End Property

    Public ReadOnly Property HorizontalScrollbarVisible() As Boolean
        Get
            Const sPROC As String = "HorizontalScrollbarVisible.Get"
            Dim sSource As String = String.Empty

            Try
                HorizontalScrollbarVisible = mhscPosition.VTControls.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property VerticalScrollbarVisible() As Boolean
        Get
            Const sPROC As String = "VerticalScrollbarVisible.Get"
            Dim sSource As String = String.Empty

            Try
                VerticalScrollbarVisible = mvscPosition.VTControls.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only decides whether the vertical bar may be shown. Whether it is needed is computed in
    ''' RecalculateScrollbars, which runs on the next resize or data change.
    ''' </summary>
    Public Property VerticalScrollbarEnabled() As Boolean
        Set(ByVal Value As Boolean)
            Const sPROC As String = "VerticalScrollbarEnabled.Let"
            Dim sSource As String = String.Empty

            Try
                mbVerticalScrollbarEnabled = Value
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Set
        Get
            VerticalScrollbarEnabled = mbVerticalScrollbarEnabled
        End Get
    End Property

    Public ReadOnly Property VerticalScrollbar() As CControlVScrollbar
        Get
            Const sPROC As String = "VerticalScrollbar.Get"
            Dim sSource As String = String.Empty

            Try
                VerticalScrollbar = mvscPosition
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property HorizontalScrollbar() As CControlHScrollbar
        Get
            Const sPROC As String = "HorizontalScrollbar.Get"
            Dim sSource As String = String.Empty

            Try
                HorizontalScrollbar = mhscPosition
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Moves the bookmark by nOffset display rows, clamped to the first and last row, and returns
    ''' the record and hierarchy now under it. If no bookmark exists yet it returns -1 for both
    ''' without creating one, so callers need SetBookmarkByRow or BringSymbolToView first.
    ''' </summary>
    Public Sub GetBookmark(ByVal nOffset As Integer, ByRef lRecord As Integer, ByRef nHierarchy As Integer)
        Const sPROC As String = "GetBookmark"
        Dim sSource As String = String.Empty

        Try
            If (mlNumRows <= 0 Or mlBookmarkRow < 0) Then
                lRecord = -1
                nHierarchy = -1
                Exit Sub
            End If

            ' Clamping turns an overshoot into the edge row. For example, row 3 with offset -10
            ' becomes row 0, and row 48 with offset +5 in a 50-row grid becomes row 49.
            mlBookmarkRow += nOffset

            If (mlBookmarkRow < 0) Then
                mlBookmarkRow = 0
            ElseIf (mlBookmarkRow >= mlNumRows) Then
                mlBookmarkRow = mlNumRows - 1
            End If

            mlBookmarkRec = matSort(mlBookmarkRow)
            mnBookmarkHierarchy = matSortHierarchy(mlBookmarkRow)

            lRecord = mlBookmarkRec
            nHierarchy = mnBookmarkHierarchy

            ' mlNumRows - Max is the number of data rows that fit below the header, because
            ' RecalculateScrollbars sets Max to rows minus rows-that-fit plus one. With 10 row
            ' slots, 9 data rows fit. From Value 0, moving to row 9 sets Value to 9 - 9 + 1 = 1 so
            ' the row becomes the last one shown. When Max is 0 the condition never holds and
            ' nothing scrolls.
            If (mlBookmarkRow < mvscPosition.Value) Then
                mvscPosition.Value = mlBookmarkRow
            ElseIf (mlBookmarkRow >= mvscPosition.Value + (mlNumRows - mvscPosition.Max)) Then
                mvscPosition.Value = mlBookmarkRow - (mlNumRows - mvscPosition.Max) + 1
            End If

            SetDirty("Bookmark changed")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub


    ''' <summary>
    ''' Places the bookmark on an absolute display row, clamped into range. Unlike GetBookmark this
    ''' works with no existing bookmark, and scrolling into view is optional. An empty grid leaves
    ''' the bookmark untouched.
    ''' </summary>
    Public Sub SetBookmarkByRow(ByVal lRow As Integer, ByVal bScroll As Boolean)
        Const sPROC As String = "SetBookmarkByRow"
        Dim sSource As String = String.Empty

        Try
            If (mlNumRows <= 0) Then Exit Sub

            mlBookmarkRow = lRow

            If (mlBookmarkRow < 0) Then
                mlBookmarkRow = 0
            ElseIf (mlBookmarkRow >= mlNumRows) Then
                mlBookmarkRow = mlNumRows - 1
            End If

            mlBookmarkRec = matSort(mlBookmarkRow)
            mnBookmarkHierarchy = matSortHierarchy(mlBookmarkRow)

            If (bScroll) Then
                If (mlBookmarkRow < mvscPosition.Value) Then
                    mvscPosition.Value = mlBookmarkRow
                ElseIf (mlBookmarkRow >= mvscPosition.Value + (mlNumRows - mvscPosition.Max)) Then
                    mvscPosition.Value = mlBookmarkRow - (mlNumRows - mvscPosition.Max) + 1
                End If
            End If

            SetDirty("Bookmark set externally")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    'Only Visible collumn needs to be Added
    Public Sub AddColumn(ByVal nHierarchy As Short, ByVal nColumn As Short, ByVal sName As String, ByVal nType As enuColumnType, ByVal sCaption As String, ByVal sMemo As String)
        Const sPROC As String = "AddColumn"
        Dim sSource As String = String.Empty

        Try
            ' Registers the name first. A duplicate name within the same hierarchy makes
            ' SortedList.Add throw, so the metadata is not written. NumHierarchies and NumColumns
            ' must already be set, because both the map and the matColumns slot are indexed here.
            mcolColumnNames(nHierarchy).Add(sName, nColumn)
            matColumns(nHierarchy, nColumn).sName = sName
            matColumns(nHierarchy, nColumn).nType = nType
            matColumns(nHierarchy, nColumn).sCaption = sCaption
            matColumns(nHierarchy, nColumn).bDrawColLine = True
            matColumns(nHierarchy, nColumn).sMemo = sMemo
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Counts how many hierarchies have a column with this name (case-insensitive) and reports True
    ''' when at least one does.
    ''' </summary>
    Public Function ColumnExits(ByVal sName As String) As Boolean
        Const sPROC As String = "ColumnExits"
        Dim sSource As String = String.Empty

        Try
            Dim nHierarchy As Integer
            Dim nAdds As Integer

            For nHierarchy = 0 To mnNumHierarchies - 1
                If (mcolColumnNames(nHierarchy).ContainsKey(sName)) Then
                    nAdds += 1
                End If
            Next nHierarchy

            If (nAdds <> 0 AndAlso nAdds <> mnNumHierarchies) Then
            End If

            ColumnExits = nAdds > 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' The trend and leading values are drawn by DrawLeadingIndicator, where
    ''' CalculateLeadingSliceIndex maps them onto 30 slices, with 0 at the centre and ±1 at the
    ''' ends. The clock colour fills the band on the side that is not highlighted red. For example,
    ''' &amp;H0000FF is stored as &amp;HFF0000FF.
    ''' </summary>
    Public Sub SetDataLeadingIndiEx(ByVal nHierarchy As Short, ByVal sColumn As String, ByVal lRow As Integer, ByVal fTrend As Single, ByVal fLeading As Single, ByVal lClockColor As Integer)
        Const sPROC As String = "SetDataLeadingIndiEx"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

            With matData(nHierarchy, col)(lRow)
                With .tLeadingIndi
                    .fLeading = fLeading
                    .fTrend = fTrend
                    'this sets always the alpha bit to 255 at VB. Set the alpha-bit there
                    '  to 255 ('&HFF000000)
                    .lClockColor = &HFF000000 Or lClockColor
                End With
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetDataLeadingIndiEx(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer, ByRef fTrend As Single, ByRef fLeading As Single, ByRef lClockColor As Integer)
        Const sPROC As String = "GetDataLeadingIndiEx"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            With matData(nHierarchy, col)(lRow)
                With .tLeadingIndi
                    fLeading = .fLeading
                    fTrend = .fTrend
                    lClockColor = .lClockColor
                End With
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' The arrays are cloned, so later changes to the caller's arrays do not show in the grid.
    ''' nNumColors is how many entries DrawSetup reads from both arrays, so it must not exceed their
    ''' lengths. Setting any setup cell also enables AdjustSetupColWidth for the whole grid.
    ''' </summary>
    Public Sub SetDataSetupEx(ByVal nHierarchy As Short, ByVal sColumn As String, ByVal lRow As Integer, ByVal nNumColors As Integer, ByRef abCurrTimeframes() As Boolean, ByRef alColors() As Integer, ByVal sSetupSort As String)
        Const sPROC As String = "SetDataSetupEx"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

            With matData(nHierarchy, col)(lRow)
                With .tColSetup
                    .nNumColors = nNumColors
                    .abCurrTimeframes = abCurrTimeframes.Clone()
                    .alColors = alColors.Clone()
                    .sSetupDataSort = sSetupSort
                End With
            End With
            mbSetupDataSet = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the sort string stored with the setup data, which DrawSetup does not use for
    ''' drawing.
    ''' </summary>
    Public Function GetSetupSort(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer) As String
        Const sPROC As String = "GetSetupSort"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            With matData(nHierarchy, col)(lRow)
                With .tColSetup
                    GetSetupSort = .sSetupDataSort
                End With
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' fImageWidth is a fraction of the cell width for cylinders (0.5 fills half), and nImageHeight
    ''' is the bar height in pixels, centred in the row.
    ''' </summary>
    Public Sub SetDataCylinderEx(ByVal nHierarchy As Short, ByVal sColumn As String, ByVal lRow As Integer, ByVal fImageWidth As Single, ByVal nImageHeight As Short, ByVal lImageColor As Integer)
        Const sPROC As String = "SetDataCylinder"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumn)

            With matData(nHierarchy, col)(lRow)
                .fImageWidth = fImageWidth
                .nImageHeight = nImageHeight
                .lImageColor = lImageColor
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetDataCylinder(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer, ByRef fImageWidth As Single, ByRef nImageHeight As Short, ByRef lImageColor As Integer)
        Const sPROC As String = "GetDataCylinder"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            fImageWidth = matData(nHierarchy, col)(lRow).fImageWidth
            nImageHeight = matData(nHierarchy, col)(lRow).nImageHeight
            lImageColor = matData(nHierarchy, col)(lRow).lImageColor
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores a texture region (fTU1/fTV1 to fTU2/fTV2) with offsets and a pixel size for
    ''' DrawBitmap. Unlike the cylinder setter, here fImageWidth is an absolute width. Columns are
    ''' addressed by index, not name.
    ''' </summary>
    Public Sub SetDataBitmap(ByVal nHierarchy As Short, ByVal nColumn As Short, ByVal lRow As Integer, ByVal fImageWidth As Single, ByVal nImageHeight As Short, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single, ByVal fOffsetX As Single, ByVal fOffsetY As Single)
        Const sPROC As String = "SetDataBitmap"
        Dim sSource As String = String.Empty

        Try
            With matData(nHierarchy, nColumn)(lRow)
                .fImageWidth = fImageWidth
                .nImageHeight = nImageHeight
                .fTU1 = fTU1
                .fTV1 = fTV1
                .fTU2 = fTU2
                .fTV2 = fTV2
                .fOffsetX = fOffsetX
                .fOffsetY = fOffsetY
            End With

            SetDirty("SetDataBitmap")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetDataBitmap(ByVal nHierarchy As Short, ByVal sColumnName As String, ByVal lRow As Integer, ByRef fImageWidth As Single, ByRef nImageHeight As Short, ByRef fTU1 As Single, ByRef fTV1 As Single, ByRef fTU2 As Single, ByRef fTV2 As Single, ByRef fOffsetX As Single, ByRef fOffsetY As Single)
        Const sPROC As String = "GetDataBitmap"
        Dim sSource As String = String.Empty

        Try
            Dim col As Integer = mcolColumnNames(nHierarchy)(sColumnName)

            With matData(nHierarchy, col)(lRow)
                fImageWidth = .fImageWidth
                nImageHeight = .nImageHeight

                fTU1 = .fTU1
                fTV1 = .fTV1
                fTU2 = .fTU2
                fTV2 = .fTV2
                fOffsetX = .fOffsetX
                fOffsetY = .fOffsetY
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads which hierarchy and record a display row shows. Rows outside the sort arrays are
    ''' handled by the exception filter and leave the outputs unchanged.
    ''' </summary>
    Public Sub GetRecordSort(ByVal lRow As Integer, ByRef nHierarchy As Integer, ByRef lSortedRecord As Integer)
        Const sPROC As String = "GetRecordSort"
        Dim sSource As String = String.Empty

        Try
            nHierarchy = matSortHierarchy(lRow)
            lSortedRecord = matSort(lRow)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps one display row to a record of a hierarchy. The arrays must already be sized by
    ''' NumRows. DrawGrid and the bookmark methods rely on the record being inside that hierarchy's
    ''' data lists.
    ''' </summary>
    Public Sub SetRecordSort(ByVal lRow As Integer, ByVal nHierarchy As Short, ByVal lSortedRecord As Integer)
        Const sPROC As String = "SetRecordSort"
        Dim sSource As String = String.Empty

        Try
            SetDirty("SetRecordSort")

            matSortHierarchy(lRow) = nHierarchy
            matSort(lRow) = lSortedRecord
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Empties every column list, then replaces all arrays with zero-length ones and zeroes all
    ''' counts and the setup and signal state. Afterwards the grid must be rebuilt from
    ''' NumHierarchies again, because no name maps remain.
    ''' </summary>
    Public Sub ClearSavedColumns()
        Const sPROC As String = "ClearSavedColumns"
        Dim sSource As String = String.Empty

        Try
            If (Not matData Is Nothing AndAlso matData.Length > 0) Then
                Dim i, k As Integer

                For i = 0 To mnNumHierarchies - 1
                    For k = 0 To mnNumColumns - 1
                        If (Not matData(i, k) Is Nothing) Then
                            matData(i, k).Clear()
                        End If
                    Next k
                Next i
            End If

            ' Bounds of -1 give zero-length arrays rather than Nothing, so MouseDown's Nothing
            ' check on matColumns does not treat a cleared grid as empty.
            ReDim matData(-1, -1)
            ReDim matColumns(-1, -1)
            ReDim mcolColumnNames(-1)
            ReDim matSort(-1)
            ReDim matSortHierarchy(-1)

            mnNumColumns = 0
            mlNumDataRows = 0
            mlNumRows = 0
            mnNumHierarchies = 0

            mbSetupDataSet = False
            mnSetupColIndex = 0
            mnSignalColIndex = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Public hit-test that reuses the origin offsets saved by the most recent MouseMove, so its
    ''' results line up with what the mouse handlers would compute.
    ''' </summary>
    Public Sub ConvertXYToRowCol(ByVal fX As Single, ByVal fY As Single, ByRef nHierarchy As Integer, ByRef nColumn As Integer, ByRef lRecordNumber As Integer, ByRef bDeadArea As Boolean, ByRef lRow As Integer)
        Const sPROC As String = "ConvertXYToRowCol"
        Dim sSource As String = String.Empty

        Try
            ConvertXYToRowCol(fX, fY, mfOriX, mfOriY, nHierarchy, nColumn, lRecordNumber, bDeadArea, lRow)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the two child scrollbars once; the guard keeps repeated Initialize calls from adding
    ''' duplicates. The sizes passed to AddControl are provisional, and Resize moves the bars to
    ''' their real edges straight after.
    ''' </summary>
    Private Sub InitializeControls()
        If Not mhscPosition Is Nothing Then
            Exit Sub
        End If

        mhscPosition = AddControl("hscPosition", IVTControls.enuControlTypes.enuControlsHScrollbar, Me, IVTControls.enuTextureID.enuTextureHScrollbar, "", "", Nothing, moClient, 5, 30, mfWidth - 20, mfHeight - 40)
        mvscPosition = AddControl("vscPosition", IVTControls.enuControlTypes.enuControlsVScrollbar, Me, IVTControls.enuTextureID.enuTextureVScrollbar, "", "", Nothing, moClient, 5, 30, mfWidth - 20, mfHeight - 40)

        mhscPosition.VTControls.BackColor = 0
        mvscPosition.VTControls.BackColor = 0

        mhscPosition.SmallChange = 1
        mvscPosition.SmallChange = 1

        ' A vertical page step of 10 rows, and a horizontal page of one column, because the
        ' horizontal Value counts columns, not pixels.
        mhscPosition.LargeChange = 1
        mvscPosition.LargeChange = 10

        mhscPosition.Min = 0
        mvscPosition.Min = 0

        ' Registering in mcolControls lets the Draw, mouse, Reset and Dirty forwarding loops
        ' include the scrollbars.
        mcolControls.Add(mhscPosition, mhscPosition.VTControls.Name)
        mcolControls.Add(mvscPosition, mvscPosition.VTControls.Name)

        mbInitialized = True

        RecalculateScrollbars()
        Resize()
    End Sub

    'ONLY visible columns and rows are considered, other columns don't need data.
    Private Function RecalculateScrollbars() As Boolean
        ' Sets both scrollbar ranges and visibilities from the current sizes and returns True,
        ' after raising ScrollBarsChanged, when a bar's need for visibility flipped. The
        ' horizontal range is measured with hierarchy 0's columns only.
        If (Not mbInitialized) Then Exit Function

        Dim bDirty As Boolean

        Dim nNewPosMax As Integer

        ' For example, 50 rows in a grid 200 high with 20-pixel rows gives 50 - 10 + 1 = 41. If
        ' everything fits the result is zero or negative and Max is clamped to 0.
        nNewPosMax = mlNumRows - Fix(mfGridHeight / mnRowHeight) + 1

        If (nNewPosMax > 0) Then
            mvscPosition.Max = nNewPosMax
        Else
            mvscPosition.Max = 0
        End If

        ' The change check compares the old visibility with whether scrolling is needed, ignoring
        ' mbVerticalScrollbarEnabled, so a disabled bar can still report a change.
        bDirty = mvscPosition.VTControls.Visible <> (mvscPosition.Max > 0)
        mvscPosition.VTControls.Visible = (mbVerticalScrollbarEnabled AndAlso mvscPosition.Max > 0)

        Dim fWidth As Single
        Dim i As Integer

        fWidth = mfWidth - TIIf(mvscPosition.VTControls.Visible, 12, 0)

        ' Walks from the last column backwards, subtracting visible widths until the space is
        ' overdrawn by more than one pixel. With 288 pixels available and four 100-pixel columns,
        ' fWidth goes 188, 88, -12 and stops at i = 1. The step below turns that into Max = 2.
        i = mnNumColumns
        Do While i > 0 And fWidth >= -1
            i -= 1
            If matColumns(0, i).bVisible Then
                fWidth = fWidth - matColumns(0, i).fWidth
            End If
        Loop

        If (fWidth <= -1 And i > 0) Then i += 1

        ' When every column fits, i reaches 0 with fWidth still non-negative and Max is 0, which
        ' hides the bar.
        mhscPosition.Max = TIIf(i = 0 And fWidth < 0, 0, i)

        bDirty = bDirty Or (mhscPosition.VTControls.Visible <> (mhscPosition.Max > 0))
        mhscPosition.VTControls.Visible = (mhscPosition.Max > 0)

        If (bDirty) Then
            RaiseEvent ScrollBarsChanged()
        End If

        RecalculateScrollbars = bDirty

    End Function

    ''' <summary>
    ''' Recomputes the drawable grid area, redistributes column widths for every hierarchy, places
    ''' the scrollbars, and then repeats the area and placement after RecalculateScrollbars. The
    ''' first pass uses the old bar visibility, and the second reflects bars that just appeared or
    ''' disappeared.
    ''' </summary>
    Private Sub Resize()
        If (Not mbInitialized) Then
            Exit Sub
        End If

        mfGridWidth = mfWidth - TIIf(mvscPosition.VTControls.Visible, 16, 0)
        mfGridHeight = mfHeight - TIIf(mhscPosition.VTControls.Visible, 16, 0)

        Dim nHierarchy As Integer

        For nHierarchy = 0 To mnNumHierarchies - 1
            ' Widths must be recomputed before RecalculateScrollbars, because the horizontal range
            ' is measured with these widths.
            ResizeColumns(nHierarchy)
        Next


        mhscPosition.VTControls.Move(0, mfHeight - 14, mfGridWidth, 14)
        mvscPosition.VTControls.Move(mfWidth - 12, 0, 14, mfGridHeight)

        ' Visibility can change here, so the grid size computed above may be stale. The lines that
        ' follow recompute it with the final visibility.
        RecalculateScrollbars()

        mfGridWidth = mfWidth - TIIf(mvscPosition.VTControls.Visible, 17, 0)
        mfGridHeight = mfHeight - TIIf(mhscPosition.VTControls.Visible, 16, 0)

        mhscPosition.VTControls.Move(0, mfHeight - 14, mfGridWidth, 14)
        mvscPosition.VTControls.Move(mfWidth - 14, 0, 16, mfGridHeight)
    End Sub

    ''' <summary>
    ''' Shares spare grid width equally among visible columns that are not fixed-width. Each gets
    ''' its minimum plus the share. For example, a 400-pixel grid with visible minimums 50, 50 and a
    ''' fixed 100 leaves 200 for two flexible columns, so each becomes 150. With no spare space the
    ''' flexible columns fall back to their minimums, and fixed columns keep their current width.
    ''' </summary>
    Private Sub ResizeColumns(ByVal nHierarchy As Integer)
        Dim fFixedWidth As Single = 0
        Dim fColWidth As Single
        Dim nColumn As Integer
        Dim nCols() As Integer
        Dim iWithWidth As Integer = 0
        Dim i As Integer

        If (mnNumColumns = 0) Then Exit Sub
        ReDim nCols(mnNumColumns - 1)

        For nColumn = 0 To mnNumColumns - 1
            If (Not matColumns(nHierarchy, nColumn).bFixedWidth And matColumns(nHierarchy, nColumn).bVisible) Then
                nCols(iWithWidth) = nColumn
                iWithWidth += 1
            End If
            If (matColumns(nHierarchy, nColumn).bVisible) Then fFixedWidth = fFixedWidth + matColumns(nHierarchy, nColumn).fMinWidth
        Next

        If (iWithWidth = 0) Then
            Exit Sub
        End If

        ' fFixedWidth sums the minimum widths of all visible columns, flexible ones included, so
        ' only the space beyond every minimum is shared out.
        fColWidth = (mfGridWidth - fFixedWidth) / iWithWidth

        For i = 0 To iWithWidth - 1
            If (fColWidth > 0) Then
                matColumns(nHierarchy, nCols(i)).fWidth = matColumns(nHierarchy, nCols(i)).fMinWidth + fColWidth
            Else
                matColumns(nHierarchy, nCols(i)).fWidth = matColumns(nHierarchy, nCols(i)).fMinWidth
            End If
        Next i

    End Sub


    ''' <summary>
    ''' Repaints the whole grid into the control's buffer only when it is dirty, then draws the
    ''' buffer every time. Between changes the cached picture is replayed without touching the data.
    ''' </summary>
    Private Sub DrawGrid(ByVal fX As Single, ByVal fY As Single)
        Dim nHierarchy As Integer
        Dim lRecord As Integer
        Dim sngHeight As Single
        Dim bSelected As Boolean
        Dim sngY As Single
        Dim i As Integer

        If (mbDirty) Then

            moPicture.ClearBuffer(mlBuffer)

            moPicture.EnableBuffer(mlBuffer, True, 0)

            ' A zero-size control or grid area leaves the cleared buffer empty, but the dirty flag
            ' is still reset below.
            If mfWidth > 0 And mfHeight > 0 And mfGridWidth > 0 And mfGridHeight > 0 Then

                moPicture.Line(enuLineFlags.BF, fX, fY, fX + mfWidth, fY + mfHeight, mlBackColor)

                If (mnNumColumns > 0) Then
                    ' GroupView takes precedence: its header row uses hierarchy 1's columns and is
                    ' drawn even when HeadersVisible is False.
                    If (mbGroupView) Then
                        DrawRow(1, 0, True, False, fX, fY, 0)
                    ElseIf (mbHeadersVisible) Then
                        DrawRow(0, 0, True, False, fX, fY, 0)
                    End If


                    ' Rows are drawn from the first scrolled-to display row until the grid height
                    ' is used. The last row may be only partly visible, and DrawRow clips it.
                    i = mvscPosition.Value
                    sngY = If(mbHeadersVisible, mnRowHeight, 0)

                    Do While (i < mlNumRows And sngY < mfGridHeight)
                        If (sngY + mnRowHeight <= mfGridHeight) Then
                            sngHeight = mnRowHeight
                        Else
                            sngHeight = mfGridHeight - sngY
                        End If


                        lRecord = matSort(i)
                        nHierarchy = matSortHierarchy(i)

                        ' A row is highlighted only if bookmarks are enabled and both the record
                        ' and the hierarchy match the bookmark, since the same record index can
                        ' occur in several hierarchies.
                        bSelected = mbBookmarksEnabled And (mlBookmarkRec = lRecord) And (mnBookmarkHierarchy = nHierarchy)

                        DrawRow(nHierarchy, lRecord, False, bSelected, fX, fY, sngY)

                        i = i + 1
                        sngY = sngY + mnRowHeight
                    Loop

                End If

                moPicture.Line(enuLineFlags.B, fX, fY, fX + mfGridWidth, fY + mfGridHeight, &HFF000000)
            End If

            mbDirty = False
        End If

        moPicture.DrawBuffer(mlBuffer)
    End Sub

    ''' <summary>
    ''' Draws one header or data row across the visible columns, starting after the columns skipped
    ''' by the horizontal scrollbar. Each cell gets its background and lines first, then the content
    ''' chosen by the column type. The x position advances by each column's full width even when the
    ''' last cell was clipped.
    ''' </summary>
    Private Sub DrawRow(ByVal nHierarchy As Integer, ByVal lSortedRow As Integer, ByVal bColumnHeaders As Boolean, ByVal bSelected As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fRowY As Single)
        Dim sngX As Single
        Dim i As Integer
        Dim sngWidth As Single
        Dim sngHeight As Single
        Dim sngEffectiveWidth As Single
        Dim nTextColor As Integer
        Dim sText As String
        Dim nColumn As Integer
        Dim nRemainingCols As Integer
        Dim sngSignalColumnX As Single


        'Get Last column
        nColumn = mnNumColumns - 1
        ' The scan stops at column 0 even if that column is hidden, so nColumn is never negative.
        Do While Not matColumns(nHierarchy, nColumn).bVisible And nColumn > 0
            nColumn = nColumn - 1
        Loop

        ' A row cut off at the bottom gets only the remaining height. The content routines use
        ' that reduced height to shrink or skip their images.
        If (fRowY + mnRowHeight <= mfGridHeight) Then
            sngHeight = mnRowHeight
        Else
            sngHeight = mfGridHeight - fRowY
        End If


        ' Skips as many visible columns as the horizontal scrollbar value, so hidden columns never
        ' count towards scrolling.
        nRemainingCols = mhscPosition.Value


        Do While nRemainingCols > 0 And i < mnNumColumns
            If (matColumns(nHierarchy, i).bVisible) Then nRemainingCols = nRemainingCols - 1
            i = i + 1
        Loop

        ' Computed from hierarchy 0 for every row, so hierarchy 1 rows in BothView can align with
        ' the signal column of hierarchy 0.
        sngSignalColumnX = GetSymbolSignalColumnX()

        Do While i < mnNumColumns And sngEffectiveWidth < mfGridWidth

            With matColumns(nHierarchy, i)
                If .bVisible Then
                    ' A column that would cross the right edge is cut to the remaining width.
                    sngWidth = TIIf(sngEffectiveWidth + .fWidth > mfGridWidth, mfGridWidth - sngEffectiveWidth, .fWidth)

                    ' Outside BothView hierarchy 1, the last visible flexible column takes all
                    ' remaining width, so the grid has no empty strip on the right.
                    If Not (mbBothView And nHierarchy = 1) Then
                        If i = nColumn And Not .bFixedWidth Then
                            sngWidth = mfGridWidth - sngEffectiveWidth
                        End If
                    Else
                        ' In BothView hierarchy 1, column 2 is capped at the signal column's x so
                        ' it ends where the signal column starts, and the signal column is placed
                        ' at that same x.
                        If i = 2 And sngSignalColumnX > 0 Then
                            sngWidth = TIIf(sngWidth + fX > sngSignalColumnX, sngSignalColumnX, sngWidth)
                        End If

                        If i = mnSignalColIndex Then
                            If sngSignalColumnX > 0 Then sngEffectiveWidth = sngSignalColumnX
                        End If
                    End If

                    ' The setup column may widen itself to fit the colour boxes of this row before
                    ' its cell is drawn.
                    If i = mnSetupColIndex Then
                        AdjustSetupColWidth(nHierarchy, mnSetupColIndex, lSortedRow, sngWidth)
                    End If

                    If bColumnHeaders Then
                        DrawTextData(.sCaption, .nAlign, mlForeColor, True, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                        DrawRowColumnLine(.lBackgroundColor, 0, False, True, False, False, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                    Else
                        DrawRowColumnLine(.lBackgroundColor, matData(nHierarchy, i)(lSortedRow).lBackgroundColor, .bUsePerRowBackgroundColor, .bDrawRowLine, .bDrawColLine, bSelected, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)

                        ' Selected text uses the RGB complement of its stored colour so it stays
                        ' readable on the dark selection fill. In both cases the alpha byte is
                        ' forced opaque.
                        If (bSelected) Then
                            nTextColor = (&HFFFFFF - matData(nHierarchy, i)(lSortedRow).lTextColor) Or &HFF000000
                        Else
                            nTextColor = matData(nHierarchy, i)(lSortedRow).lTextColor Or &HFF000000
                        End If
                        Select Case matColumns(nHierarchy, i).nType
                            Case enuColumnType.enuColumnTypeText
                                sText = matData(nHierarchy, i)(lSortedRow).sData
                                DrawTextData(sText, .nAlign, nTextColor, False, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeSingle, enuColumnType.enuColumnTypeDouble
                                ' A non-zero Double value takes precedence, and a zero Double
                                ' falls back to the Single field. Both are formatted with the
                                ' column's format string.
                                If (matData(nHierarchy, i)(lSortedRow).dblData) Then
                                    sText = Format(matData(nHierarchy, i)(lSortedRow).dblData, .sFormat)
                                Else
                                    sText = Format(matData(nHierarchy, i)(lSortedRow).fData, .sFormat)
                                End If
                                DrawTextData(sText, .nAlign, nTextColor, False, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeBoolean
                                sText = matData(nHierarchy, i)(lSortedRow).bData
                                DrawTextData(sText, .nAlign, nTextColor, False, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeLong
                                sText = matData(nHierarchy, i)(lSortedRow).lData
                                DrawTextData(sText, .nAlign, nTextColor, False, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeDate
                                ' Date.MinValue is treated as no date and draws nothing.
                                If (matData(nHierarchy, i)(lSortedRow).dData <> Date.MinValue) Then
                                    sText = Format(matData(nHierarchy, i)(lSortedRow).dData, .sFormat)
                                Else
                                    sText = ""
                                End If
                                DrawTextData(sText, .nAlign, nTextColor, False, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeLeadingIndicator
                                DrawLeadingIndicator(nHierarchy, i, lSortedRow, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeSetup
                                DrawSetup(nHierarchy, i, lSortedRow, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeCylinder
                                DrawCylinder(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth)
                            Case enuColumnType.enuColumnTypeCylinderTickMarks
                                DrawCylinder(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth)
                                DrawCylinderTickMarks(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth, fY + mfGridHeight)
                            Case enuColumnType.enuColumnTypeContinuationLine
                                DrawContinuationLine(fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight)
                            Case enuColumnType.enuColumnTypeColoredRectangle
                                DrawColoredRectangle(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth)
                            Case enuColumnType.enuColumnTypeBitmap
                                DrawBitmap(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth)
                            Case enuColumnType.enuColumnTypeSignal
                                ' Signal symbols are drawn only when the signal column position is
                                ' known, or for columns whose name starts with "STime".
                                If (sngSignalColumnX > 0 OrElse .sName.StartsWith("STime")) Then
                                    DrawSignal(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth, bSelected)
                                End If
                            Case enuColumnType.enuColumnTypePattern
                                DrawPattern(nHierarchy, i, lSortedRow, .nAlign, fX + sngEffectiveWidth, fY + fRowY, sngWidth, sngHeight, .fWidth)
                        End Select
                    End If

                    ' The next cell starts after this column's stored width, read after any
                    ' setup-width adjustment, not after the possibly clipped sngWidth.
                    sngEffectiveWidth = sngEffectiveWidth + matColumns(nHierarchy, i).fWidth
                End If

            End With
            i = i + 1
        Loop

    End Sub


    ' this function asumes that the columns is either visible or not
    Private Function GetSymbolSignalColumnX() As Single
        Dim sngEffectiveWidth As Single
        Dim sngSignalColumnX As Single
        Dim i As Integer


        ' Returns the x offset, relative to the grid's left edge, of the signal column in
        ' hierarchy 0 after horizontal scrolling. It returns 0 when that column is scrolled off,
        ' lies beyond the grid width, or is the first column shown, and callers treat 0 as "no
        ' position".
        Dim nRemainingCols As Integer = mhscPosition.Value

        Do While nRemainingCols > 0 And i < mnNumColumns
            If (matColumns(0, i).bVisible) Then nRemainingCols = nRemainingCols - 1
            i = i + 1
        Loop

        Do While i < mnNumColumns And sngEffectiveWidth < mfGridWidth
            If i = mnSignalColIndex Then
                sngSignalColumnX = sngEffectiveWidth
                Exit Do
            End If
            With matColumns(0, i)
                If (matColumns(0, i).bVisible) Then sngEffectiveWidth = sngEffectiveWidth + matColumns(0, i).fWidth
            End With
            i = i + 1
        Loop
        Return sngSignalColumnX
    End Function

    ''' <summary>
    ''' Draws single-line, vertically centred text in a cell with a small inset that depends on
    ''' alignment. Headers use the bold font and data uses the cell font.
    ''' </summary>
    Private Sub DrawTextData(ByVal sText As String, ByVal nAlign As IVTControls.enuAlignment, ByVal lTextColor As Integer, ByVal bBold As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Dim nFlags As enuTextFormat


        ' Empty strings and cells of 2 pixels or less are skipped, since the text box is 2 pixels
        ' narrower than the cell.
        If (Len(sText) = 0) Then Exit Sub

        If (fWidth <= 2) Then Exit Sub


        ' Left text is moved in 2 pixels and centred text 1 pixel. Any unknown alignment is drawn
        ' left-aligned without the inset.
        Select Case nAlign

            Case IVTControls.enuAlignment.vbLeftJustify
                nFlags = enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatSingleLine Or enuTextFormat.enuTextFormatWordBreak
                fX = fX + 2

            Case IVTControls.enuAlignment.vbCenter
                nFlags = enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatSingleLine Or enuTextFormat.enuTextFormatWordBreak
                fX = fX + 1

            Case IVTControls.enuAlignment.vbRightJustify
                nFlags = enuTextFormat.enuTextFormatRight Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatSingleLine Or enuTextFormat.enuTextFormatWordBreak
                fX = fX + 0

            Case Else
                nFlags = enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatSingleLine Or enuTextFormat.enuTextFormatWordBreak

        End Select


        If bBold Then
            moPicture.Text(sText, fX, fY, fWidth - 2, fHeight, lTextColor, moFontBold, nFlags)
        Else
            moPicture.Text(sText, fX, fY, fWidth - 2, fHeight, lTextColor, moFontCells, nFlags)
        End If
    End Sub

    Private Sub DrawContinuationLine(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        moPicture.Line(enuLineFlags.Line, fX + fWidth / 2, fY, fX + fWidth / 2, fY + fHeight, &HFF0000FF)
    End Sub

    ''' <summary>
    ''' The fill order is: selection colour, then the per-row colour when enabled, then the column
    ''' colour. Column and row lines are drawn on the cell's right and bottom edges, so adjacent
    ''' cells do not draw over each other's lines.
    ''' </summary>
    Private Sub DrawRowColumnLine(ByVal lBackgroundColor As Integer, ByVal lPerRowBackgroundColor As Integer, ByVal bPerRowBackgroundColor As Boolean, ByVal bDrawRowLine As Boolean, ByVal bDrawColumnLine As Boolean, ByVal bSelected As Boolean, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        If (bSelected) Then
            moPicture.Line(enuLineFlags.BF, fX, fY, fX + fWidth, fY + fHeight, &HFF400000)
        Else
            If (bPerRowBackgroundColor) Then
                moPicture.Line(enuLineFlags.BF, fX, fY, fX + fWidth, fY + fHeight, lPerRowBackgroundColor)
            Else
                moPicture.Line(enuLineFlags.BF, fX, fY, fX + fWidth, fY + fHeight, lBackgroundColor)
            End If
        End If
        If (bDrawColumnLine) Then moPicture.Line(enuLineFlags.Line, fX + fWidth, fY, fX + fWidth, fY + fHeight, &HFF323232)
        If (bDrawRowLine) Then moPicture.Line(enuLineFlags.Line, fX, fY + fHeight, fX + fWidth, fY + fHeight, &HFF323232)

    End Sub

    Private Sub DrawCylinderTickMarks(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal nAlign As IVTControls.enuAlignment, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fColWidth As Single, ByVal fGridBottom As Single)
        Dim fTickHeight As Single
        Dim fImageWidthPixels As Single
        Dim lTickMark As Integer
        Dim x1, x2, y1, y2 As Single

        With matData(nHierarchy, nColumn)(lSortedRow)

            ' A partly visible row keeps only the part of the image below its top margin. If the
            ' row is cut above the image, nothing is drawn.
            If fHeight < mnRowHeight Then
                fTickHeight = fHeight - (mnRowHeight - .nImageHeight) / 2
                If fTickHeight < 0 Then Exit Sub
            Else
                fTickHeight = .nImageHeight

            End If

            ' lData is the tick count, and ticks are spaced evenly over the cell width minus 2.
            ' For example, 4 ticks in a 102-pixel cell fall at 25, 50, 75 and 100 pixels. A count
            ' of 0 draws no ticks, only the baseline.
            For lTickMark = 1 To .lData
                fImageWidthPixels = (fWidth - 2) * (lTickMark / .lData)

                If (nAlign = IVTControls.enuAlignment.vbLeftJustify) Then

                    x1 = fX + fImageWidthPixels
                    ' Even ticks span the full image height, while odd ticks start at the row's
                    ' middle. With a row height of 20 and an image height of 10, even ticks run
                    ' from 5 to 15 and odd ticks from 10 to 15.
                    y1 = CShort(fY + (mnRowHeight - TIIf(lTickMark Mod 2 = 0, .nImageHeight, 0)) / 2)
                    x2 = x1
                    y2 = CShort(fY + (mnRowHeight + .nImageHeight) / 2)

                ElseIf (nAlign = IVTControls.enuAlignment.vbRightJustify) Then

                    x1 = fX + fWidth - fImageWidthPixels
                    y1 = CShort(fY + (mnRowHeight - TIIf(lTickMark Mod 2 = 0, .nImageHeight, 0)) / 2)
                    x2 = x1
                    y2 = CShort(fY + (mnRowHeight + .nImageHeight) / 2)

                Else

                End If

                If y1 < fGridBottom Then
                    If y2 > fGridBottom Then y2 = fGridBottom
                    moPicture.Line(enuLineFlags.Line, x1, y1, x2, y2, mlForeColor Or &HFF000000)
                End If
            Next lTickMark

            ' The baseline sits at the image top plus the possibly clipped tick height and is
            ' capped at the grid bottom.
            y2 = CShort(fY + (mnRowHeight - .nImageHeight) / 2) + fTickHeight
            If y2 > fGridBottom Then y2 = fGridBottom
            moPicture.Line(enuLineFlags.Line, fX, y2, fX + fWidth, y2, mlForeColor Or &HFF000000)
        End With
    End Sub

    ''' <summary>
    ''' Draws a horizontal bar whose length is the stored fraction of the cell width and whose
    ''' height is the stored image height, vertically centred. Left-aligned bars grow from the left
    ''' edge and right-aligned bars from the right edge.
    ''' </summary>
    Private Sub DrawCylinder(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal nAlign As IVTControls.enuAlignment, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fColWidth As Single)
        Dim fImageWidthPixels As Single
        Dim fImageHeightPixels As Single
        Dim x1, x2, y1, y2 As Single

        With matData(nHierarchy, nColumn)(lSortedRow)

            ' For example, a fraction of 0.5 in a 102-pixel cell gives (102 - 2) × 0.5 = 50
            ' pixels. Fractions above 1 are capped at the cell width below.
            fImageWidthPixels = (fWidth - 2) * .fImageWidth

            ' With row height 20, image height 10 and only 8 pixels of the row visible, the bar is
            ' 8 - 5 = 3 pixels tall. A negative result means the bar is entirely cut off.
            If fHeight < mnRowHeight Then
                fImageHeightPixels = fHeight - (mnRowHeight - .nImageHeight) / 2
                If fImageHeightPixels < 0 Then Exit Sub
            Else
                fImageHeightPixels = .nImageHeight
            End If

            If (nAlign = IVTControls.enuAlignment.vbLeftJustify) Then
                x1 = fX
                y1 = fY + (mnRowHeight - .nImageHeight) / 2
                x2 = x1 + TIIf(fImageWidthPixels > fWidth, fWidth, fImageWidthPixels)
                y2 = y1 + fImageHeightPixels

            ElseIf (nAlign = IVTControls.enuAlignment.vbRightJustify) Then

                x1 = fX + fWidth
                y1 = fY + (mnRowHeight - .nImageHeight) / 2
                x2 = x1 - TIIf(fImageWidthPixels > fWidth, fWidth, fImageWidthPixels)
                y2 = y1 + fImageHeightPixels

            Else

            End If

            ' The bar is drawn only if its top is inside the grid area, and its bottom is clamped
            ' to the grid bottom.
            If (y1 < fY + mfGridHeight) Then
                If (y2 > fY + mfGridHeight) Then
                    y2 = fY + mfGridHeight
                End If

                moPicture.Line(enuLineFlags.BF, x1, y1, x2, y2, .lImageColor)
            End If

        End With

    End Sub


    ''' <summary>
    ''' Copies the stored texture region from the texture loaded in Initialize, centring it
    ''' vertically in the cell. Here fImageWidth is an absolute width, used both to right-align and
    ''' to centre.
    ''' </summary>
    Private Sub DrawBitmap(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal nAlign As IVTControls.enuAlignment, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fColWidth As Single)
        Dim x1, y1 As Single

        With matData(nHierarchy, nColumn)(lSortedRow)
            Select Case nAlign
                Case IVTControls.enuAlignment.vbLeftJustify
                    x1 = fX + 1
                Case IVTControls.enuAlignment.vbRightJustify
                    x1 = fX + fWidth - .fImageWidth
                Case IVTControls.enuAlignment.vbCenter
                    x1 = fX + CInt((fWidth - .fImageWidth) / 2)
            End Select

            y1 = fY + CInt((fHeight - .nImageHeight) / 2)

            moPicture.Texture(mlTexture, .lBackgroundColor, .fTU1, .fTV1, .fTU2, .fTV2, .fOffsetX, .fOffsetY, x1, y1, .fImageWidth, .nImageHeight)

        End With

    End Sub

    ''' <summary>
    ''' Draws a filled square with sides five pixels smaller than the row height, centred
    ''' horizontally, 2.5 pixels below the row top, in the record's image colour. Its height shrinks
    ''' in partly visible rows and it is skipped when cut off entirely.
    ''' </summary>
    Private Sub DrawColoredRectangle(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal nAlign As IVTControls.enuAlignment, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fColWidth As Single)
        Dim fImageWidthPixels As Single
        Dim fImageHeightPixels As Single
        Dim x1, x2, y1, y2 As Single

        With matData(nHierarchy, nColumn)(lSortedRow)
            fImageWidthPixels = mnRowHeight - 5
            fImageHeightPixels = mnRowHeight - 5

            If fHeight < mnRowHeight Then
                fImageHeightPixels = fHeight - (mnRowHeight - fImageHeightPixels) / 2
                If fImageHeightPixels < 0 Then Exit Sub

            End If

            x1 = fX + (fWidth - fImageWidthPixels) / 2
            y1 = fY + (mnRowHeight - (mnRowHeight - 5)) / 2
            x2 = x1 + fImageWidthPixels
            y2 = y1 + fImageHeightPixels

            moPicture.Line(enuLineFlags.BF, x1, y1, x2, y2, .lImageColor)

        End With

    End Sub

    ''' <summary>
    ''' Draws a horizontal bar of 30 slices inside a 3-pixel border. Slice positions of the leading
    ''' and trend values are compared, the span between them is split into a 2-slice red marker and
    ''' a band in the clock colour, and the rest is left white. For example, in a 96-pixel cell (90
    ''' wide, 3 per slice) with leading at slice 12 and trend at 21, white covers 36 pixels, red 6,
    ''' the clock band 21, and white the rest.
    ''' </summary>
    Private Sub DrawLeadingIndicator(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Dim nSliceMax As Integer = 30    'Gibt die Anzahl der Slices vor
        Dim nOverFlow As Integer = 2     'Breite der überlaufenden Segmente
        Dim nBorder As Integer = 3

        Dim nOverY As Integer, nOverT As Integer, nOldOverY As Integer, nOldOverT As Integer
        Dim nLeft As Integer, nRight As Integer
        Dim fPixelWidth As Single, fPixelHeight As Single
        Dim fSliceStep As Single, fLeft As Single, fRight As Single
        Dim fTop As Single, fBottom As Single
        Dim sngY As Single, sngHeight As Single
        Dim bOverL As Boolean

        fRight = fX + fWidth - nBorder

        With matData(nHierarchy, nColumn)(lSortedRow)

            ' Each value is clamped to 0..30 for layout, and the unclamped index is kept in
            ' nOldOverY and nOldOverT so overflow beyond the bar can be drawn.
            nOverY = CalculateLeadingSliceIndex(.tLeadingIndi.fLeading, nSliceMax, nOldOverY)
            nOverT = CalculateLeadingSliceIndex(.tLeadingIndi.fTrend, nSliceMax, nOldOverT)
            ' bOverL records which value lies further left. It decides which band is red and where
            ' the grey divider lines go.
            If (nOverY < nOverT) Then
                nLeft = nOverY
                nRight = nOverT
                bOverL = True
            Else
                nLeft = nOverT
                nRight = nOverY
                bOverL = False
            End If

            ' The slice width is the usable width over 30. The box height is five pixels less than
            ' the row height, and it is clipped for partly visible rows like the other image
            ' columns.
            fPixelWidth = fWidth - 2 * nBorder          'Breite der Basis
            fPixelHeight = mnRowHeight - 5                   'Höhe der Basis
            fSliceStep = fPixelWidth / nSliceMax    'Breitevon einer Einheit
            If fHeight < mnRowHeight Then
                fPixelHeight = fHeight - (mnRowHeight - fPixelHeight) / 2
                If fPixelHeight < 0 Then Exit Sub
            End If


            fLeft = fX + nBorder
            fBottom = fY + (mnRowHeight - (mnRowHeight - 5)) / 2
            moPicture.Line(enuLineFlags.B, fLeft, fBottom, fLeft + fPixelWidth, fBottom + fPixelHeight + 1, &HFF323232)

            '****************************************************************************
            ' Trendbild aufbauen >> Linkes Segment und Balken
            '****************************************************************************

            fLeft = fX + nBorder
            fBottom = fY + (mnRowHeight - (mnRowHeight - 5)) / 2
            ' The first white segment runs from the left border to the leftmost of the two slice
            ' positions.
            fTop = fLeft + (nLeft * fSliceStep)

            sngY = fBottom + fPixelHeight
            moPicture.Line(enuLineFlags.BF, fLeft, fBottom, fTop, sngY, -1)
            fLeft = fTop

            'Wenn der Tendstrich überläuft, dann soll  sich der Strich
            'wieder zur Null(Mitte) hin bewegen
            If bOverL Then
                'Der Trendstich ist weiter links (<0)
                fTop = fLeft + nOverFlow * fSliceStep
            Else
                'Der Trendstich ist weiter rechts (>0)
                If nRight >= nSliceMax - nOverFlow Then
                    ' A value in the last two slices pins the band's end two slices short of the
                    ' right border, so the red marker always stays visible.
                    fTop = fX + fWidth - nBorder - nOverFlow * fSliceStep

                    'Hier wird der sich verkehrende Balken des UEberlaufindikators gezeichnet.
                    'Links startet jetzt der Strich. ----
                    If Not mbClockViewNormal And nOldOverY > nSliceMax - nOverFlow Then
                        ' When the clock view is not normal, a leading value beyond the bar is
                        ' shown as a band running back leftwards from the current position. Its
                        ' length is the overflow in slices, limited to the left border.
                        sngHeight = (nOldOverY - nSliceMax + nOverFlow) * fSliceStep
                        sngHeight = fLeft - sngHeight
                        'Ueberlauf darf nicht über den definierten Bereich zeichnen
                        If sngHeight < fX + nBorder Then sngHeight = fX + nBorder
                        moPicture.Line(enuLineFlags.BF, fLeft, fBottom, sngHeight, sngY, TIIf(bOverL, &HFFFF0000, .tLeadingIndi.lClockColor))
                    End If

                Else
                    fTop = fLeft + (nRight - nLeft) * fSliceStep
                End If

                moPicture.Line(enuLineFlags.B, fLeft, fBottom, fLeft, sngY, &HFF323232)
            End If

            'Das ganze Bild mit Trend zeichenen
            moPicture.Line(enuLineFlags.BF, fLeft, fBottom, fTop, sngY, TIIf(bOverL, &HFFFF0000, .tLeadingIndi.lClockColor))
            fLeft = fTop

            '****************************************************************************
            ' Leading-Bild aufbauen >> Leading Balken und rechtes Segment
            '****************************************************************************

            If Not bOverL Then
                'Der Leadingstich ist weiter links
                fTop = fLeft + nOverFlow * fSliceStep
            Else
                'Der Leadingstrich ist weiter rechts
                fTop = fLeft + (nRight - nLeft - nOverFlow) * fSliceStep
                moPicture.Line(enuLineFlags.B, fTop, fBottom, fTop, sngY, &HFF323232)

                'Hier wird der sich verkehrende Balken des UEberlaufindikators gezeichnet.
                'Links startet jetzt der Strich, rechts ist die Gegenseite
                If Not mbClockViewNormal And nOldOverY < 0 Then
                    fTop = fTop + (-nOldOverY) * fSliceStep
                    If fTop > fRight Then fTop = fRight
                End If
            End If

            ' The second band is red when the trend was on the right (bOverL False) and otherwise
            ' in the clock colour. It is the opposite of the first band, so exactly one of the two
            ' bands is red.
            moPicture.Line(enuLineFlags.BF, fLeft, fBottom, fTop, sngY, TIIf(Not bOverL, &HFFFF0000, .tLeadingIndi.lClockColor))
            fLeft = fTop
            fTop = fRight

            ' The trailing white segment is drawn only if it is wider than one pixel.
            If fTop - fLeft > 1 Then
                moPicture.Line(enuLineFlags.BF, fLeft, fBottom, fTop, sngY, -1)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Maps an indicator in -1..1 onto slice positions, with 0 at the middle. For example, 30
    ''' slices and 0.4 give CInt(15 + 6) = 21, and -1.2 gives -3, which is returned clamped to 0
    ''' while nRealIndex keeps -3. CInt rounds halves to even, so 0.5 gives 22.5, which becomes 22.
    ''' </summary>
    Private Function CalculateLeadingSliceIndex(ByVal fIndicator As Single, ByVal nTotalSlices As Integer, ByRef nRealIndex As Integer) As Integer
        Dim nIndex As Integer


        'nIndex wird jetzt als Vielfache der Slicegröße bestimmt
        nIndex = CInt(nTotalSlices / 2 + fIndicator * (nTotalSlices / 2))

        'Index im Realteil speichern
        nRealIndex = nIndex

        'Start- und Index anpassen
        If nIndex < 0 Then nIndex = 0
        If nIndex > nTotalSlices Then nIndex = nTotalSlices

        CalculateLeadingSliceIndex = nIndex
    End Function

    ''' <summary>
    ''' Draws one square per setup colour, each five pixels smaller than the row height, with 2
    ''' pixels between squares and a 3-pixel left margin. Squares of the "all white" colour are
    ''' skipped but still take up their slot, so the other squares keep fixed positions.
    ''' </summary>
    Private Sub DrawSetup(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Dim fOrgX As Single
        Dim fEndX As Single
        Dim fHeightLine As Single
        Dim sngWidth As Single
        Dim sngHeight As Single

        Dim sngY As Single

        With matData(nHierarchy, nColumn)(lSortedRow)

            sngHeight = mnRowHeight - 5
            sngWidth = sngHeight

            If fHeight < mnRowHeight Then
                sngHeight = fHeight - (mnRowHeight - sngHeight) / 2
                If sngHeight < 0 Then Exit Sub
            End If

            fOrgX = fX + 3
            sngY = fY + (mnRowHeight - (mnRowHeight - 5)) / 2

            Dim lColor As Integer
            Dim i As Integer


            For i = 0 To .tColSetup.nNumColors - 1
                fEndX = fOrgX + sngWidth

                ' Drawing stops at the first square that would pass the cell's right edge, so
                ' narrow columns show only the leading colours.
                If .tColSetup.alColors(i) <> enuColors.allWhite Then
                    fHeightLine = sngY + sngHeight

                    If fEndX > fX + fWidth Then Exit For

                    lColor = &HFF000000 Or .tColSetup.alColors(i)
                    moPicture.Line(enuLineFlags.BF, fOrgX, sngY, fEndX, fHeightLine, lColor)
                    moPicture.Line(enuLineFlags.B, fOrgX, sngY, fEndX, fHeightLine, &HFF323232)

                    ' A set current-timeframe flag adds an outline around the top-right quarter of
                    ' that square.
                    If .tColSetup.abCurrTimeframes(i) Then
                        moPicture.Line(enuLineFlags.B, fOrgX + sngWidth - sngWidth / 2, sngY, fEndX, fHeightLine - sngHeight + sngHeight / 2, &HFF323232)
                    End If

                End If

                fOrgX = fEndX + 2
            Next i

        End With
    End Sub

    ''' <summary>
    ''' Fits the setup column to the symbol width: boxes of rowHeight - 5 plus 2-pixel gaps plus 6
    ''' pixels of margin. With a row height of 20 and 4 colours that is 4×15 + 6 + 6 = 72. When more
    ''' space is offered, the width becomes the larger of 72 and the minimum. When less is offered
    ''' and the column is no wider than that, both width and minimum grow to 72, which can widen the
    ''' column beyond the grid.
    ''' </summary>
    Private Sub AdjustSetupColWidth(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal fWidth As Single)

        If (matColumns(nHierarchy, nColumn).nType <> enuColumnType.enuColumnTypeSetup) Then Exit Sub
        If (Not mbSetupDataSet) Then Exit Sub

        Dim nNumColors As Integer
        Dim fSymbolWidth As Single
        Dim fBoxSize As Single
        Dim fColWidth As Single
        Dim fMinColWidth As Single

        nNumColors = matData(nHierarchy, nColumn)(lSortedRow).tColSetup.nNumColors

        fColWidth = matColumns(nHierarchy, nColumn).fWidth
        fMinColWidth = matColumns(nHierarchy, nColumn).fMinWidth

        fBoxSize = (mnRowHeight - 5)
        fSymbolWidth = fBoxSize * nNumColors + 2 * (nNumColors - 1) + 6

        If (fWidth > fSymbolWidth) Then
            If (fSymbolWidth > fMinColWidth) Then
                matColumns(nHierarchy, nColumn).fWidth = fSymbolWidth
            Else
                matColumns(nHierarchy, nColumn).fWidth = fMinColWidth
            End If
        ElseIf (fColWidth <= fWidth) Then
            matColumns(nHierarchy, nColumn).fWidth = fSymbolWidth
            matColumns(nHierarchy, nColumn).fMinWidth = fSymbolWidth
        End If

    End Sub

    ''' <summary>
    ''' Draws a signal symbol for the code stored in lData, inside an area inset from the cell. Long
    ''' signals use the long colour and upward triangles or arrows, and short signals use the short
    ''' colour and downward ones. A selected row gets a light backing box behind any symbol except
    ''' "none".
    ''' </summary>
    Private Sub DrawSignal(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal nAlign As IVTControls.enuAlignment, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fColWidth As Single, ByVal bSelected As Boolean)
        Dim sngLeft As Single
        Dim sngTop As Single
        Dim sngH As Single
        Dim sngSign As Single


        Dim nLongSignalColor As Integer = goWorld.LongSignalColor   'Color for Triangle
        Dim nShortSignalColor As Integer = goWorld.ShortSignalColor

        Dim nSignal As enuSignals

        nSignal = matData(nHierarchy, nColumn)(lSortedRow).lData


        ' The inner box comes back as x in sngTop, y in sngSign, width in sngLeft and height in
        ' sngH, and every shape below is built from those four values.
        CalculateSignalArea(fX, fY, fWidth, fHeight, sngTop, sngSign, sngLeft, sngH)


        If (bSelected And nSignal <> enuSignals.enuSignalsNone) Then
            moPicture.Line(enuLineFlags.BF, sngTop - 1, sngSign - 1, sngTop + sngLeft + 2, sngSign + sngH + 2, &HFFF0F0F0)
        End If

        ' Codes not listed here, including "none", draw nothing.
        Select Case nSignal


            Case enuSignals.enuSignalsLong
                moPicture.Triangle(sngTop, sngSign + sngH, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft, sngSign + sngH, nLongSignalColor, nLongSignalColor)


            Case enuSignals.enuSignalsTradingLong
                moPicture.Triangle(sngTop, sngSign + sngH, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft, sngSign + sngH, nLongSignalColor, nLongSignalColor)
                moPicture.Triangle(sngTop + 1, sngSign + sngH, sngTop + sngLeft / 2, sngSign + 1, sngTop - 1 + sngLeft, sngSign + sngH, nLongSignalColor, &HFFF0F0F0)


            Case enuSignals.enuSignalsReinforcingLong
                moPicture.Line(enuLineFlags.Line, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft / 2, sngSign + sngH, nLongSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft / 4, sngSign + sngH / 2, nLongSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft - sngLeft / 4, sngSign + sngH / 2, nLongSignalColor)

                moPicture.Line(enuLineFlags.Line, sngTop + 1 + sngLeft / 2, sngSign, sngTop + 1 + sngLeft / 2, sngSign + sngH, nLongSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + 1 + sngLeft / 2, sngSign, sngTop + 1 + sngLeft / 4, sngSign + sngH / 2, nLongSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + 1 + sngLeft / 2, sngSign, sngTop + 1 + sngLeft - sngLeft / 4, sngSign + sngH / 2, nLongSignalColor)


            Case enuSignals.enuSignalsShort
                moPicture.Triangle(sngTop, sngSign, sngTop + sngLeft / 2, sngSign + sngH, sngTop + sngLeft, sngSign, nShortSignalColor, nShortSignalColor)


            Case enuSignals.enuSignalsTradingShort
                moPicture.Triangle(sngTop, sngSign, sngTop + sngLeft / 2, sngSign + sngH, sngTop + sngLeft, sngSign, nShortSignalColor, nShortSignalColor)
                moPicture.Triangle(sngTop + 3, sngSign + 2, sngTop + sngLeft / 2, sngSign + sngH - 3, sngTop - 3 + sngLeft, sngSign + 2, &HFFF0F0F0, &HFFF0F0F0)


            Case enuSignals.enuSignalsReinforcingShort
                moPicture.Line(enuLineFlags.Line, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft / 2, sngSign + sngH, nShortSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + sngLeft / 2, sngSign + sngH, sngTop + sngLeft / 4, sngSign + sngH / 2, nShortSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + sngLeft / 2, sngSign + sngH, sngTop + sngLeft - sngLeft / 4, sngSign + sngH / 2, nShortSignalColor)

                moPicture.Line(enuLineFlags.Line, sngTop + 1 + sngLeft / 2, sngSign, sngTop + 1 + sngLeft / 2, sngSign + sngH, nShortSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + 1 + sngLeft / 2, sngSign + sngH, sngTop + 1 + sngLeft / 4, sngSign + sngH / 2, nShortSignalColor)
                moPicture.Line(enuLineFlags.Line, sngTop + 1 + sngLeft / 2, sngSign + sngH, sngTop + 1 + sngLeft - sngLeft / 4, sngSign + sngH / 2, nShortSignalColor)


            Case enuSignals.enuSignalsExit, enuSignals.enuSignalsPendingExit
                moPicture.Line(enuLineFlags.BF, sngTop + sngLeft / 4, sngSign + sngH / 4, sngTop + sngLeft - sngLeft / 4, sngSign + sngH - sngH / 4, &HFF000000)


            Case enuSignals.enuSignalsPendingLong
                moPicture.Triangle(sngTop, sngSign, sngTop + sngLeft / 2, sngSign + sngH, sngTop + sngLeft, sngSign, nShortSignalColor, nShortSignalColor)
                moPicture.Ellipse(sngTop + sngLeft / 8, sngSign, sngTop + 6 * sngLeft / 8, sngSign + 3 * sngH / 4, nShortSignalColor, &HFFFFFFFF, 0.35, 0.15, 0)


            Case enuSignals.enuSignalsPendingShort
                moPicture.Triangle(sngTop, sngSign + sngH, sngTop + sngLeft / 2, sngSign, sngTop + sngLeft, sngSign + sngH, nLongSignalColor, nLongSignalColor)
                moPicture.Ellipse(sngTop + sngLeft / 8, sngSign + sngH, sngTop + 6 * sngLeft / 8, sngSign + sngH / 4, nLongSignalColor, &HFFFFFFFF, 0.35, 0.15, 0)

        End Select

    End Sub

    ''' <summary>
    ''' Shrinks the cell to its middle 60% in width and height. For example, a 20-pixel-wide cell
    ''' starts 4 pixels in and the box is 12 pixels wide.
    ''' </summary>
    Private Sub CalculateSignalArea(ByVal fLeftX As Single, ByVal fBottomY As Single, ByVal fUseableWidth As Single, ByVal fUseableHeight As Single, ByRef fX As Single, ByRef fY As Single, ByRef fWidth As Single, ByRef fHeight As Single)

        'left 20% top  20% width 60% height 60% of Pane
        fX = fLeftX + (fUseableWidth * 0.2)
        fY = fBottomY + (fUseableWidth * 0.2) - 1
        fWidth = fUseableWidth - (fUseableWidth * 0.2 * 2)
        fHeight = fUseableHeight - (fUseableHeight * 0.2 * 2)

    End Sub

    ''' <summary>
    ''' Draws a filled circle for long pattern directions in the long colour and for short ones in
    ''' the short colour, sized from the smaller cell side and centred horizontally. Any other
    ''' direction draws nothing.
    ''' </summary>
    Private Sub DrawPattern(ByVal nHierarchy As Integer, ByVal nColumn As Integer, ByVal lSortedRow As Integer, ByVal nAlign As IVTControls.enuAlignment, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal fColWidth As Single)
        Dim fX1 As Single
        Dim fY1 As Single
        Dim fX2 As Single
        Dim fY2 As Single
        Dim fD As Single

        Dim nLongSignalColor As Integer = goWorld.LongSignalColor   'Color for Circle
        Dim nShortSignalColor As Integer = goWorld.ShortSignalColor

        fD = TIIf(fWidth < fHeight, fWidth, fHeight)

        Dim nDirection As enuPatternDirection

        nDirection = CType(matData(nHierarchy, nColumn)(lSortedRow).lData, enuPatternDirection)

        CalculateSignalArea(fX, fY, fD, fD, fX1, fY1, fX2, fY2)

        ' Re-centres the circle horizontally using its computed diameter, overriding the x from
        ' CalculateSignalArea.
        fX1 = fX + (fWidth - fX2) / 2

        If (nDirection = enuPatternDirection.enuLongCurrent Or nDirection = enuPatternDirection.enuLongRecent Or nDirection = enuPatternDirection.enuLongDistant) Then
            moPicture.Ellipse(fX1, fY1, fX1 + fX2, fY1 + fY2, nLongSignalColor, nLongSignalColor, 0, 0, 0)

        ElseIf (nDirection = enuPatternDirection.enuShortCurrent Or nDirection = enuPatternDirection.enuShortRecent Or nDirection = enuPatternDirection.enuShortDistant) Then
            moPicture.Ellipse(fX1, fY1, fX1 + fX2, fY1 + fY2, nShortSignalColor, nShortSignalColor, 0, 0, 0)


        End If


    End Sub

    ''' <summary>
    ''' Converts a point into display row, record, hierarchy and column. The row is computed as
    ''' Fix((y - top) / rowHeight) - 1, so the first band is the header and gives -1. Scrolling then
    ''' adds the scrollbar value. For example, y = 45 below the top with 20-pixel rows gives row 1,
    ''' plus the scroll value. Rows past the end set bDeadArea and record -1, and header hits return
    ''' the negative row as the record.
    ''' </summary>
    Private Sub ConvertXYToRowCol(ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single, ByRef nHierarchy As Integer, ByRef nColumn As Integer, ByRef lRecordNumber As Integer, ByRef bDeadArea As Boolean, ByRef lRow As Integer)
        Dim nFoundColumn As Integer
        Dim fX3 As Single


        '#### Add Grid Top (Fixed Height) #################################################################
        lRow = Fix((fY - (mfY + fOriY)) / mnRowHeight) - 1
        '###################################################################################################

        If (lRow >= 0) Then
            '#### Add ScrollbarPosition ################################################################
            lRow = lRow + mvscPosition.Value
            '############################################################################################
            If lRow >= mlNumRows Then
                lRecordNumber = -1
                bDeadArea = True
            Else
                nHierarchy = matSortHierarchy(lRow)
                lRecordNumber = matSort(lRow)
            End If
        Else
            lRecordNumber = lRow

            If mbGroupView Then nHierarchy = 1
        End If

        ' Skips the scrolled-off visible columns, starting from the nColumn value passed in.
        ' Hidden columns are passed over without counting.
        Dim i As Integer = mhscPosition.Value

        Do While i > 0 And nColumn < mnNumColumns
            If (matColumns(nHierarchy, nColumn).bVisible) Then
                i = i - 1
            End If
            nColumn = nColumn + 1
        Loop

        nFoundColumn = -1
        fX3 = mfX + fOriX

        ' Scans visible columns from the grid's left edge. It returns as soon as x falls strictly
        ' inside a column, leaving nColumn on that column.
        Do While mnNumColumns > 0 And nColumn < mnNumColumns And fX3 < mfX + fOriX + mfGridWidth

            If (matColumns(nHierarchy, nColumn).bVisible) Then
                nFoundColumn = nColumn

                'Hit happens here
                If fX > fX3 And fX < fX3 + matColumns(nHierarchy, nColumn).fWidth Then
                    Exit Sub
                End If

                fX3 = fX3 + matColumns(nHierarchy, nColumn).fWidth

            End If

            nColumn = nColumn + 1
        Loop

        ' Without a hit, nColumn ends on the last visible column scanned, or -1 when no visible
        ' column was reached.
        nColumn = nFoundColumn

        If nFoundColumn = -1 Then
            'Didn't hit a column
            nFoundColumn = -1
        End If


    End Sub

    ''' <summary>
    ''' Factory for child controls by type. It creates the object, advises it of the client, applies
    ''' name, parent, style, geometry, caption, tooltip and font, and registers it with a frame
    ''' parent. Unknown types return Nothing before anything is created. Labels start with a white
    ''' background value and every other type with -1.
    ''' </summary>
    Public Function AddControl(ByVal sName As String, ByVal nType As IVTControls.enuControlTypes, ByVal oParent As IVTControls, ByVal nStyle As IVTControls.enuTextureID, ByVal sCaption As String, ByVal sToolTip As String, ByVal oFont As stdole.Font, ByVal oClient As IVTControlsClient, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As IVTControls
        Const sPROC As String = "AddControl"
        Dim sSource As String = String.Empty

        Dim oNewControl As IVTControls

        Try
            Select Case nType

                Case IVTControls.enuControlTypes.enuControlsButton
                    oNewControl = New CControlButton

                Case IVTControls.enuControlTypes.enuControlsToolTip
                    oNewControl = New CControlButton
                    oNewControl.Style = IVTControls.enuTextureID.enuTextureToolTip

                Case IVTControls.enuControlTypes.enuControlsLabel
                    oNewControl = New CControlLabel

                Case IVTControls.enuControlTypes.enuControlsHScrollbar
                    oNewControl = New CControlHScrollbar

                Case IVTControls.enuControlTypes.enuControlsVScrollbar
                    oNewControl = New CControlVScrollbar

                Case IVTControls.enuControlTypes.enuControlsOptionButton
                    oNewControl = New CControlOptionButton

                Case IVTControls.enuControlTypes.enuControlsCheckbox
                    oNewControl = New CControlCheckbox

                Case IVTControls.enuControlTypes.enuControlsComboBox
                    oNewControl = New CControlComboBox

                Case IVTControls.enuControlTypes.enuControlsFrame
                    oNewControl = New CControlFrame

                Case IVTControls.enuControlTypes.enuControlsStatusbar
                    oNewControl = New CControlStatusbar

                Case IVTControls.enuControlTypes.enuControlsGrid
                    oNewControl = New CControlGrid

                Case IVTControls.enuControlTypes.enuControlsClock
                    oNewControl = New CControlClock

                Case IVTControls.enuControlTypes.enuControlsDisplayColors
                    oNewControl = New CControlDisplayColors

                Case IVTControls.enuControlTypes.enuControlsWorldGrid
                    oNewControl = New CControlWorldGrid

                Case Else
                    AddControl = Nothing
                    Exit Function
            End Select

            ' The client must be attached before properties are set, in case the control reports
            ' to its client while being configured.
            oNewControl.Advise(oClient)

            With oNewControl
                .Name = sName
                .Parent = oParent
                .Style = nStyle
                .Visible = True
                .Enabled = True
                .Move(fX, fY, fWidth, fHeight)
                .Caption = sCaption
                .ToolTip = sToolTip

                If Not oFont Is Nothing Then .Font = oFont

                .BackColor = TIIf(nType = IVTControls.enuControlTypes.enuControlsLabel, &HFFFFFF, -1)
                .ForeColor = &HFF000000
            End With

            ' Only frame parents receive the child. For other parents, including this grid, the
            ' caller adds the control to its own collection, as InitializeControls does.
            If oParent Is Nothing Then

            ElseIf (oParent.ControlType = IVTControls.enuControlTypes.enuControlsFrame) Then
                CType(oParent, CControlFrame).AddControl(oNewControl)
            Else
            End If

            AddControl = oNewControl
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored destination column name. MouseDown resets it to empty on every press.
    ''' </summary>
    Public Sub GetDestColName(ByRef sDestColName As String)
        Const sPROC As String = "GetDestColName"
        Dim sSource As String = String.Empty

        Try
            sDestColName = msDestColName
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Moves a column to another position in every hierarchy. Moving right inserts before the
    ''' destination: from 3 to 6 shifts columns 4 and 5 left and places the moved column at 5.
    ''' Moving left shifts the columns in between right: from 6 to 3 moves 5, 4 and 3 one place each
    ''' and places the moved column at 3. The first three columns cannot be source or target.
    ''' </summary>
    Public Sub AdjustColsOrder(ByVal sFromColName As String, ByVal sToColName As String)
        Const sPROC As String = "AdjustColsOrder"
        Dim sSource As String = String.Empty

        Try
            Dim tTempData() As tData
            Dim tColumnInfo As tColumnInfo
            Dim nFromColIndex As Integer
            Dim nToColIndex As Integer
            Dim nHierarchy As Integer
            Dim i As Integer
            Dim lRow As Integer

            If sToColName = "" Then Exit Sub
            If StrComp(sFromColName, sToColName, vbTextCompare) = 0 Then Exit Sub

            ' Holds the moved column's record references while the others shift over its slot.
            ' Because tData is a class, the same objects are reinstated afterwards, not copies.
            ReDim tTempData(mlNumDataRows - 1)

            For nHierarchy = 0 To mnNumHierarchies - 1
                nFromColIndex = mcolColumnNames(nHierarchy)(sFromColName)  ' first column index to be moved
                nToColIndex = mcolColumnNames(nHierarchy)(sToColName) ' destination column index

                ' A protected column stops the move, with a message box unless the caption
                ' contains "FL2". Hierarchies processed earlier in the loop keep their changes.
                If (nFromColIndex < 3) Then
                    If Me.msCaption.IndexOf("FL2", System.StringComparison.CurrentCultureIgnoreCase) < 0 Then
                        MsgBox(TL(String.Format("The {0} column cannot be moved from the original position.", sFromColName)), vbInformation, TL("Can't Move Column"))
                    End If
                    Exit Sub
                End If

                If (nToColIndex < 3) Then
                    If Me.msCaption.IndexOf("FL2", System.StringComparison.CurrentCultureIgnoreCase) < 0 Then
                        MsgBox(TL(String.Format("The {0} column cannot be moved from the original position.", sToColName)), vbInformation, TL("Can't Move Column"))
                    End If
                    Exit Sub
                End If

                ' Both the metadata and the data of the moved column are saved before the shifting
                ' loop overwrites their slot.
                tColumnInfo = matColumns(nHierarchy, nFromColIndex) ' Save  block of data of the moved column
                For lRow = 0 To mlNumDataRows - 1                ' and save the data

                    tTempData(lRow) = matData(nHierarchy, nFromColIndex)(lRow)
                Next

                ' When moving right, the destination's index drops by one, since the moved
                ' column's removal shifts the destination left.
                If nFromColIndex < nToColIndex Then
                    nToColIndex = nToColIndex - 1 ' change the destination index if the moved column is back the destination column
                    For i = 1 To nToColIndex - nFromColIndex

                        AdjustColumnOrder(nHierarchy, matColumns(nHierarchy, nFromColIndex + i).sName, nFromColIndex + i, nFromColIndex + i - 1)
                    Next i
                Else ' Move all columns back by one position

                    For i = 1 To nFromColIndex - nToColIndex
                        AdjustColumnOrder(nHierarchy, matColumns(nHierarchy, nFromColIndex - i).sName, nFromColIndex - i, nFromColIndex - i + 1)
                    Next i

                End If

                ' The moved column's name map entry is updated last. The shifted columns were
                ' already remapped one by one in AdjustColumnOrder.
                mcolColumnNames(nHierarchy)(sFromColName) = nToColIndex  ' assign the moved column to the destination column index

                matColumns(nHierarchy, nToColIndex) = tColumnInfo  ' place the block of data to the destination column index

                'adjust signal column index
                If StrComp(sFromColName, "Setup", vbTextCompare) = 0 Then
                    mnSetupColIndex = nToColIndex
                End If

                If StrComp(sFromColName, "Signal", vbTextCompare) = 0 Then
                    mnSignalColIndex = nToColIndex
                End If

                ' The moved column's saved records are placed into the destination list slot by
                ' slot, so the list object there is kept.
                For lRow = 0 To mlNumDataRows - 1
                    matData(nHierarchy, nToColIndex)(lRow) = tTempData(lRow)
                Next lRow
            Next nHierarchy

            SetDirty("Adjusted Columns")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub


    ''' <summary>
    ''' Copies one column's metadata and record references from one index to another and updates its
    ''' name map entry. The signal and setup indices follow only for hierarchy 0 moves. Callers must
    ''' order the calls so that a source slot is read before it is overwritten.
    ''' </summary>
    Private Sub AdjustColumnOrder(ByVal nHierarchy As Integer, ByVal sColName As String, ByVal nFromColIndex As Integer, ByVal nToColIndex As Integer)
        mcolColumnNames(nHierarchy)(sColName) = nToColIndex      ' assign the Column index to the Column name
        Dim lRow As Integer

        If (nHierarchy = 0) Then
            If nFromColIndex = mnSignalColIndex Then
                mnSignalColIndex = nToColIndex
            End If
            If nFromColIndex = mnSetupColIndex Then
                mnSetupColIndex = nToColIndex
            End If
        End If

        matColumns(nHierarchy, nToColIndex) = matColumns(nHierarchy, nFromColIndex)
        For lRow = 0 To mlNumDataRows - 1

            matData(nHierarchy, nToColIndex)(lRow) = matData(nHierarchy, nFromColIndex)(lRow)
        Next lRow
    End Sub

    ''' <summary>
    ''' Only forces a redraw. The widths themselves are assumed to be already stored in the column
    ''' metadata.
    ''' </summary>
    Public Sub ColWidthChangedByUser()
        Const sPROC As String = "ColWidthChangedByUser"
        Dim sSource As String = String.Empty

        Try
            SetDirty("Column Width changed by user")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the first record whose "Symbol" column matches case-insensitively, then finds the
    ''' display row showing that record in the given hierarchy and bookmarks it with scrolling. A
    ''' matching record that no display row shows is passed over in favour of the next match, and
    ''' without any match nothing changes. A hierarchy lacking a "Symbol" column makes the lookup
    ''' throw.
    ''' </summary>
    Public Sub BringSymbolToView(ByVal sSymbol As String, ByVal nHierarchy As Integer)
        Const sPROC As String = "BringSymbolToView"
        Dim sSource As String = String.Empty

        Try
            Dim nCol As Integer
            Dim lRow As Integer
            Dim i As Integer

            nCol = mcolColumnNames(nHierarchy)("Symbol")

            For lRow = 0 To mlNumDataRows - 1

                If StrComp(matData(nHierarchy, nCol)(lRow).sData, sSymbol, vbTextCompare) = 0 Then
                    For i = 0 To mlNumRows - 1
                        If (matSort(i) = lRow AndAlso matSortHierarchy(i) = nHierarchy) Then
                            SetBookmarkByRow(i, True)
                            Exit Sub
                        End If
                    Next i
                End If

            Next lRow
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scroll changes alter which rows or columns are drawn, so the handlers for both bars only
    ''' mark the grid dirty.
    ''' </summary>
    Private Sub mhscPosition_Change(ByVal bMouseClick As Boolean) Handles mhscPosition.Change
        Const sPROC As String = "mhscPosition_Change"
        Dim sSource As String = String.Empty

        Try
            SetDirty("mhscPosition_Change")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub

    Private Sub mhscPosition_Scroll() Handles mhscPosition.Scroll
        Const sPROC As String = "mhscPosition_Scroll"
        Dim sSource As String = String.Empty

        Try
            SetDirty("mhscPosition_Scroll")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub

    Private Sub mvscPosition_Change(ByVal bMouseClick As Boolean) Handles mvscPosition.Change
        Const sPROC As String = "mvscPosition_Change"
        Dim sSource As String = String.Empty

        Try
            SetDirty("mvscPosition_Change")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub

    Private Sub mvscPosition_Scroll() Handles mvscPosition.Scroll
        Const sPROC As String = "mvscPosition_Scroll"
        Dim sSource As String = String.Empty

        Try
            SetDirty("mvscPosition_Scroll")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try
    End Sub

    ''' <summary>
    ''' A hidden grid clears its buffer. A visible one marks itself dirty when the parent origin
    ''' moves, updates the cell font size, draws the grid offset by its own position, then draws the
    ''' child scrollbars over it.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        Dim oControl As IVTControls

        If (Not mbVisible) Then
            moPicture.ClearBuffer(mlBuffer)
        Else

            If (fX <> p) Or (fY <> q) Then
                SetDirty("Parent position changed")
            End If

            p = fX
            q = fY
            moFontCells.Size = goGlobals.GridFontSize

            ' The row height follows the global grid font size. For example, size 9 gives 17-pixel
            ' rows, and every row, image and hit-test calculation uses this value.
            mnRowHeight = Convert.ToInt32(moFontCells.Size + 8)

            DrawGrid(fX + mfX, fY + mfY)

            For Each oControl In mcolControls

                CType(oControl, ZenveLor.IOTGraph).Draw(fX + mfX, fY + mfY, 0, 0, 0, 0)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Must run before any drawing: it creates the buffer DrawGrid paints into and the texture
    ''' DrawBitmap uses, creates the scrollbars, and then initializes them with the same picture.
    ''' </summary>
    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        Dim oControl As ZenveLor.IOTGraph
        moPicture = oPicture

        mlBuffer = moPicture.CreateBuffer(Me, ZenveLor.enuZOrder.enuZOrderMiddle, msName)

        mlTexture = moPicture.LoadTexture(gsTexturePath, 256, &HFFFF00FF)

        InitializeControls()


        For Each oControl In mcolControls
            oControl.Initialize(oPicture, Nothing, Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Destroys the buffer and drops the picture, then terminates the children, so Initialize must
    ''' run again before any drawing.
    ''' </summary>
    Friend Overrides Sub Terminate()
        Dim oControl As ZenveLor.IOTGraph
        mlTexture = 0

        moPicture.DestroyBuffer(mlBuffer)
        moPicture = Nothing

        For Each oControl In mcolControls
            oControl.Terminate()
        Next
    End Sub

    ''' <summary>
    ''' Claims clicks inside its bounds. Child scrollbars get the press first, and the hit-test runs
    ''' only if none handles it. A left press on a record with no modifier or Ctrl starts a record
    ''' drag. A plain left press on the header starts a column drag, but only when the control name
    ''' contains "FL" after its first character.
    ''' </summary>
    Friend Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        If (mbEnabled And mbVisible) Then
            Dim oControl As IVTControls
            Dim bHit As Boolean
            Dim nColumn As Integer
            Dim lRecord As Integer
            Dim nHierarchy As Integer
            Dim lRow As Integer
            Dim bDeadArea As Boolean

            bHit = (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight)

            ' A grid whose column array was never created claims every press, whether hit or not.
            If (matColumns Is Nothing) Then
                MouseDown = True

            ElseIf (bHit) Then

                mbMouseOver = True
                mbTooltip = False
                mdTooltipTime = Now

                moClient.HideToolTip(Me)

                ' The scrollbars sit inside the grid area, so they must handle the press before
                ' the grid hit-tests.
                For Each oControl In mcolControls

                    If CType(oControl, ZenveLor.IOTGraph).MouseDown(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0) Then

                        MouseDown = True
                        Exit Function
                    End If

                Next

                msDestColName = ""

                ConvertXYToRowCol(fX, fY, fOriX, fOriY, nHierarchy, nColumn, lRecord, bDeadArea, lRow)

                If Not bDeadArea And lRecord >= 0 And nButton = enuMouseButtons.enuLeftButton And (nShift = enuKeyMasks.enuNoMask OrElse nShift = enuKeyMasks.enuCtrlMask) Then

                    ' The drag reports the column name from hierarchy 0, whichever hierarchy the
                    ' record belongs to.
                    RaiseEvent DragDropStart(nHierarchy, matColumns(0, nColumn).sName, lRecord)

                ElseIf nButton = enuMouseButtons.enuLeftButton AndAlso nShift = enuKeyMasks.enuNoMask AndAlso lRecord < 0 Then

                    If (msName.IndexOf("FL") > 0) Then
                        msDraggedCol = matColumns(nHierarchy, nColumn).sName
                        RaiseEvent DragDropStart(nHierarchy, msDraggedCol, lRecord)
                    End If
                End If

                mbClicked = True
                SetDirty("IOTGraph_MouseDown")
                MouseDown = True
            End If
        End If
    End Function

    ''' <summary>
    ''' Stores the origin offsets for the public ConvertXYToRowCol, then forwards moves to the
    ''' scrollbars while the pointer is inside or the left button is held, so a scrollbar drag
    ''' continues outside the grid. Hovering with no button raises MouseOver, and a tooltip follows.
    ''' </summary>
    Friend Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        mfOriX = fOriX
        mfOriY = fOriY

        If (mbEnabled And mbVisible) Then
            Dim bHit As Boolean
            Dim oControl As IVTControls
            Dim nColumn As Integer
            Dim lRecord As Integer
            Dim nHierarchy As Integer
            Dim lRow As Integer
            Dim bDeadArea As Boolean

            bHit = (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight)

            ' Forwarding while the left button is held lets a scrollbar thumb drag keep tracking
            ' when the pointer leaves the grid.
            If (bHit Or nButton = enuMouseButtons.enuLeftButton) Then

                For Each oControl In mcolControls

                    If CType(oControl, ZenveLor.IOTGraph).MouseMove(nButton, nShift, fX, fY, fOriX + mfX, fOriY + mfY, 0, 0) Then

                        MouseMove = True

                        Exit Function

                    End If

                Next

            End If

            If (bHit And nButton = enuMouseButtons.enuNoButton) Then

                ConvertXYToRowCol(fX, fY, fOriX, fOriY, nHierarchy, nColumn, lRecord, bDeadArea, lRow)

                RaiseEvent MouseOver(nHierarchy, nColumn, lRecord, bDeadArea Or lRecord < 0, fX, fY)

            End If


            If (bHit) Then


                ' VB evaluates And before Or, so this is (no button, tooltip not yet shown and at
                ' least 3 seconds since the last reset) or a tooltip already showing. Once a
                ' tooltip is up, it follows every move until the pointer leaves.
                If nButton = enuMouseButtons.enuNoButton And Not mbTooltip And Now.Subtract(mdTooltipTime).TotalSeconds >= 3 Or mbTooltip Then

                    mbTooltip = True

                    If (nColumn < 0) Then
                        nColumn = 0
                    End If

                    ConvertXYToRowCol(fX, fY, fOriX, fOriY, nHierarchy, nColumn, lRecord, bDeadArea, lRow)


                    RaiseEvent UpdateTooltip(nHierarchy, nColumn, lRecord, bDeadArea Or lRecord < 0)


                    moClient.ShowToolTip(msToolTip, fX, fY)

                End If

                mbMouseOver = True
                MouseMove = True
                Exit Function
            End If
        End If

        ' Leaving the grid hides the tooltip and restarts the 3-second delay, once per exit.
        If mbMouseOver Then
            mbMouseOver = False
            mbTooltip = False
            mdTooltipTime = Now
            moClient.HideToolTip(Me)
        End If

    End Function

    ''' <summary>
    ''' The grid scrolls only through its child scrollbars. Wheel input inside the grid that neither
    ''' bar handles returns False so the parent can use it.
    ''' </summary>
    Friend Overrides Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        If (mbEnabled And mbVisible) Then
            Dim bHit As Boolean
            Dim oControl As IVTControls

            bHit = (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight)

            If (bHit) Then
                mbMouseOver = True
                mbTooltip = False
                mdTooltipTime = Now
                moClient.HideToolTip(Me)

                For Each oControl In mcolControls
                    If CType(oControl, ZenveLor.IOTGraph).MouseScroll(bScrollUp, nKey, fX, fY, fOriX + mfX, fOriY + mfY) Then
                        MouseScroll = True
                        Exit Function
                    End If

                Next

            End If
        End If
    End Function

    ''' <summary>
    ''' Children get the double-click first. Otherwise the click clears the pending-click state, and
    ''' a hit on a record raises DblClick with hierarchy 0's column name. Header and dead-area hits
    ''' raise nothing, but the double-click still counts as handled.
    ''' </summary>
    Friend Overrides Function DoubleClick(ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim nColumnIndex As Integer
        Dim lRecord As Integer
        Dim nHierarchy As Integer
        Dim lRow As Integer
        Dim bDeadArea As Boolean

        If (mbEnabled And mbVisible) Then
            If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And fY <= mfY + fOriY + mfHeight) Then


                Dim oControl As IVTControls

                For Each oControl In mcolControls
                    If CType(oControl, ZenveLor.IOTGraph).DblClick(fX, fY, fOriX + mfX, fOriY + mfY, 0, 0) Then
                        DoubleClick = True
                        Exit Function
                    End If
                Next

                mbClicked = False
                SetDirty("IOTGraph_DblClick")


                ConvertXYToRowCol(fX, fY, fOriX, fOriY, nHierarchy, nColumnIndex, lRecord, bDeadArea, lRow)


                If (bDeadArea) Then

                ElseIf (lRecord < 0) Then
                ElseIf (lRecord >= 0) Then
                    RaiseEvent DblClick(nHierarchy, matColumns(0, nColumnIndex).sName, lRecord)
                Else

                End If


                DoubleClick = True
            Else
            End If
        Else
        End If
    End Function

    ''' <summary>
    ''' Returns True if a click was pending here or any child needed a reset, and marks the grid
    ''' dirty for the first case. A tooltip is hidden only when the pointer is no longer over the
    ''' grid.
    ''' </summary>
    Friend Overrides Function Reset() As Boolean
        Dim oControl As IVTControls

        If (mbClicked) Then
            Reset = True
            SetDirty("IVTControls_Reset")
        End If

        mbClicked = False

        If mbTooltip And Not mbMouseOver Then
            mbTooltip = False
            mdTooltipTime = Now
            moClient.HideToolTip(Me)
        End If

        For Each oControl In mcolControls
            If oControl.Reset() Then Reset = True
        Next
    End Function

    ''' <summary>
    ''' Called when a selection happens elsewhere: any existing bookmark is dropped and the grid
    ''' redrawn. A call from the grid itself is ignored so its own selection survives.
    ''' </summary>
    Friend Overrides Sub ResetSelection(ByVal oSource As IVTControls)
        If (oSource Is Me) Then Exit Sub

        If (mlBookmarkRow <> -1 Or mlBookmarkRec <> -1 Or mnBookmarkHierarchy <> -1) Then
            SetDirty("ResetSelection")

            mlBookmarkRow = -1
            mlBookmarkRec = -1
            mnBookmarkHierarchy = -1
        End If
    End Sub

    Friend Overrides Sub ClearOptionGroup(ByVal oControlClicked As IVTControls)
        Dim oControl As IVTControls

        For Each oControl In mcolControls
            oControl.ClearOptionGroup(oControlClicked)
        Next
    End Sub


    ''' <summary>
    ''' One record's values for one column. Only the fields matching the column type are used, and
    ''' several types share fields, such as lData for Long, tick counts, signals and patterns. As a
    ''' class it is shared by reference between matData and any temporary arrays.
    ''' </summary>
    Private Class tData
        Public bData As Boolean
        Public lData As Integer
        Public fData As Single
        Public dblData As Double
        Public dData As Date
        Public sData As String
        Public lBackgroundColor As Integer
        Public lTextColor As Integer
        Public tLeadingIndi As tLeadingIndicatorData
        Public tColSetup As tSetupData
        Public fImageWidth As Single
        Public nImageHeight As Short
        Public lImageColor As Integer
        Public fTU1, fTV1, fTU2, fTV2 As Single
        Public fOffsetX, fOffsetY As Single
    End Class


    Private Sub IVTControls_Blink(ByVal bActive As Boolean) Implements IVTControls.Blink
        Dim oControl As IVTControls

        For Each oControl In mcolControls
            oControl.Blink(bActive)
        Next
    End Sub

    ''' <summary>
    ''' Reports the grid's own dirty state first. Otherwise it reports the first visible dirty
    ''' child, with the child's name prefixed by the grid's name.
    ''' </summary>
    Private Function IVTControls_Dirty(ByRef sName As String) As Boolean Implements IVTControls.Dirty
        Dim oControl As IVTControls

        If (mbDirty) Then
            sName = msName
            IVTControls_Dirty = True
            Exit Function
        End If

        For Each oControl In mcolControls
            If (oControl.Visible) AndAlso (oControl.Dirty(sName)) Then
                sName = msName & ": " & sName
                IVTControls_Dirty = True
                Exit Function
            End If
        Next oControl
    End Function


    ''' <summary>
    ''' Coordinates are truncated toward zero before comparing, so sub-pixel moves that truncate to
    ''' the same values, such as 10.2 and 10.7, do not trigger a resize or redraw.
    ''' </summary>
    Private Sub IVTControls_Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IVTControls.Move
        fX = Fix(fX)
        fY = Fix(fY)
        fWidth = Fix(fWidth)
        fHeight = Fix(fHeight)


        If (mfX <> fX) OrElse (mfY <> fY) OrElse (mfWidth <> fWidth) OrElse (mfHeight <> fHeight) Then
            mfX = fX
            mfY = fY
            mfWidth = fWidth
            mfHeight = fHeight

            SetDirty("IVTControls_Move")

            Resize()
        End If

    End Sub
End Class
