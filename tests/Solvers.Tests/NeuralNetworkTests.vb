Imports Xunit
Imports VTNeuralNetworkSolver110

''' <summary>
''' The scoring block's network, trained through frmNNRun on samples stored in the strategy
''' database as the voting engine collects them, then loaded back and run as the block scores.
''' </summary>
Public Class NeuralNetworkTests

    Private Const ID As String = "Scoring"

    ' The voting engine's long sample table: Rec, Symbol, Date, TargetDate, Target, Input1..n, Use.
    Private Shared Sub StoreSamples(ByVal sPath As String, ByVal afInputs(,) As Single, ByVal afTarget() As Single)
        Dim nInputs As Integer = afInputs.GetLength(0)
        Dim sSQL As String = "CREATE TABLE [" & ID & "_Data-L] ([Rec] INT NOT NULL, [Symbol] TEXT(255) NOT NULL, [Date] DATE NOT NULL, [TargetDate] DATE NOT NULL, [Target] FLOAT NOT NULL, "
        For n As Integer = 1 To nInputs
            sSQL &= "[Input" & n & "] FLOAT NOT NULL, "
        Next
        Execute(sPath, sSQL & "[Use] INT NOT NULL, Primary Key ([Rec]))")
        For nRec As Integer = 0 To afTarget.Length - 1
            sSQL = "INSERT INTO [" & ID & "_Data-L] VALUES (" & (nRec + 1) & ", 'MADE', #" & Date.Today.AddDays(nRec - afTarget.Length).ToString("M/d/yyyy", Globalization.CultureInfo.InvariantCulture) & "#, #1/9/2020#, " & afTarget(nRec).ToString(Globalization.CultureInfo.InvariantCulture)
            For n As Integer = 0 To nInputs - 1
                sSQL &= ", " & afInputs(n, nRec).ToString(Globalization.CultureInfo.InvariantCulture)
            Next
            Execute(sPath, sSQL & ", 0)")
        Next
    End Sub

    Private Shared Function NewNetwork(ByVal sPath As String) As CNeuralNetwork
        Dim oNN As New CNeuralNetwork
        oNN.Path = sPath
        oNN.Inputs = 2
        oNN.HiddenNeurons = 6
        oNN.TransferFunction = CNeuralNetwork.enuTransferFunction.enuHyperbolicTangent
        oNN.MaxSamples = 10000
        oNN.Adaptive = True
        oNN.LearningRate = 0.1
        oNN.Momentum = 0.5
        oNN.MaxError = 100
        oNN.OutlierStDev = 100
        oNN.Epochs = 400
        oNN.Precision = enuNNPrecision.ePrecisionHigh
        oNN.TrainFor = CNeuralNetwork.enuTrainFor.enuLong
        oNN.BackTest = True
        oNN.Global = True
        oNN.NumIndividuals = 1
        oNN.NumBins = 10
        oNN.RescaleMethod = CNeuralNetwork.enuRescaleMethod.enuLinear
        oNN.SamplesOutOfRange = 0
        Return oNN
    End Function

    ''' <summary>
    ''' XOR of two inputs: the target is 1 when exactly one input is 1. The trained network gives
    ''' each of the four cases back.
    ''' </summary>
    <Fact>
    Public Sub TrainedNetworkReachesXor()
        Dim sPath As String = NewStrategy()
        Dim oRandom As New Random(3)
        Dim afInputs(1, 399) As Single
        Dim afTarget(399) As Single
        For nRec As Integer = 0 To 399
            Dim nX As Integer = nRec Mod 2
            Dim nY As Integer = (nRec \ 2) Mod 2
            afInputs(0, nRec) = CSng(nX + (oRandom.NextDouble() - 0.5) * 0.1)
            afInputs(1, nRec) = CSng(nY + (oRandom.NextDouble() - 0.5) * 0.1)
            afTarget(nRec) = nX Xor nY
        Next
        StoreSamples(sPath, afInputs, afTarget)
        Dim anTypes() As Integer = {3, 3}

        ' As the block hands them in: both sides, the short one without inputs.
        Dim oShort As CNeuralNetwork = NewNetwork(sPath)
        oShort.Inputs = 0
        Dim oRun As New frmNNRun
        oRun.Show()
        oRun.Run(ID, Nothing, Nothing, NewNetwork(sPath), oShort, anTypes, anTypes, True)
        oRun.Dispose()

        Dim oNN As CNeuralNetwork = NewNetwork(sPath)
        Dim bData, bRegression As Boolean
        Assert.True(oNN.LoadNetwork(True, ID, Nothing, Nothing, 0, anTypes, bData, bRegression))
        For nCase As Integer = 0 To 3
            Dim nX As Integer = nCase Mod 2
            Dim nY As Integer = nCase \ 2
            Dim afIn() As Single = {oNN.Rescale(nX, 0), oNN.Rescale(nY, 1)}
            Dim fOut As Single = oNN.InvRescale(oNN.RunNetwork(afIn), oNN.Inputs)
            Assert.True(Math.Abs(fOut - (nX Xor nY)) < 0.25, nX & " xor " & nY & " gave " & fOut)
        Next
    End Sub

    ''' <summary>
    ''' A network trained again on the same strategy with fewer hidden neurons: its stored layer
    ''' has a weight column a neuron, so the new rows do not fit, and the training says so.
    ''' </summary>
    <Fact>
    Public Sub RetrainingThatCannotBeSavedFails()
        Dim sPath As String = NewStrategy()
        Dim afInputs(1, 19) As Single
        Dim afTarget(19) As Single
        For nRec As Integer = 0 To 19
            afInputs(0, nRec) = nRec Mod 2
            afInputs(1, nRec) = (nRec \ 2) Mod 2
            afTarget(nRec) = CInt(afInputs(0, nRec)) Xor CInt(afInputs(1, nRec))
        Next
        StoreSamples(sPath, afInputs, afTarget)
        Dim anTypes() As Integer = {3, 3}
        For Each nHidden As Integer In {6, 4}
            Dim oLong As CNeuralNetwork = NewNetwork(sPath)
            oLong.HiddenNeurons = nHidden
            oLong.Epochs = 20
            Dim oShort As CNeuralNetwork = NewNetwork(sPath)
            oShort.Inputs = 0
            Dim oRun As New frmNNRun
            oRun.Show()
            Try
                If nHidden = 6 Then
                    oRun.Run(ID, Nothing, Nothing, oLong, oShort, anTypes, anTypes, True)
                Else
                    Assert.ThrowsAny(Of Exception)(Sub() oRun.Run(ID, Nothing, Nothing, oLong, oShort, anTypes, anTypes, True))
                End If
            Finally
                oRun.Dispose()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' A data-mining network of one input 1 to 20, whose target is 10 on odd inputs and 0 on even
    ''' ones: ten bins of two inputs each, so every bin holds one 10 and one 0 around its average 5.
    ''' The statistics the post-training analyzer reads back count both rows of each bin, the one at
    ''' the bin's low bound too: a spread of Sqrt(25 + 25) and quartiles 0 and 10.
    ''' </summary>
    <Fact>
    Public Sub DataMiningBinsKeepTheirLowestInput()
        Dim sPath As String = NewStrategy()
        Dim afInputs(0, 19) As Single
        Dim afTarget(19) As Single
        For nRec As Integer = 0 To 19
            afInputs(0, nRec) = nRec + 1
            afTarget(nRec) = If(nRec Mod 2 = 0, 10, 0)
        Next
        StoreSamples(sPath, afInputs, afTarget)
        Dim anTypes() As Integer = {3}

        Dim oLong As CNeuralNetwork = NewNetwork(sPath)
        oLong.Inputs = 1
        oLong.DataMining = True
        Dim oShort As CNeuralNetwork = NewNetwork(sPath)
        oShort.Inputs = 0
        Dim oRun As New frmNNRun
        oRun.Show()
        oRun.Run(ID, Nothing, Nothing, oLong, oShort, anTypes, anTypes, True)
        oRun.Dispose()

        ' As the post-training analyzer (frmBlockScoreAnalysis) reads them.
        Dim oNN As CNeuralNetwork = NewNetwork(sPath)
        oNN.Inputs = 1
        oNN.DataMining = True
        oNN.SetBinArray(anTypes)
        Using oConn As New VelnoMex.CADOConnection(JET & sPath)
            oConn.Open()
            Assert.True(oNN.LoadNetworkStatistics(oConn, True, ID, Nothing, Date.Today, 0))
        End Using
        With oNN.matVariableStats(0)
            Assert.Equal(10, .anSamples.Length)
            For nBin As Integer = 0 To 9
                Assert.Equal(2, .anSamples(nBin))
                Assert.Equal(2 * nBin + 1, .afBinLow(nBin))
                Assert.Equal(2 * nBin + 2, .afBinHigh(nBin))
                Assert.Equal(5, .afAvg(nBin))
                Assert.Equal(Math.Sqrt(50), .afStDev(nBin), 4)
                Assert.Equal(0, .afQuartileDown(nBin))
                Assert.Equal(10, .afQuartileUp(nBin))
            Next
        End With
    End Sub

End Class
