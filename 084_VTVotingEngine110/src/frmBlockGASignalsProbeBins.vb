' Shows the bins of one gene as a read-only grid in a dialog closed by its OK button. The
' constructor picks one of three table layouts, fills the shared mdtBins table and binds it to
' tdbBins. Only the system layout turns on owner drawing for the signal column and loads the long
' and short icons, which the OwnerDrawCell handler then paints in place of the text "Long" and
' "Short". The icons must therefore be loaded before the grid draws, and they stay in memory for
' the form's lifetime.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports C1.Win.C1TrueDBGrid

Public Class frmBlockGASignalsProbeBins
    Inherits ZenveLor.frmBase

#Region "Member Variables"

    ''' <summary>
    ''' Every column is typed as String, so the integers and Singles stored by the setup methods are
    ''' held as their text forms.
    ''' </summary>
    Private mdtBins As System.Data.DataTable

    ''' <summary>
    ''' Stays Nothing unless the system layout ran; it is read only while drawing that layout.
    ''' </summary>
    Private moLongImage As System.Drawing.Image
    Private moShortImage As System.Drawing.Image

#End Region 'Member Variables

#Region "Methods"

    ''' <summary>
    ''' The bins of one gene: a system's signal states (bSystemBased), the two values of a boolean
    ''' operator (bBoolOperator), or the ranges between an indicator's thresholds afBins.
    ''' </summary>
    Public Sub New(ByVal bSystemBased As Boolean, ByVal bBoolOperator As Boolean, ByVal afBins() As Single)
        MyBase.New()
        InitializeComponent()
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
        ' Created before any setup call because each setup method adds its columns to this
        ' instance.
        mdtBins = New System.Data.DataTable
        ' The system flag wins over the boolean flag, and afBins is used only when both flags are
        ' False.
        If bSystemBased Then
            SetupSystem()
        ElseIf bBoolOperator Then
            SetupBoolean()
        Else
            SetupIndicator(afBins)
        End If
    End Sub

    Private Sub SetupSystem()
        mdtBins.Columns.Add(TL("Bin"), System.Type.GetType("System.String"))
        mdtBins.Columns.Add(TL("Signal"), System.Type.GetType("System.String"))

        Dim drBin As System.Data.DataRow = mdtBins.NewRow
        drBin.Item(0) = 0
        drBin.Item(1) = "No Signal"
        mdtBins.Rows.Add(drBin)

        drBin = mdtBins.NewRow
        drBin.Item(0) = 1
        drBin.Item(1) = "Long"
        mdtBins.Rows.Add(drBin)

        drBin = mdtBins.NewRow
        drBin.Item(0) = 2
        drBin.Item(1) = "Short"
        mdtBins.Rows.Add(drBin)

        ' Bound before the drawing setup, which reaches the grid's columns through Splits(0).
        tdbBins.DataSource = mdtBins
        SetupSystemGridDrawing(tdbBins)
    End Sub

    Private Sub SetupBoolean()
        mdtBins.Columns.Add(TL("Bin"), System.Type.GetType("System.String"))
        mdtBins.Columns.Add(TL("Value"), System.Type.GetType("System.String"))

        Dim drBin As DataRow = mdtBins.NewRow
        drBin.Item(0) = 0
        drBin.Item(1) = "False"
        mdtBins.Rows.Add(drBin)

        drBin = mdtBins.NewRow
        drBin.Item(0) = 1
        drBin.Item(1) = "True"
        mdtBins.Rows.Add(drBin)

        tdbBins.DataSource = mdtBins
    End Sub

    ''' <summary>
    ''' For n thresholds this produces n + 1 bins, with the outer ends left blank. For example, {10,
    ''' 20} gives bin 0 from "" to 10, bin 1 from 10 to 20 and bin 2 from 20 to "". With afBins
    ''' Nothing, the grid shows the headers and no rows.
    ''' </summary>
    Private Sub SetupIndicator(ByVal afBins() As Single)
        Dim i As Integer
        mdtBins.Columns.Add(TL("Bin"), System.Type.GetType("System.String"))
        mdtBins.Columns.Add(TL("Range Start"), System.Type.GetType("System.String"))
        mdtBins.Columns.Add(TL("Range End"), System.Type.GetType("System.String"))


        If Not afBins Is Nothing Then
            Dim drBin As DataRow = mdtBins.NewRow
            drBin.Item(0) = 0
            drBin.Item(1) = ""
            drBin.Item(2) = afBins(0)
            Dim fLast As Single = afBins(0)
            mdtBins.Rows.Add(drBin)

            ' After the loop, i holds the upper bound plus one, and the last bin reuses it. With
            ' the single threshold {5}, the loop body never runs, i stays 1, and the rows are 0
            ' ("" to 5) and 1 (5 to "").
            For i = 1 To afBins.GetUpperBound(0)
                drBin = mdtBins.NewRow
                drBin.Item(0) = i
                drBin.Item(1) = fLast
                drBin.Item(2) = afBins(i)
                fLast = afBins(i)
                mdtBins.Rows.Add(drBin)
            Next i

            drBin = mdtBins.NewRow
            drBin.Item(0) = i
            drBin.Item(1) = fLast
            drBin.Item(2) = ""
            mdtBins.Rows.Add(drBin)
        End If

        tdbBins.SetDataBinding(mdtBins, "", True)
        tdbBins.DataSource = mdtBins

    End Sub


    ''' <summary>
    ''' Turns on owner drawing for the signal column and loads the long and short icons.
    ''' </summary>
    ''' <param name="tdbGrid"></param>
    Private Sub SetupSystemGridDrawing(ByRef tdbGrid As C1.Win.C1TrueDBGrid.C1TrueDBGrid)

        Dim oRes As New VTVotingEngineResource110.VotingEngineResource()

        ' Display column 1 is the Signal column, the second column added in SetupSystem.
        tdbGrid.Splits(0).DisplayColumns(1).OwnerDraw = True

        Dim s As System.IO.Stream

        s = oRes.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
        moLongImage = Image.FromStream(s)

        s = oRes.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
        moShortImage = Image.FromStream(s)

    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Gene's Bins")

        cmdOK.Text = TL("&OK")

    End Sub

#End Region 'Methods

#Region "Event Handlers"

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sProcName As String = String.Empty
        Const sPROC As String = "cmdOK_Click"

        Try
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
        End Try

    End Sub

    ''' <summary>
    ''' Paints only the Long and Short cells of column 1. Every other cell, including "No Signal",
    ''' keeps e.Handled False and is drawn by the grid as usual.
    ''' </summary>
    Private Sub tdbBins_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbBins.OwnerDrawCell

        Dim sProcName As String = String.Empty
        Const sPROC As String = "tdbBins_OwnerDrawCell"

        Try
            'Intercept the signal column...
            If e.Col = 1 And (e.Text = "Long" Or e.Text = "Short") Then
                e.Handled = True
                Dim oBrush As New System.Drawing.SolidBrush(e.Style.BackColor)
                ' Clears the cell with its style's back colour first, because the handled cell
                ' gets no default painting. The icon is then drawn two pixels in from the top-left
                ' corner.
                e.Graphics.FillRectangle(oBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                If e.Text = "Long" Then
                    e.Graphics.DrawImage(moLongImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
                Else
                    e.Graphics.DrawImage(moShortImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
                End If
                oBrush.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
        End Try

    End Sub

#End Region 'Event Handlers

End Class
