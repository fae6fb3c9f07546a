' Shows per-bin statistics for one variable in a read-only grid. Initialize builds an
' eleven-column DataTable, locks the grid's display columns, wraps the grid in a CGrid helper and
' binds the grid to a DataView over that table. DisplayGridStats then empties the shared table and
' adds one row per bin through the view. It labels each bin according to the input type and hides
' the range and median columns for Boolean and Action inputs. Initialize must run before
' DisplayGridStats, because DisplayGridStats uses the table and view that Initialize creates.
Imports ZenveLor.modLocalize
Imports VelnoMex.modMiningUtils

Imports C1.Win.C1TrueDBGrid.BaseGrid
Imports C1.Win.C1TrueDBGrid


Friend Class ctlAIStats

#Region "Private Properties"
    ''' <summary>
    ''' Holds one row per bin and is cleared and refilled on every DisplayGridStats call.
    ''' </summary>
    Private mdtStatistics As DataTable
    ''' <summary>
    ''' The grid is bound to this view, and rows are added through it so the grid picks them up.
    ''' </summary>
    Private mdvStatistics As DataView
    Private WithEvents moGridStatistics As VelnoMex.CGrid
#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    Protected Overrides Sub TranslateForm()
        ToolTip1.SetToolTip(tdbStatistics, TL("View the Data Mining Statistics."))
    End Sub

    ''' <summary>
    ''' Order matters: BindDataTables wraps the table that InitializeDataTable creates, so the table
    ''' must exist first.
    ''' </summary>
    Friend Sub Initialize()

        InitializeDataTable()
        InitGrid()
        BindDataTables()

    End Sub 'Initialize

    Private Sub InitializeDataTable()

        '
        '  mdtStatistics table represents the Data Table
        '  Bind data table to table
        mdtStatistics = New DataTable
        ' Bin Value is a String column so it can hold text labels such as "Long" as well as bin
        ' numbers. The statistics columns are Single and Samples is Int32.
        mdtStatistics.Columns.Add("Bin Value", System.Type.GetType("System.String"))
        mdtStatistics.Columns.Add("Low Value", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("High Value", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Median", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Avg Target", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Max Target", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Min Target", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Upper Quartile", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Lower Quartile", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("St Dev", System.Type.GetType("System.Single"))
        mdtStatistics.Columns.Add("Samples", System.Type.GetType("System.Int32"))

    End Sub 'InitializeDataTable

    ''' <summary>
    ''' Locking each display column keeps users from editing the statistics shown.
    ''' </summary>
    Private Sub InitGrid()
        '
        ' Lock the columns
        '
        tdbStatistics.Splits(0).DisplayColumns("Bin Value").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Low Value").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("High Value").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Median").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Avg Target").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Max Target").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Min Target").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Upper Quartile").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Lower Quartile").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("St Dev").Locked = True
        tdbStatistics.Splits(0).DisplayColumns("Samples").Locked = True

        moGridStatistics = New VelnoMex.CGrid(tdbStatistics, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, False)

        tdbStatistics.AllowRowSelect = True

    End Sub 'InitGrid

    Private Sub BindDataTables()

        mdvStatistics = New DataView(mdtStatistics)
        tdbStatistics.SetDataBinding(mdvStatistics, "", True)

    End Sub 'BindDataTables

    Friend Sub DisplayGridStats(ByVal tVariableStats As tVariableStatistics, ByVal nInputType As Integer)

        Dim nBin As Integer
        Dim oStatRows As DataRowView

        '
        ' Clear existing
        '
        mdtStatistics.Clear()

        ' The table is already cleared, so a missing or empty afBinLow leaves an empty grid.
        ' afBinLow sets the bin count, and every other array is read at the same index, so each
        ' must be at least as long.
        If tVariableStats.afBinLow Is Nothing Then Return
        If tVariableStats.afBinLow.Length <= 0 Then Return

        For nBin = 0 To tVariableStats.afBinLow.Length - 1

            ' AddNew opens a pending row in the view, and the EndEdit call below commits it to
            ' mdtStatistics.
            oStatRows = mdvStatistics.AddNew

            ' Index 0 is labelled "False" and every later index "True".
            If nInputType = 1 Then ' Boolean
                If nBin = 0 Then
                    oStatRows("Bin Value") = "False"
                Else
                    oStatRows("Bin Value") = "True"
                End If

            ElseIf nInputType = 2 Then ' Action
                ' Index 0 is "No Signal", 1 is "Long" and any higher index is "Short". Low and
                ' High stay null for Boolean and Action rows.
                If nBin = 0 Then
                    oStatRows("Bin Value") = "No Signal"
                ElseIf nBin = 1 Then
                    oStatRows("Bin Value") = "Long"
                Else
                    oStatRows("Bin Value") = "Short"
                End If

            Else
                ' Bins are shown 1-based, so index 0 appears as "1". The integer is stored as text
                ' in the String column.
                oStatRows("Bin Value") = nBin + 1
                oStatRows("Low Value") = tVariableStats.afBinLow(nBin)
                oStatRows("High Value") = tVariableStats.afBinHigh(nBin)
            End If
            oStatRows("Median") = tVariableStats.afMedian(nBin)
            oStatRows("Avg Target") = tVariableStats.afAvg(nBin)
            oStatRows("Max Target") = tVariableStats.afMax(nBin)
            oStatRows("Min Target") = tVariableStats.afMin(nBin)
            oStatRows("Upper Quartile") = tVariableStats.afQuartileUp(nBin)
            oStatRows("Lower Quartile") = tVariableStats.afQuartileDown(nBin)
            oStatRows("St Dev") = tVariableStats.afStDev(nBin)
            oStatRows("Samples") = tVariableStats.anSamples(nBin)

            oStatRows.EndEdit()

        Next nBin

        ' Low, High and Median are shown only when nInputType is above 2. Median is still filled
        ' for Boolean and Action rows but stays hidden.
        tdbStatistics.Splits(0).DisplayColumns("Low Value").Visible = nInputType > 2
        tdbStatistics.Splits(0).DisplayColumns("High Value").Visible = nInputType > 2
        tdbStatistics.Splits(0).DisplayColumns("Median").Visible = nInputType > 2
    End Sub 'DisplayGridStats
End Class
