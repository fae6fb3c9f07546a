Imports System.Collections.Generic
Imports Xunit
Imports ZenveLor
Imports VTControls110

''' <summary>
''' The chart controls of 010 as a chart uses them: created, advised of their client, placed and
''' initialised on a made picture, then drawn and clicked in device pixels.
''' </summary>
Public Class ControlTests

    ''' <summary>The chart side of the controls; it keeps the tooltips it is asked to hide.</summary>
    Private Class CClient
        Implements IVTControlsClient
        Public Hidden As Integer
        Public Sub ShowToolTip(sToolTipText As String, fX As Single, fY As Single) Implements IVTControlsClient.ShowToolTip
        End Sub
        Public Sub HideToolTip(oControl As IVTControls) Implements IVTControlsClient.HideToolTip
            Hidden += 1
        End Sub
        Public Sub SetClickedClock(nButton As enuMouseButtons, nShift As enuKeyMasks, sName As String, bAlertActive As Boolean, bAlertsEnabled As Boolean, bAlertsVisible As Boolean, bShowChart As Boolean) Implements IVTControlsClient.SetClickedClock
        End Sub
        Public Sub Click(sName As String) Implements IVTControlsClient.Click
        End Sub
        Public Sub Slience(sName As String) Implements IVTControlsClient.Slience
        End Sub
        Public Sub DragDropStart(sName As String) Implements IVTControlsClient.DragDropStart
        End Sub
    End Class

    Private ReadOnly moPicture As New CMadePicture

    Public Sub New()
        VelnoMex.modUtilityMain.goGlobals = New VelnoMex.CGlobals
        Dim oLib As New CVTControlsLib
    End Sub

    Private Function Place(Of T As IVTControls)(ByVal oControl As T, ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As T
        oControl.Advise(New CClient)
        oControl.Name = oControl.GetType().Name
        oControl.Visible = True
        oControl.Enabled = True
        oControl.Move(fX, fY, fWidth, fHeight)
        CType(oControl, IOTGraph).Initialize(moPicture, Nothing, Nothing)
        Return oControl
    End Function

    ' A press and a release of the left button, as the chart hands them on.
    Private Shared Sub Click(ByVal oControl As IOTGraph, ByVal fX As Single, ByVal fY As Single)
        oControl.MouseDown(enuMouseButtons.enuLeftButton, enuKeyMasks.enuNoMask, fX, fY, 0, 0, 0, 0)
        oControl.MouseUp(enuMouseButtons.enuLeftButton, enuKeyMasks.enuNoMask, fX, fY, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' A 200 x 100 grid at (10, 20) with a text and a number column of 100 pixels each and three
    ''' rows of 16 pixels under the header row.
    ''' </summary>
    Private Function QuoteGrid() As CControlGrid
        Dim oGrid As New CControlGrid
        oGrid.NumHierarchies = 1
        oGrid.NumColumns = 2
        oGrid.AddColumn(0, 0, "Symbol", CControlGrid.enuColumnType.enuColumnTypeText, "Symbol", "")
        oGrid.AddColumn(0, 1, "Last", CControlGrid.enuColumnType.enuColumnTypeSingle, "Last", "")
        oGrid.ColFormat(0, "Last") = "0.00"
        oGrid.NumDataRows = 3
        oGrid.NumRows = 3
        Dim asSymbol() As String = {"AAA", "BBB", "CCC"}
        Dim afLast() As Single = {1.5, 2.25, 3}
        For i As Integer = 0 To 2
            oGrid.DataString(0, "Symbol", i) = asSymbol(i)
            oGrid.DataSingle(0, "Last", i) = afLast(i)
        Next
        Return Place(oGrid, 10, 20, 200, 100)
    End Function

    <Fact>
    Public Sub AGridDrawsItsHeadersAndRowsInTheirColumns()
        Dim oGrid As CControlGrid = QuoteGrid()

        CType(oGrid, IOTGraph).Draw(0, 0, 0, 0, 0, 0)

        ' Text starts 2 pixels into its cell, rows every 16 pixels from y 20. The columns share the
        ' width left beside the vertical scroll bar, which shows until the rows are counted:
        ' (200 - 16) / 2 = 92, so the second starts at x 102 (and stretches to the right edge).
        Dim asDrawn As New List(Of String)
        For Each tText As CMadePicture.TText In moPicture.Texts
            asDrawn.Add(tText.sText & "@" & tText.fX & "," & tText.fY)
        Next
        Assert.Equal(New String() {"Symbol@12,20", "Last@104,20", "AAA@12,36", "1.50@104,36", "BBB@12,52", "2.25@104,52", "CCC@12,68", "3.00@104,68"}, asDrawn.ToArray())
    End Sub

    ''' <summary>
    ''' The grid's background, a filled box over the whole 200 x 100 control at (10, 20), goes down
    ''' first: the header and row cells, each filled and drawn after it, stay on top of it.
    ''' </summary>
    <Fact>
    Public Sub AGridFillsItsBackgroundBeforeItDrawsItsCells()
        Dim oGrid As CControlGrid = QuoteGrid()

        CType(oGrid, IOTGraph).Draw(0, 0, 0, 0, 0, 0)

        Dim nBackground As Integer = moPicture.Lines.FindIndex(Function(t) t.nFlags = enuLineFlags.BF AndAlso t.fX1 = 10 AndAlso t.fY1 = 20 AndAlso t.fX2 = 210 AndAlso t.fY2 = 120)
        Dim nFirstCell As Integer = moPicture.Lines.FindIndex(Function(t) t.nFlags = enuLineFlags.BF AndAlso t.fX2 - t.fX1 < 200)
        Assert.Equal(0, nBackground)
        Assert.True(nFirstCell > nBackground)
    End Sub

    ''' <summary>
    ''' (160, 60) lies in the second column (from x 102) and, under the header, in the second row:
    ''' record 1; (30, 25) in the first column's header.
    ''' </summary>
    <Fact>
    Public Sub ClickingAGridCellNamesItsColumnAndRecord()
        Dim oGrid As CControlGrid = QuoteGrid()
        Dim asClicked As New List(Of String)
        AddHandler oGrid.Click, Sub(nHierarchy As Short, sColumnName As String, lRecord As Integer) asClicked.Add(nHierarchy & " " & sColumnName & " " & lRecord)
        AddHandler oGrid.HeadClick, Sub(nHierarchy As Short, sColumnName As String) asClicked.Add("head " & sColumnName)

        Click(oGrid, 160, 60)
        Click(oGrid, 30, 25)

        Assert.Equal(New String() {"0 Last 1", "head Symbol"}, asClicked.ToArray())
    End Sub

    <Fact>
    Public Sub AButtonClicksWhenPressedAndReleasedOnIt()
        Dim oButton As CControlButton = Place(New CControlButton, 10, 10, 80, 20)
        Dim nClicks As Integer
        AddHandler oButton.Click, Sub() nClicks += 1

        Click(oButton, 50, 20)
        Assert.Equal(1, nClicks)

        ' Released off the button: no click.
        CType(oButton, IOTGraph).MouseDown(enuMouseButtons.enuLeftButton, enuKeyMasks.enuNoMask, 50, 20, 0, 0, 0, 0)
        CType(oButton, IOTGraph).MouseUp(enuMouseButtons.enuLeftButton, enuKeyMasks.enuNoMask, 150, 20, 0, 0, 0, 0)
        Assert.Equal(1, nClicks)
    End Sub

    <Fact>
    Public Sub ACheckboxTogglesOnEachClick()
        Dim oCheck As CControlCheckbox = Place(New CControlCheckbox, 10, 10, 80, 20)

        Click(oCheck, 20, 20)
        Assert.Equal(CShort(1), oCheck.Value)
        Click(oCheck, 20, 20)
        Assert.Equal(CShort(0), oCheck.Value)
    End Sub

    ''' <summary>
    ''' A 100 x 20 combo box at (10, 10) with three items, opened by a click on its box; its rows are
    ''' 13 high under the box (from y 30), so y 52 lies in the lower part of the second row (1.7 rows
    ''' down): a release there picks "B".
    ''' </summary>
    <Fact>
    Public Sub AComboBoxPicksTheRowReleasedOn()
        Dim oCombo As CControlComboBox = Place(New CControlComboBox, 10, 10, 100, 20)
        oCombo.Clear()
        For Each sItem As String In {"A", "B", "C"}
            oCombo.AddItem(sItem)
        Next
        CType(oCombo, IOTGraph).Draw(0, 0, 0, 0, 0, 0)

        Click(oCombo, 50, 20)
        Click(oCombo, 50, 52)

        Assert.Equal(1, oCombo.ListIndex)
    End Sub

    ''' <summary>
    ''' A 120 x 120 clock at (10, 10) with no caption draws its speaker button left of the 14 pixel
    ''' scale: (120 - 60 - 14 - 17) / 2 + 1 = 15.5, so from x 10 + 16 - 1 = 25 to 44 and y 13 to 32.
    ''' A click on it switches the alerts on, a second one off again.
    ''' </summary>
    <Fact>
    Public Sub ClickingTheClocksSpeakerButtonSwitchesItsAlerts()
        Dim oClock As CControlClock = Place(New CControlClock, 10, 10, 120, 120)
        oClock.AlertsVisible = True
        CType(oClock, IOTGraph).Draw(0, 0, 0, 0, 0, 0)

        Click(oClock, 40, 20)
        Assert.True(oClock.AlertsEnabled)
        Click(oClock, 40, 20)
        Assert.False(oClock.AlertsEnabled)
    End Sub
End Class
