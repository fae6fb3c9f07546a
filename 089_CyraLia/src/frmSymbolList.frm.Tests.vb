Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports System.Drawing
Imports System.Reflection.Emit
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports VTPatternEngine110
Imports VTUIControls110
Imports VTEditor110
Imports VTProcess110
Imports VTGraphs110
Imports VTIndicators110
Imports VTVBA110

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form

#Region " Member Variables for Test Purposes "

    ''' <summary>
    ''' Runs the removal checks after the add checks on the same open form. The counters are ByRef
    ''' and only ever increased, so one pair can total several runs. With bErrorOnFailure set, the
    ''' first failure raises and ends the rest of the run.
    ''' </summary>
    Public Sub Test(ByVal bCloseForm As Boolean, ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

        Dim strErr As String = String.Empty

        Try

            Show()
            cmbDataSource.Text = "Dalriza"

            TestAddSymbolsGroups(bErrorOnFailure, lNumTests, lNumFailed)
            TestRemoveSymbolsGroups(bErrorOnFailure, lNumTests, lNumFailed)

            If bCloseForm Then
                ' Clears the dirty flag before closing, so the profile edits the tests made are
                ' not left marked as changed.
                mbDirty = False
                Me.Close()
            End If

        Catch ex As System.Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strErr)
            ' FilterNativeException runs as the filter, before the stack unwinds, so
            ' GetExceptionPointers still sees the raised exception and strErr is filled in time
            ' for this log call. Exceptions the filter rejects are not caught here.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + strErr, False)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Each case adds one to lNumTests, but the indentation loops can add one failure per wrong
    ''' row. So lNumFailed can exceed lNumTests.
    ''' </summary>
    Private Sub TestDragDrop(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim strFirstItem As String
        Dim strLastItem As String

        ' Simulate dragging and dropping at the first group, JNJ, UFPI, etc.
        ' Also group headers with and without a selection in the profile

        ' Select the sample dataset
        ' Load profile (so that cmbList.Text is applied)
        cmbList.Text = "Dalriza300"
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")

        strFirstItem = otlProfile.List(0)
        ' strLastItem holds row 1, the first symbol under the first group. Later checks expect it
        ' to move down as rows are inserted above it.
        strLastItem = otlProfile.List(1)

        ' Set the global moOutline holder with the source data
        moOutline = otlSource


        ' Try dragging with nothing selected in the profile
        lNumTests = lNumTests + 1

        ' Set list index to -1
        otlProfile.ListIndex = -1

        ' Find this symbol in the datalist
        FindSymbol(otlSource, "ALK", "")

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position...should be the second item
        If otlProfile.List(0) <> strFirstItem Or _
            otlProfile.List(1) <> "ALK" Or _
            otlProfile.List(2) <> strLastItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1) <> 2 Or _
            otlProfile.Indent(2) <> 2 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Try dragging with the first profile item selected
        lNumTests = lNumTests + 1

        ' Set list index to first profile item
        otlProfile.ListIndex = 0

        ' Find this symbol in the datalist
        FindSymbol(otlSource, "JNJ", "")

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position...should be before ALK, which is a different group
        If otlProfile.List(0) <> strFirstItem Or _
            otlProfile.List(1) <> "JNJ" Or _
            otlProfile.List(2) <> "ALK" Or _
            otlProfile.List(3) <> strLastItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1) <> 2 Or _
            otlProfile.Indent(2) <> 2 Or _
            otlProfile.Indent(3) <> 2 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Try dragging with the second profile item selected
        '->add the item
        lNumTests = lNumTests + 1

        ' Set list index to the second profile item
        otlProfile.ListIndex = 1

        ' Find this symbol in the datalist
        FindSymbol(otlSource, "UFPI", "")

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position...should be before ALK, which is a different group
        If otlProfile.List(0) <> strFirstItem Or _
            otlProfile.List(1) <> "JNJ" Or _
            otlProfile.List(2) <> "UFPI" Or _
            otlProfile.List(3) <> "ALK" Or _
            otlProfile.List(4) <> strLastItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1) <> 2 Or _
            otlProfile.Indent(2) <> 2 Or _
            otlProfile.Indent(3) <> 2 Or _
            otlProfile.Indent(4) <> 2 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Now drag a group header with nothing selected in the profile
        lNumTests = lNumTests + 1

        ' Reload profile
        ' Then set the country and the dataset
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")
        cmbCountry.Text = "United States"
        cmbList.Text = "Dalriza300"

        ' Reset the profile indexes
        otlProfile.ListIndex = -1

        ' Find proflie point & datalist drag-to point
        FindSymbol(otlSource, "Aluminum", "")

        ' In source outline, find the immediate children and next point
        i = 0
        ' i counts the symbols (indent 2) under the first profile group. The reloads below use the
        ' same file, so later cases reuse i.
        Do While otlProfile.Indent(0 + i + 1) = 2
            i = i + 1
        Loop
        j = 0
        ' j counts the children of the picked source group. Example: i = 3 and j = 2 give Aluminum
        ' at row 0, its children at rows 1-2, the old first group at row 3 (1 + j), its symbols at
        ' rows 4-6 and the next group at row 7 (2 + i + j).
        Do While otlSource.Indent(otlSource.ListIndex + j + 1) = 2
            j = j + 1
        Loop

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position
        If otlProfile.List(0) <> "Aluminum" Or _
            otlProfile.List(1 + j) <> strFirstItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1 + j) <> 1 Or _
            otlProfile.Indent(2 + i + j) <> 1 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Check all children are properly indented
        For k = 0 To i + j + 2
            ' Only the dropped header, the old first header and the following header sit at indent
            ' 1. Every row between them must be at indent 2.
            If k = 0 Or k = j + 1 Or k = i + j + 2 Then
                If otlProfile.Indent(k) <> 1 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            Else
                If otlProfile.Indent(k) <> 2 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            End If
        Next k


        'Try dragging as a group header with another group circled
        '->drops immediately after the *circled* group
        lNumTests = lNumTests + 1

        ' Reload profile
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")

        ' Reset the profile indexes
        otlProfile.ListIndex = 0

        ' Find proflie point & datalist drag-to point
        FindSymbol(otlSource, "Aluminum", "")

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position
        If otlProfile.List(0) <> strFirstItem Or _
            otlProfile.List(1 + i) <> "Aluminum" Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1 + i) <> 1 Or _
            otlProfile.Indent(2 + i + j) <> 1 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Check all children are properly indented
        For k = 0 To i + j + 2
            ' With the first group selected, the header lands after that group's i symbols. So
            ' Aluminum is at row 1 + i, not row 0.
            If k = 0 Or k = i + 1 Or k = i + j + 2 Then
                If otlProfile.Indent(k) <> 1 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            Else
                If otlProfile.Indent(k) <> 2 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            End If
        Next k

        'Try dragging as a group header with a symbol of another group circled
        '->drops immediately after the group of the *circled* symbol
        lNumTests = lNumTests + 1

        ' Reload profile
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")

        ' Reset the profile indexes
        otlProfile.ListIndex = 1

        ' Find proflie point & datalist drag-to point
        FindSymbol(otlSource, "Aluminum", "")

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position
        If otlProfile.List(0) <> strFirstItem Or _
            otlProfile.List(1 + i) <> "Aluminum" Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1 + i) <> 1 Or _
            otlProfile.Indent(2 + i + j) <> 1 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Check all children are properly indented
        For k = 0 To i + j + 2
            If k = 0 Or k = i + 1 Or k = i + j + 2 Then
                If otlProfile.Indent(k) <> 1 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            Else
                If otlProfile.Indent(k) <> 2 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            End If
        Next k


        'Try dragging the last group header of the datalist with nothing circled
        lNumTests = lNumTests + 1

        ' Reload profile
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")

        ' Reset the profile indexes
        otlProfile.ListIndex = -1

        ' Find proflie point & datalist drag-to point
        FindSymbol(otlSource, "Water Utilities", "")
        ' The last group's children run to the end of the source list. Example: ListCount 500 and
        ' ListIndex 495 give j = 4.
        j = otlSource.ListCount - otlSource.ListIndex - 1

        ' Simulate drag/drop
        AddDragDropItem()

        ' Check its position
        If otlProfile.List(0) <> "Water Utilities" Or _
            otlProfile.List(1 + j) <> strFirstItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1 + j) <> 1 Or _
            otlProfile.Indent(2 + i + j) <> 1 Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Check all children are properly indented
        For k = 0 To i + j + 2
            If k = 0 Or k = j + 1 Or k = i + j + 2 Then
                If otlProfile.Indent(k) <> 1 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            Else
                If otlProfile.Indent(k) <> 2 Then
                    lNumFailed = lNumFailed + 1
                    If bErrorOnFailure Then Err.Raise(-1)
                End If
            End If
        Next k

    End Sub

    ''' <summary>
    ''' Removal runs on the profile itself, with moOutline pointing at otlProfile. The first three
    ''' cases share one loaded profile, so each expected result depends on the removals before it.
    ''' </summary>
    Private Sub TestRemoveSymbolsGroups(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)

        ' Remove symbol or group by dragging it above 0

        ' Load profile
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")

        Dim i As Short
        Dim j As Short
        Dim strFirstItem As String
        Dim strSecondItem As String
        Dim strLastItem As String

        strFirstItem = otlProfile.List(0)
        strSecondItem = otlProfile.List(1)
        strLastItem = otlProfile.List(2)

        ' Try to remove the second item in the profile...make sure the end of the list has moved up
        moOutline = otlProfile
        lNumTests = lNumTests + 1

        ' Remove second list item in profile
        j = otlProfile.ListCount
        otlProfile.ListIndex = 1
        RemoveDragDropItem()

        ' Should be one less item in the total list
        If otlProfile.List(0) <> strFirstItem Or _
            otlProfile.List(1) <> strLastItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1) <> 2 Or _
            otlProfile.ListCount + 1 <> j Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Try again...remove last list item in profile
        lNumTests = lNumTests + 1

        ' Remove last item in profile
        j = otlProfile.ListCount
        otlProfile.ListIndex = otlProfile.ListCount - 1
        ' The next-to-last row is read before removal, because it must become the last row
        ' afterwards.
        strSecondItem = otlProfile.List(otlProfile.ListCount - 2)
        RemoveDragDropItem()

        ' Should be one less item in the total list
        If otlProfile.List(otlProfile.ListCount - 1) <> strSecondItem Or _
            otlProfile.Indent(0) <> 1 Or _
            otlProfile.Indent(1) <> 2 Or _
            otlProfile.ListCount + 1 <> j Then

            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Try again...remvove first list item
        lNumTests = lNumTests + 1

        ' Remove first item in profile
        j = otlProfile.ListCount
        otlProfile.ListIndex = 0
        RemoveDragDropItem()

        ' Removing row 0, a group header, is expected to drop 6 rows rather than 1. This count is
        ' tied to the contents of dow30.vtp after the two earlier removals.
        If otlProfile.ListCount + 6 <> j Then
            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

        ' Try again...remove last group in profile
        lNumTests = lNumTests + 1
        ' Reloads so the last-group case starts from the full profile, not the trimmed one.
        Initialize(modAppUtils.AppPath & "\Profiles\dow30.vtp")

        ' Get the last group index
        i = otlProfile.ListCount - 1
        ' Walks back over indent-2 symbols to the last header. Example: 40 rows with the last
        ' header at row 35 gives i = 35.
        Do While otlProfile.Indent(i) = 2
            i = i - 1
        Loop

        ' Remove last group in profile
        otlProfile.ListIndex = i
        RemoveDragDropItem()

        ' Removing the last group must take all its symbols too, leaving exactly rows 0 to i - 1.
        If otlProfile.ListCount <> i Then
            lNumFailed = lNumFailed + 1
            If bErrorOnFailure Then Err.Raise(-1)
        End If

    End Sub

End Class
