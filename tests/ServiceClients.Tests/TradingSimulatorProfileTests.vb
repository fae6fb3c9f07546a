Imports System.IO
Imports TradingSimulator
Imports Xunit
Imports ZenveLor

''' <summary>A trading-simulator session started on the program's own example profile, as the build ships it.</summary>
Public Class TradingSimulatorProfileTests
    Implements IDisposable, IClassFixture(Of TradingSimulatorTests.CServer)

    Private ReadOnly moFolder As ProgramFolder

    Public Sub New(ByVal oServer As TradingSimulatorTests.CServer)
        moFolder = New ProgramFolder("[TradingSimulator]" & vbCrLf & "ForceServer=127.0.0.1:" & oServer.Port & vbCrLf,
                                     "[TradingSimulatorServer]" & vbCrLf & "UploadTradingSimulatorURL=http://127.0.0.1:" & oServer.DataPort & "/UploadTradingSessionData.aspx" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moFolder.Dispose()
    End Sub

    <Fact>
    Public Sub ASessionStartsOnTheShippedExampleProfile()
        Dim sProfile As String = Path.Combine(moFolder.Dir, "Default.vtp")
        ' The path climbs four levels from the test binaries to out\PROFILES. The session then
        ' writes to the copy, not to the shipped file.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "PROFILES", "Default.vtp"), sProfile)
        Dim oAPI As New TradingSimulatorAPI
        oAPI.Initialize("teacher", "secret", "VelmeVik", "11.0", 30)

        ' Symbols and groups hidden from the students: the focus list shows them numbered.
        Assert.True(oAPI.StartTradingSimulationSession("Class 2", sProfile, enuPeriodicity.enuPeriodDaily, 1, #1/2/2024#, True, False, True, False, False, True))

        Assert.True(oAPI.InSimulationSession)
        Using oConn As New VelnoMex.CADOConnection(VelnoMex.CADOConnection.FormatDSNJET(sProfile))
            oConn.Open()
            ' If the shipped profile has no ACME row, Rows(0) throws before any assertion runs.
            Dim oRow As DataRow = oConn.GetDataTable("SELECT [DisplaySymbol], [DisplayGroup] FROM [FocusList] WHERE [Symbol] = 'ACME'", "FocusList").Rows(0)
            Assert.Equal({"S1", "Group_1"}, oRow.ItemArray)
        End Using
    End Sub

End Class
