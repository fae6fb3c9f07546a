' Shows one plottable in two grids, parameters above and line styles below, and writes each cell
' edit straight back to that plottable. Initialize (or InitializeFulcrum) has to run first: it
' stores the plottable in moPlottable, which the edit handlers, ParameterText and
' RestoreDefaultValues all read. It also fills the rows in index order, so a row index is also the
' parameter or line index. mbLoading is raised around every fill the code does itself, so the
' CellValueChanged handlers skip those changes and raise no events.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

''' <summary>
''' Edits a plottable (indicator, stop, system, pattern or measurement): its parameters and its
''' line styles, each change applied to the plottable at once and reported through ParamChanged
''' or DisplaySettingsChanged. For a fulcrum it lists the lines (InitializeFulcrum).
''' </summary>
<Guid(ctlPlottableSettings_GUID)> _
Public Class ctlPlottableSettings
    Inherits ZenveLor.ctlBase

    Public Event SymbolChanged()
    Public Event ParamChanged(ByVal nParam As Integer)
    Public Event DisplaySettingsChanged()

    Private WithEvents mgrdParameters As New DataGridView
    Private WithEvents mgrdLineStyles As New DataGridView
    ''' <summary>
    ''' Nothing after InitializeFulcrum, and while it is Nothing both edit handlers return at once.
    ''' </summary>
    Private moPlottable As CPlottableBase
    ''' <summary>
    ''' True only while the control writes cells itself, so those writes are not taken as user
    ''' edits.
    ''' </summary>
    Private mbLoading As Boolean

    Public Sub New()
        ' Rows come only from Initialize and InitializeFulcrum, so users may not add or delete
        ' them; this keeps a row's index equal to its parameter or line index.
        For Each oGrid As DataGridView In New DataGridView() {mgrdParameters, mgrdLineStyles}
            oGrid.AllowUserToAddRows = False
            oGrid.AllowUserToDeleteRows = False
            oGrid.RowHeadersVisible = False
            oGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            Controls.Add(oGrid)
        Next
        mgrdParameters.Columns.Add("Parameter", "Parameter")
        mgrdParameters.Columns.Add("Value", "Value")
        mgrdParameters.Columns(0).ReadOnly = True
        mgrdLineStyles.Columns.Add("Line", "Line")
        Dim oStyle As New DataGridViewComboBoxColumn With {.Name = "Style", .HeaderText = "Style"}
        ' The combo offers the enum's names, so each style cell holds a name that the line-style
        ' handler parses back with Enum.Parse.
        oStyle.Items.AddRange([Enum].GetNames(GetType(enuLineStyle)))
        mgrdLineStyles.Columns.Add(oStyle)
        mgrdLineStyles.Columns(0).ReadOnly = True
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' Splits the client area in half, and Math.Max keeps the half at least 1 when the height
        ' is 0 or 1. For a height of 301, nHalf is 150: the parameters are 148 high, and the line
        ' styles start at 150 and are 151 high, which leaves a 2-pixel gap.
        Dim nHalf As Integer = Math.Max(ClientSize.Height \ 2, 1)
        mgrdParameters.SetBounds(0, 0, ClientSize.Width, nHalf - 2)
        mgrdLineStyles.SetBounds(0, nHalf, ClientSize.Width, ClientSize.Height - nHalf)
    End Sub

    ''' <summary>Shows the plottable's parameters and line styles; the flags say which may be
    ''' changed.</summary>
    Public Sub Initialize(ByVal oPlottable As CPlottableBase, ByVal bEditParameters As Boolean, _
                          ByVal bEditSymbol As Boolean, ByVal bEditLineStyles As Boolean, _
                          ByVal colAllIndicators As SortedList(Of String, CPlottableBase))
        ' Set before the grids are cleared and filled, so the added rows raise no ParamChanged or
        ' DisplaySettingsChanged.
        mbLoading = True
        moPlottable = oPlottable
        mgrdParameters.Rows.Clear()
        mgrdLineStyles.Rows.Clear()
        ' oPlottable must not be Nothing here; the Plottable setter checks this before it calls.
        For i As Integer = 0 To oPlottable.NumParameters - 1
            mgrdParameters.Rows.Add(oPlottable.ParameterName(i), ParameterText(i))
        Next
        mgrdParameters.Columns(1).ReadOnly = Not bEditParameters
        For i As Integer = 0 To oPlottable.NumLines - 1
            mgrdLineStyles.Rows.Add(CStr(i + 1), oPlottable.LineStyle(i).ToString)
        Next
        mgrdLineStyles.Columns(1).ReadOnly = Not bEditLineStyles
        ' The line-style grid is hidden for a plottable with no lines.
        mgrdLineStyles.Visible = oPlottable.NumLines > 0
        mbLoading = False
    End Sub

    ''' <summary>Lists the lines of a fulcrum with their colours, widths and styles.</summary>
    Public Sub InitializeFulcrum(ByVal atFulcrumInfo() As CPlottableBase.TypeFulcrumPlotInfo)
        mbLoading = True
        ' With no plottable the grids only display; the value column is made read-only as well.
        moPlottable = Nothing
        mgrdParameters.Rows.Clear()
        mgrdLineStyles.Rows.Clear()
        mgrdLineStyles.Visible = False
        mgrdParameters.Columns(1).ReadOnly = True
        If atFulcrumInfo IsNot Nothing Then
            For Each tInfo As CPlottableBase.TypeFulcrumPlotInfo In atFulcrumInfo
                mgrdParameters.Rows.Add(tInfo.sName, String.Format("{0}, width {1}", tInfo.nStyle, tInfo.nWidth))
                ' Colours the value cell of the row just added, using the info's OLE colour.
                mgrdParameters.Rows(mgrdParameters.Rows.Count - 1).Cells(1).Style.ForeColor = ColorTranslator.FromOle(tInfo.nColor)
            Next
        End If
        mbLoading = False
    End Sub

    ''' <summary>Sets every parameter back to its default and shows it.</summary>
    Public Sub RestoreDefaultValues(ByVal oPlottable As CPlottableBase)
        ' Nothing means the plottable now shown; when neither is set there is nothing to reset.
        If oPlottable Is Nothing Then oPlottable = moPlottable
        If oPlottable Is Nothing Then Exit Sub
        For i As Integer = 0 To oPlottable.NumParameters - 1
            oPlottable.ParameterValue(i) = oPlottable.ParameterFixedValue(i)
        Next
        ' Only the shown plottable's grid is refreshed. Any other plottable passed in gets its
        ' values reset without a redraw.
        If oPlottable Is moPlottable Then
            mbLoading = True
            For i As Integer = 0 To moPlottable.NumParameters - 1
                ' Relies on the rows still matching moPlottable's parameters in the order
                ' Initialize added them.
                mgrdParameters.Rows(i).Cells(1).Value = ParameterText(i)
            Next
            mbLoading = False
        End If
    End Sub

    Private Function ParameterText(ByVal nIndex As Integer) As String
        ' Shows string and plot parameters as text. An enum shows its name when
        ' ParameterDisplayEnum reports names; otherwise the parameter shows its number.
        Select Case moPlottable.ParameterType(nIndex)
            Case enuParamType.enuParamTypeString, enuParamType.enuParamTypePlot
                Return moPlottable.ParameterValueString(nIndex)
            Case enuParamType.enuParamTypeEnum
                ' An enum without names (none set for it) shows its number.
                If moPlottable.ParameterDisplayEnum(nIndex, Nothing, Nothing) > 0 Then Return moPlottable.ParameterValueEnum(nIndex)
                Return moPlottable.ParameterValue(nIndex).ToString
            Case Else
                Return moPlottable.ParameterValue(nIndex).ToString
        End Select
    End Function

    Private Sub mgrdParameters_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mgrdParameters.CellValueChanged
        ' Skips the control's own fills, fulcrum mode (no plottable) and header cells.
        If mbLoading OrElse moPlottable Is Nothing OrElse e.RowIndex < 0 Then Exit Sub
        Dim sValue As String = CStr(mgrdParameters.Rows(e.RowIndex).Cells(1).Value)
        ' Mirrors ParameterText's cases, so the value written back matches the way it was shown.
        Select Case moPlottable.ParameterType(e.RowIndex)
            Case enuParamType.enuParamTypeString, enuParamType.enuParamTypePlot
                moPlottable.ParameterValueString(e.RowIndex) = sValue
            Case enuParamType.enuParamTypeEnum
                If moPlottable.ParameterDisplayEnum(e.RowIndex, Nothing, Nothing) > 0 Then
                    moPlottable.ParameterValueEnum(e.RowIndex) = sValue
                ElseIf IsNumeric(sValue) Then
                    moPlottable.ParameterValue(e.RowIndex) = CSng(sValue)
                End If
            Case Else
                ' For text that is not numeric, the current value is put back (under mbLoading)
                ' and no event is raised: "abc" typed over 14 shows 14 again.
                If Not IsNumeric(sValue) Then
                    mbLoading = True
                    mgrdParameters.Rows(e.RowIndex).Cells(1).Value = ParameterText(e.RowIndex)
                    mbLoading = False
                    Exit Sub
                End If
                moPlottable.ParameterValue(e.RowIndex) = CSng(sValue)
        End Select
        ' The row index is the parameter index.
        RaiseEvent ParamChanged(e.RowIndex)
    End Sub

    Private Sub mgrdLineStyles_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles mgrdLineStyles.CellValueChanged
        If mbLoading OrElse moPlottable Is Nothing OrElse e.RowIndex < 0 Then Exit Sub
        ' Turns the chosen name back into enuLineStyle. A style change is reported as a display
        ' change, not as a parameter change.
        moPlottable.LineStyle(e.RowIndex) = [Enum].Parse(GetType(enuLineStyle), CStr(mgrdLineStyles.Rows(e.RowIndex).Cells(1).Value))
        RaiseEvent DisplaySettingsChanged()
    End Sub
End Class
