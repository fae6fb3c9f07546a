' Hosts the main window's panel and toolbar event handlers, plus persistence of the nine docked
' toolbars' layout. MainPanel move, resize and paint events are passed on to goConverted, but only
' while goGlobals exists and its gbExit flag is not set. Each toolbar's resize handler hides that
' toolbar's caption label while it is stacked vertically. LoadToolbarSettings reads each toolbar's
' side and coordinates from an ini object and docks it into one of the four ToolStripContainer
' panels. SaveToolbarSettings writes back the same section and key names, and the two GetNext
' helpers give default positions to toolbars that have no saved coordinates.
Option Strict Off
Option Explicit On

Imports ZenveLor.modVTGlobals
Imports ZenveLor.modVTGlobals.tagGlobals
Imports ZenveLor.modOTConstants
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modVTTwips
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports Microsoft.Win32
Imports VelnoMex

Partial Public Class mdiMain
    Inherits IxvoNix.frmDirectX
    Implements ZenveLor.INSMouseForm
    Implements ZenveLor.IVTMDIMainUI
    Implements ZenveLor.IVTEXE
    Implements ZenveLor.IWindowInfo

    Private Sub MainPanel_Move(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainPanel.Move
        ' FilterNativeException fills sBadData with native exception details, which the catch
        ' block appends to the logged stack; any exception the filter rejects leaves this handler
        ' unlogged.
        Dim sBadData As String = ""

        Try
            If (Not goConverted Is Nothing) AndAlso (Not goGlobals Is Nothing) Then
                ' Forwards the panel's window ID so goConverted can track this window's move; the
                ' call is skipped once shutdown has set gbExit.
                If Not goGlobals.gbExit Then goConverted.FormMove(mnWindowID)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub MainPanel_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles MainPanel.Paint
        Dim sBadData As String = ""

        Try
            ' mbClosed blocks presenting DirectX output for a form that has already closed, even
            ' if the globals are still alive.
            If Not mbClosed Then
                If (Not goConverted Is Nothing) AndAlso (Not goGlobals Is Nothing) Then
                    If Not goGlobals.gbExit Then goConverted.PresentDirectX()
                End If
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub MainPanel_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainPanel.Resize
        Dim sBadData As String = ""

        Try
            ' Same guard as the move handler, so no resize reaches goConverted before the globals
            ' exist or after gbExit is set.
            If (Not goConverted Is Nothing) AndAlso (Not goGlobals Is Nothing) Then
                If Not goGlobals.gbExit Then goConverted.FormResize(mnWindowID)
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarTradeView_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarTradeView.Resize
        Dim sBadData As String = ""

        Try
            ' The label shows only for horizontal layouts; a vertically stacked strip, as in a
            ' left or right panel, gets too narrow for its caption.
            ToolStripTradeViewLabel.Visible = ToolBarTradeView.LayoutStyle <> ToolStripLayoutStyle.VerticalStackWithOverflow
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarTradeThrotle_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarTradeThrottle.Resize
        Dim sBadData As String = ""

        Try
            ToolStripTradeThrottleLabel.Visible = ToolBarTradeThrottle.LayoutStyle <> ToolStripLayoutStyle.VerticalStackWithOverflow
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarPrivoTra_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarPrivoTra.Resize
        Dim sBadData As String = ""

        Try
            ToolStripPrivoTraLabel.Visible = ToolBarPrivoTra.LayoutStyle <> ToolStripLayoutStyle.VerticalStackWithOverflow
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarAllSessions_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarAllSessions.Resize
        Dim sBadData As String = ""

        Try
            ToolStripAllSessionsLabel.Visible = ToolBarAllSessions.LayoutStyle <> ToolStripLayoutStyle.VerticalStackWithOverflow
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarDynamicProfit_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarDynamicProfit.Resize
        Dim sBadData As String = ""

        Try
            ' Same rule as the other label handlers, written as an explicit If/Else.
            If ToolBarDynamicProfit.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow Then
                ToolStripDynamicProfitLabel.Visible = False
            Else
                ToolStripDynamicProfitLabel.Visible = True
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarFulcrum_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarFulcrum.Resize
        Dim sBadData As String = ""

        Try
            If ToolBarFulcrum.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow Then
                ToolStripFulcrumLabel.Visible = False
            Else
                ToolStripFulcrumLabel.Visible = True
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarChartOptions_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarChartOptions.Resize
        Dim sBadData As String = ""

        Try
            If ToolBarChartOptions.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow Then
                ToolStripChartOptionsLabel.Visible = False
            Else
                ToolStripChartOptionsLabel.Visible = True
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    Private Sub ToolBarOptionFinder_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolBarOptionFinder.Resize
        Dim sBadData As String = ""

        Try
            If ToolBarOptionFinder.LayoutStyle = ToolStripLayoutStyle.VerticalStackWithOverflow Then
                ToolStripOptionFinderLabel.Visible = False
            Else
                ToolStripOptionFinderLabel.Visible = True
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sBadData)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sBadData, True)
        End Try
    End Sub

    ''' <summary>
    ''' bInitialLoad chooses the default visibility: true uses the bVisibles table, where only
    ''' ToolBarTradeView starts hidden; false uses each toolbar's current Visible value. The three
    ''' arrays are parallel, so a toolbar, its menu item and its default must share an index.
    ''' </summary>
    Private Sub LoadToolbarSettings(ByVal bInitialLoad As Boolean, ByVal oIni As CIni)
        ' Each SortedDictionary is keyed by a saved coordinate, so its Values come back in
        ' on-screen order. Toolbars are then positioned and parented in that order within their
        ' panel.
        Dim dicToolstripsTopLeft As New SortedDictionary(Of Integer, ToolStrip)()
        Dim dicToolstripsBottomLeft As New SortedDictionary(Of Integer, ToolStrip)()
        Dim dicToolstripsTopRight As New SortedDictionary(Of Integer, ToolStrip)()
        Dim dicToolstripsBottomRight As New SortedDictionary(Of Integer, ToolStrip)()

        Dim tsToolbars() As ToolStrip = New ToolStrip() {ToolBarChartOptions, ToolBarAllSessions, ToolBarDrawings, ToolBarTradeThrottle, ToolBarOptionFinder, ToolBarDynamicProfit, ToolBarFulcrum, ToolBarTradeView, ToolBarPrivoTra}
        Dim stripMenuItems() As ToolStripMenuItem = New ToolStripMenuItem() {ChartOptionsToolStripMenuItem, AllSessionsToolStripMenuItem, DrawingsToolStripMenuItem, TradeThrotleToolStripMenuItem, OptionFinderToolStripMenuItem, DynamicProfitToolStripMenuItem, FulcrumToolStripMenuItem, TradeViewToolStripMenuItem, PrivoTraToolStripMenuItem}
        Dim bVisibles() As Boolean = New Boolean() {True, True, True, True, True, True, True, False, True}

        ' These lists gather the toolbars already positioned in a panel during the second pass, so
        ' GetNext helpers can place any toolbar that lacks saved coordinates after them.
        Dim listToolstripsTopLeft As New List(Of ToolStrip)()
        Dim listToolstripsBottomLeft As New List(Of ToolStrip)()
        Dim listToolstripsTopRight As New List(Of ToolStrip)()
        Dim listToolstripsBottomRight As New List(Of ToolStrip)()
        Dim oUtil As New CUtility()
        Dim bVisible As Boolean
        ' A global Visible of False hides all four panels and returns early; the toolbars then
        ' keep their current parents and visibility.
        bVisible = oIni.LoadData("Toolbars", "Visible", True)
        ToolStripContainer.LeftToolStripPanelVisible = bVisible
        ToolStripContainer.TopToolStripPanelVisible = bVisible
        ToolStripContainer.RightToolStripPanelVisible = bVisible
        ToolStripContainer.BottomToolStripPanelVisible = bVisible
        If Not bVisible Then
            Exit Sub
        End If

        If Not bInitialLoad Then
            ' On a reload, current visibility becomes the fallback for toolbars with no Visible
            ' key, so the ini only overrides what it explicitly stores.
            For i As Integer = 0 To tsToolbars.Length - 1
                bVisibles(i) = tsToolbars(i).Visible
            Next
        End If

        'First we need to detach all to set the new parent and avoid problems with StripToolContainer Order
        For Each toolbar As ToolStrip In tsToolbars
            toolbar.Parent = Nothing
        Next

        Dim sSide As String
        For i As Integer = 0 To tsToolbars.Length - 1
            With tsToolbars(i)
                ' The menu item's check mark is kept in line with the visibility read here,
                ' passing bVisibles(i) as the default value.
                bVisible = oIni.LoadData(.Name, "Visible", bVisibles(i))
                stripMenuItems(i).Checked = bVisible
                If bVisible Then
                    sSide = oIni.LoadData(.Name, "Side", "Top")

                    ' Only the first letter of the Side value is tested, case-insensitively, so
                    ' "Top", "top" and "T" all dock at the top. The Side value must not be empty
                    ' for sSide(0) to be read.
                    Select Case Char.ToUpper(sSide(0))
                        Case "T"c
                            ' The default key is the right edge plus 3 of the widest-reaching
                            ' toolbar already in this dictionary. For example, one toolbar at Left
                            ' 0 with Width 120 gives 123.
                            Dim x As Integer = oIni.LoadData(.Name, "LeftTopTB", GetNextLeftPos(dicToolstripsTopLeft.Values.ToList()))
                            ' Keys must be unique, so a clashing coordinate is bumped by one. Two
                            ' toolbars both saved at LeftTopTB 0 get keys 0 and 1, and the second
                            ' sorts after the first.
                            While dicToolstripsTopLeft.ContainsKey(x)
                                x += 1
                            End While
                            dicToolstripsTopLeft.Add(x, tsToolbars(i))
                        Case "B"c
                            Dim x As Integer = oIni.LoadData(.Name, "LeftBottomTB", GetNextLeftPos(dicToolstripsBottomLeft.Values.ToList()))
                            While dicToolstripsBottomLeft.ContainsKey(x)
                                x += 1
                            End While
                            dicToolstripsBottomLeft.Add(x, tsToolbars(i))
                        Case "R"c
                            ' Right-side toolbars are sorted by their vertical position, read from
                            ' the TopRigthTB key that SaveToolbarSettings writes for the right
                            ' panel.
                            Dim y As Integer = oIni.LoadData(.Name, "TopRigthTB", GetNextTopPos(dicToolstripsTopRight.Values.ToList()))
                            While dicToolstripsTopRight.ContainsKey(y)
                                y += 1
                            End While
                            dicToolstripsTopRight.Add(y, tsToolbars(i))
                        Case "L"c
                            ' Left-side toolbars are collected in dicToolstripsBottomRight and
                            ' docked into LeftToolStripPanel further down; they are ordered by the
                            ' TopLeftTB key.
                            Dim y As Integer = oIni.LoadData(.Name, "TopLeftTB", GetNextTopPos(dicToolstripsBottomRight.Values.ToList()))
                            While dicToolstripsBottomRight.ContainsKey(y)
                                y += 1
                            End While
                            dicToolstripsBottomRight.Add(y, tsToolbars(i))
                        Case Else
                            ' A toolbar with an unrecognised side only gets logged. It joins no
                            ' dictionary, so it stays detached from any panel while its menu item
                            ' stays checked.
                            ZenveLor.modOTError.Log(.Name & ": Invalid side value - " & sSide)
                    End Select
                Else
                    ' Hidden toolbars were detached above and stay without a parent.
                    tsToolbars(i).Visible = False
                End If
            End With
        Next

        Dim y1 As Integer = 0

        If Not dicToolstripsTopLeft.Count = 0 Then
            For Each ToolBar As ToolStrip In dicToolstripsTopLeft.Values
                ' Coordinates are read again here; the earlier read only set the order. A toolbar
                ' with no saved Left goes just past the ones already placed in this loop, and a
                ' missing TopTopTB defaults to row 0.
                Dim x As Integer = oIni.LoadData(ToolBar.Name, "LeftTopTB", GetNextLeftPos(listToolstripsTopLeft))
                y1 = oIni.LoadData(ToolBar.Name, "TopTopTB", 0)
                ToolBar.Left = x
                ToolBar.Top = y1
                listToolstripsTopLeft.Add(ToolBar)
            Next
            ' Parenting happens only after every toolbar in this panel has its Left and Top, and
            ' in sorted order, so each one is added to the panel at its final coordinates.
            For Each ToolBar As ToolStrip In dicToolstripsTopLeft.Values
                ToolBar.Parent = Me.ToolStripContainer.TopToolStripPanel
                ToolBar.Visible = True
            Next


        End If
        If Not dicToolstripsBottomLeft.Count = 0 Then
            For Each ToolBar As ToolStrip In dicToolstripsBottomLeft.Values
                ' Same two passes as the top panel, using the bottom panel's LeftBottomTB and
                ' TopBottomTB keys.
                Dim x1 As Integer = oIni.LoadData(ToolBar.Name, "LeftBottomTB", GetNextLeftPos(listToolstripsBottomLeft))
                Dim y As Integer = oIni.LoadData(ToolBar.Name, "TopBottomTB", 0)
                ToolBar.Left = x1
                ToolBar.Top = y
                listToolstripsBottomLeft.Add(ToolBar)
            Next
            For Each toolbar As ToolStrip In dicToolstripsBottomLeft.Values
                toolbar.Parent = Me.ToolStripContainer.BottomToolStripPanel
                toolbar.Visible = True
            Next
        End If
        If Not dicToolstripsTopRight.Count = 0 Then
            For Each toolBar As ToolStrip In dicToolstripsTopRight.Values
                ' Vertical panels swap the roles: Top is the stacking axis, so Top gets the
                ' computed default and Left defaults to 0.
                Dim y As Integer = oIni.LoadData(toolBar.Name, "TopRigthTB", GetNextTopPos(listToolstripsTopRight))
                Dim x As Integer = oIni.LoadData(toolBar.Name, "LeftRightTB", 0)
                toolBar.Top = y
                toolBar.Left = x
                listToolstripsTopRight.Add(toolBar)
            Next
            For Each toolbar As ToolStrip In dicToolstripsTopRight.Values
                toolbar.Parent = Me.ToolStripContainer.RightToolStripPanel
                toolbar.Visible = True
            Next
        End If

        ' Despite its name, dicToolstripsBottomRight holds the toolbars whose side starts with
        ' "L", so they are docked into LeftToolStripPanel.
        If Not dicToolstripsBottomRight.Count = 0 Then
            For Each toolBar As ToolStrip In dicToolstripsBottomRight.Values
                Dim y As Integer = oIni.LoadData(toolBar.Name, "TopLeftTB", GetNextTopPos(listToolstripsBottomRight))
                Dim x As Integer = oIni.LoadData(toolBar.Name, "LeftLeftTB", 0)
                toolBar.Top = y
                toolBar.Left = x
                listToolstripsBottomRight.Add(toolBar)
            Next
            For Each toolbar As ToolStrip In dicToolstripsBottomRight.Values
                toolbar.Parent = Me.ToolStripContainer.LeftToolStripPanel
                toolbar.Visible = True
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes through goGlobals.goIni, not an ini passed in, using the same sections and keys
    ''' LoadToolbarSettings reads. The side names it writes start with T, R, L or B, matching Load's
    ''' Select Case.
    ''' </summary>
    Private Sub SaveToolbarSettings()
        Dim sSide As String

        ' When all four panels are hidden, as Load leaves them after a global Visible of False,
        ' nothing is written and the stored per-toolbar layout is left as it was.
        If Not (ToolStripContainer.LeftToolStripPanelVisible OrElse _
            ToolStripContainer.TopToolStripPanelVisible OrElse _
            ToolStripContainer.RightToolStripPanelVisible OrElse _
            ToolStripContainer.BottomToolStripPanelVisible) Then

            Exit Sub

        End If
        Dim tsToolbars() As ToolStrip = New ToolStrip() {ToolBarChartOptions, ToolBarAllSessions, ToolBarDrawings, ToolBarTradeThrottle, ToolBarOptionFinder, ToolBarDynamicProfit, ToolBarFulcrum, ToolBarTradeView, ToolBarPrivoTra}
        For Each toolbar As ToolStrip In tsToolbars
            ' Visibility is saved for every toolbar, but positions only for visible ones, so a
            ' hidden toolbar keeps its last stored coordinates.
            goGlobals.goIni.SaveData(toolbar.Name, "Visible", toolbar.Visible)
            If Not toolbar.Visible Then Continue For

            ' Reference comparison against each panel finds where the user docked the toolbar;
            ' Left and Top are relative to that panel.
            If toolbar.Parent Is Me.ToolStripContainer.TopToolStripPanel Then
                sSide = "Top"
                goGlobals.goIni.SaveData(toolbar.Name, "LeftTopTB", toolbar.Left)
                goGlobals.goIni.SaveData(toolbar.Name, "TopTopTB", toolbar.Top)
            ElseIf toolbar.Parent Is Me.ToolStripContainer.RightToolStripPanel Then
                sSide = "Right"
                goGlobals.goIni.SaveData(toolbar.Name, "LeftRightTB", toolbar.Left)
                goGlobals.goIni.SaveData(toolbar.Name, "TopRigthTB", toolbar.Top)
            ElseIf toolbar.Parent Is Me.ToolStripContainer.LeftToolStripPanel Then
                sSide = "Left"
                goGlobals.goIni.SaveData(toolbar.Name, "LeftLeftTB", toolbar.Left)
                goGlobals.goIni.SaveData(toolbar.Name, "TopLeftTB", toolbar.Top)
            ElseIf toolbar.Parent Is Me.ToolStripContainer.BottomToolStripPanel Then
                sSide = "Bottom"
                goGlobals.goIni.SaveData(toolbar.Name, "LeftBottomTB", toolbar.Left)
                goGlobals.goIni.SaveData(toolbar.Name, "TopBottomTB", toolbar.Top)
            Else
                ' A visible toolbar outside all four panels is recorded as Top with no
                ' coordinates, so on load it lands at the next free spot in the top panel.
                sSide = "Top"
            End If
            goGlobals.goIni.SaveData(toolbar.Name, "Side", sSide)
        Next
    End Sub

    ''' <summary>
    ''' Returns the largest right edge plus a 3-pixel gap, or 0 for an empty list. Toolbars at Left
    ''' 0 Width 100 and Left 103 Width 80 give max(103, 186) = 186.
    ''' </summary>
    Private Function GetNextLeftPos(ByVal listToolbars As List(Of ToolStrip)) As Integer
        Dim nextLeftPos As Integer
        For Each toolbar As ToolStrip In listToolbars
            If (toolbar.Left + toolbar.Width + 3) > nextLeftPos Then _
                nextLeftPos = toolbar.Left + toolbar.Width + 3
        Next
        Return nextLeftPos
    End Function

    ''' <summary>
    ''' Vertical counterpart of GetNextLeftPos: the largest bottom edge plus 3, or 0 for an empty
    ''' list. A single toolbar at Top 0 with Height 25 gives 28.
    ''' </summary>
    Private Function GetNextTopPos(ByVal listToolbars As List(Of ToolStrip)) As Integer
        Dim nextTopPos As Integer
        For Each toolbar As ToolStrip In listToolbars
            If (toolbar.Top + toolbar.Height + 3) > nextTopPos Then _
                nextTopPos = toolbar.Top + toolbar.Height + 3
        Next
        Return nextTopPos
    End Function

End Class
