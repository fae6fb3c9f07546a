Imports Xunit
Imports VTConsensusMatrixSolver110

''' <summary>
''' The consensus block's matrix, trained through frmMatrixRun on samples stored in the strategy
''' database as the voting engine collects them, then loaded back and scored as the block scores.
''' </summary>
Public Class MatrixTests

    Private Const ID As String = "Consensus"

    ' The voting engine's long sample table: Rec, Symbol, Date, TargetDate, Target, Input1..n,
    ' Condition1..n, Use.
    Private Shared Sub StoreSamples(ByVal sPath As String, ByVal afInputs(,) As Single, ByVal afTarget() As Single)
        Dim nInputs As Integer = afInputs.GetLength(0)
        Dim sSQL As String = "CREATE TABLE [" & ID & "_Data-L] ([Rec] INT NOT NULL, [Symbol] TEXT(255) NOT NULL, [Date] DATE NOT NULL, [TargetDate] DATE NOT NULL, [Target] FLOAT NOT NULL, "
        For n As Integer = 1 To nInputs
            sSQL &= "[Input" & n & "] FLOAT NOT NULL, "
        Next
        For n As Integer = 1 To nInputs
            sSQL &= "[Condition" & n & "] BIT NOT NULL, "
        Next
        Execute(sPath, sSQL & "[Use] BIT NOT NULL, Primary Key ([Rec]))")
        For nRec As Integer = 0 To afTarget.Length - 1
            sSQL = "INSERT INTO [" & ID & "_Data-L] VALUES (" & (nRec + 1) & ", 'MADE', #1/2/2020#, #1/9/2020#, " & afTarget(nRec).ToString(Globalization.CultureInfo.InvariantCulture)
            For n As Integer = 0 To nInputs - 1
                sSQL &= ", " & afInputs(n, nRec).ToString(Globalization.CultureInfo.InvariantCulture)
            Next
            For n As Integer = 0 To nInputs - 1
                sSQL &= ", True"
            Next
            Execute(sPath, sSQL & ", False)")
        Next
    End Sub

    Private Shared Function NewMatrix(ByVal sPath As String, ByVal nInputs As Short) As CMatrix
        Dim oMatrix As New CMatrix
        oMatrix.Path = sPath
        oMatrix.Inputs = nInputs
        oMatrix.NumBins = 4
        oMatrix.Population = 40
        oMatrix.Survivors = 4
        oMatrix.MutationRate = 10
        oMatrix.MaxSamples = 10000
        oMatrix.Epochs = 40
        oMatrix.ConvergenceStop = 100
        oMatrix.TrainFor = CMatrix.enuTrainFor.enuLong
        oMatrix.Global = True
        Return oMatrix
    End Function

    ''' <summary>
    ''' Samples whose first input is high end in a gain, the others in a loss; the second input is
    ''' noise. The trained matrix scores a high first input above a low one.
    ''' </summary>
    <Fact>
    Public Sub TrainedMatrixSeparatesTheSamples()
        Dim sPath As String = NewStrategy()
        Dim oRandom As New Random(7)
        Dim afInputs(1, 199) As Single
        Dim afTarget(199) As Single
        For nRec As Integer = 0 To 199
            afInputs(0, nRec) = CSng(oRandom.NextDouble())
            afInputs(1, nRec) = CSng(oRandom.NextDouble())
            afTarget(nRec) = CSng(IIf(afInputs(0, nRec) > 0.5, 10, -10))
        Next
        StoreSamples(sPath, afInputs, afTarget)
        Dim anTypes() As Integer = {3, 3}

        Dim oRun As New frmMatrixRun
        oRun.Show()
        oRun.Run(ID, Nothing, NewMatrix(sPath, 2), Nothing, anTypes, anTypes, True)
        oRun.Dispose()

        Dim oMatrix As CMatrix = NewMatrix(sPath, 2)
        Dim bLong, bShort As Boolean
        Dim dtMatrix, dtGrid, dtOutput, dtInfo As DataTable
        Dim adtStats() As DataTable = Nothing
        Using oConn As New VelnoMex.CADOConnection(JET & sPath)
            oConn.Open()
            oMatrix.CheckMatrixExistance(oConn, ID, bLong, bShort)
            Assert.True(bLong)
            Assert.False(bShort)
            Assert.True(oMatrix.LoadDataTables(oConn, True, ID, dtMatrix, dtGrid, dtOutput, dtInfo, adtStats))
        End Using
        Assert.True(oMatrix.LoadMatrix(dtMatrix, dtGrid, dtOutput, Nothing, anTypes))
        Assert.True(oMatrix.CheckGridExistance())

        Dim abOn() As Boolean = {True, True}
        Dim fHigh As Single = oMatrix.RescaleScore(oMatrix.RunFuzzyLogic(New Single() {0.9, 0.5}, abOn))
        Dim fLow As Single = oMatrix.RescaleScore(oMatrix.RunFuzzyLogic(New Single() {0.1, 0.5}, abOn))
        Assert.True(fHigh > fLow + 20, "high " & fHigh & ", low " & fLow)
    End Sub

    ''' <summary>
    ''' Under a culture whose decimal separator is a comma, the grids and statistics mined from
    ''' fractional samples are stored and load back whole: 101 output grid points, four bins of
    ''' statistics for each input.
    ''' </summary>
    <Fact>
    Public Sub MinedTablesAreStoredUnderACommaCulture()
        Dim oCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim sPath As String = NewStrategy()
            Dim oRandom As New Random(11)
            Dim afInputs(1, 199) As Single
            Dim afTarget(199) As Single
            For nRec As Integer = 0 To 199
                afInputs(0, nRec) = CSng(oRandom.NextDouble())
                afInputs(1, nRec) = CSng(oRandom.NextDouble())
                afTarget(nRec) = CSng(afInputs(0, nRec) * 10 - 5.25)
            Next
            StoreSamples(sPath, afInputs, afTarget)
            Dim anTypes() As Integer = {3, 3}

            Dim oRun As New frmMatrixRun
            oRun.Show()
            oRun.Run(ID, Nothing, NewMatrix(sPath, 2), Nothing, anTypes, anTypes, True)
            oRun.Dispose()

            Dim oMatrix As CMatrix = NewMatrix(sPath, 2)
            Dim dtMatrix, dtGrid, dtOutput, dtInfo As DataTable
            Dim adtStats() As DataTable = Nothing
            Using oConn As New VelnoMex.CADOConnection(JET & sPath)
                oConn.Open()
                Assert.True(oMatrix.LoadDataTables(oConn, True, ID, dtMatrix, dtGrid, dtOutput, dtInfo, adtStats))
            End Using
            Assert.Equal(101, dtOutput.Rows.Count)
            Assert.Equal(2, adtStats.Length)
            Assert.Equal(4, adtStats(0).Rows.Count)
            Assert.Equal(4, adtStats(1).Rows.Count)
            Assert.True(oMatrix.LoadMatrix(dtMatrix, dtGrid, dtOutput, Nothing, anTypes))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oCulture
        End Try
    End Sub

End Class
