Imports System.IO
Imports TradingSimulator
Imports Xunit
Imports ZenveLor

''' <summary>
''' 101's TradingSimulatorAPI against the trading simulator's stand-in, reached through
''' ServerRouting.ini [TradingSimulator] ForceServer after the gateway login; the session data goes
''' to VTWeb.INI [TradingSimulatorServer] UploadTradingSimulatorURL.
''' </summary>
Public Class TradingSimulatorTests
    Implements IDisposable, IClassFixture(Of TradingSimulatorTests.CServer)

    Public NotInheritable Class CServer
        Inherits StandInServer

        Public Sub New()
            MyBase.New("TradingSimulatorServer.exe")
        End Sub

        Protected Overrides Function Arguments() As String
            Return Port & " " & DataPort & " " & Folder
        End Function
    End Class

    Private ReadOnly moServer As CServer
    Private ReadOnly moFolder As ProgramFolder

    Public Sub New(ByVal oServer As CServer)
        moServer = oServer
        moFolder = New ProgramFolder("[TradingSimulator]" & vbCrLf & "ForceServer=127.0.0.1:" & oServer.Port & vbCrLf,
                                     "[TradingSimulatorServer]" & vbCrLf & "UploadTradingSimulatorURL=http://127.0.0.1:" & oServer.DataPort & "/UploadTradingSessionData.aspx" & vbCrLf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moFolder.Dispose()
    End Sub

    ''' <summary>
    ''' The instructor starts a session: the profile's focus list masked as the students may see it
    ''' (symbols and groups numbered, indexes shown), the profile zipped and posted (the stand-in
    ''' stores the very bytes), the session started on the server. The API is left connected: its
    ''' Terminate closes the duplex channel, which Mono lets run out a minute.
    ''' </summary>
    <Fact>
    Public Sub InstructorStartsASession()
        Dim sProfile As String = Path.Combine(moFolder.Dir, "Class.vtp")
        VelnoMex.modUtility.goDBEngine.CreateDatabase(sProfile, ";LANGID=0x0409;CP=1252;COUNTRY=0").Close()
        Using oConn As New VelnoMex.CADOConnection(VelnoMex.CADOConnection.FormatDSNJET(sProfile))
            oConn.Open()
            oConn.ExecuteNonQuery("CREATE TABLE [FocusList] ([Symbol] TEXT(20), [Type] INTEGER, [NVIndustry] TEXT(50), [DisplaySymbol] TEXT(20), [DisplayGroup] TEXT(50))")
            oConn.ExecuteNonQuery("INSERT INTO [FocusList] VALUES ('MSFT', 1, 'Software', 'MSFT', 'Software')")
            oConn.ExecuteNonQuery("INSERT INTO [FocusList] VALUES ('AAPL', 1, 'Computers', 'AAPL', 'Computers')")
            oConn.ExecuteNonQuery("INSERT INTO [FocusList] VALUES ('$SPX', 3, 'Index', '$SPX', 'Index')")
        End Using
        Dim oAPI As New TradingSimulatorAPI
        oAPI.Initialize("teacher", "secret", "VelmeVik", "11.0", 30)

        Assert.True(oAPI.StartTradingSimulationSession("Class 1", sProfile, enuPeriodicity.enuPeriodDaily, 1, #1/2/2024#, True, False, True, False, False, True))

        Assert.True(oAPI.InSimulationSession)
        Assert.True(oAPI.IsInstructor)
        Assert.Equal("Class 1", oAPI.EliteTraderSystemName)
        Using oConn As New VelnoMex.CADOConnection(VelnoMex.CADOConnection.FormatDSNJET(sProfile))
            oConn.Open()
            Dim oTable As DataTable = oConn.GetDataTable("SELECT [Symbol], [DisplaySymbol], [DisplayGroup] FROM [FocusList] ORDER BY [Symbol]", "FocusList")
            Assert.Equal(New String() {"$SPX||", "AAPL|S1|Group_1", "MSFT|S2|Group_2"}, oTable.Rows.Cast(Of DataRow).Select(Function(o) String.Join("|", o.ItemArray)).ToArray())
        End Using
        Dim sSent As String = Path.Combine(moFolder.Dir, "TradingSimulator", "Temp", "VTTradingSessionData.zip")
        Assert.Equal(File.ReadAllBytes(sSent), File.ReadAllBytes(Path.Combine(moServer.Folder, oAPI.CustomerNumber.ToString(), "VTTradingSessionData.zip")))
    End Sub

End Class
