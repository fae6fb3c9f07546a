' Stand-in for the OmniData distribution server that 092's CDistributionConn downloads from: the
' server the gateway's login names in its distribution list (the gateway stand-in's
' DistributionPort). It runs on the project's own socket framework (067) and packets (038), on the
' address of the appSettings key ListenHost (127.0.0.1), and serves made end-of-day history for a
' few symbols (MadeSymbols): daily bars on weekdays from MadeStart to MadeEnd, a smooth walk that
' differs a symbol. It answers the logon (a user name is required), a symbol's history between two
' dates, a quote and several quotes of a day, the keep-alive query and the data update request of
' the batch download: the stocks get the daily quote files of the made days after their last
' complete day, each zipped and sent as a file of the connection (a subscriptions update, or another
' symbol type, gets none). Other symbols are unknown.

Option Strict Off
Option Explicit On

Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip
Imports MelvaVik
Imports ObviRia
Imports TELDAREL
Imports TELDAREL.modCommDataFeed

Public Class COmniDataServer

    Public Shared ReadOnly MadeSymbols() As String = {"ACME", "BOLT", "CRUX"}
    Public Shared ReadOnly MadeStart As New Date(2023, 1, 2)
    Public Shared ReadOnly MadeEnd As New Date(2024, 2, 29)

    Private moCommManager As CCommManager

    Public Sub Start(ByVal nPort As Integer)
        CFileLog.Initialize("", "OmniDataServer.log")
        CThreadPool.Initialize("", 15000)
        moCommManager = New CCommManager
        moCommManager.Initialize()
        moCommManager.AddServerProtocol(New CDistributionProtocol(moCommManager), New Integer() {1}, New Integer()() {New Integer() {nPort}}, 1, 50)
    End Sub

    Public Sub [Stop]()
        moCommManager.Terminate()
        CThreadPool.Terminate()
        CFileLog.Terminate()
    End Sub

    ''' <summary>The port is the first argument, else the appSettings key DistributionPort.</summary>
    Public Shared Sub Main(ByVal asArgs() As String)
        Dim nPort As Integer = If(asArgs.Length > 0, CInt(asArgs(0)), CAppConfig.GetInt("appSettings", "DistributionPort", 7712))

        Call New COmniDataServer().Start(nPort)
        Console.WriteLine("OmniData distribution server on {0}:{1}.", CDistributionProtocol.ListenHost, nPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' The made bars of a symbol between two dates, or False for a symbol it does not serve.
    ''' </summary>
    Public Shared Function MadeHistory(ByVal sSymbol As String, ByVal dStart As Date, ByVal dEnd As Date, ByRef adDate() As Date, ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                       ByRef afLow() As Single, ByRef afClose() As Single, ByRef afVolume() As Single) As Boolean
        Dim nSymbol As Integer = Array.IndexOf(MadeSymbols, sSymbol.ToUpperInvariant())
        Dim oDates As New List(Of Date), oBars As New List(Of Single())
        Dim fPrev As Single = 20 + 10 * nSymbol
        Dim nBar As Integer = 0

        If nSymbol < 0 Then Return False
        Dim dDay As Date = MadeStart
        Do While dDay <= MadeEnd
            If dDay.DayOfWeek <> DayOfWeek.Saturday AndAlso dDay.DayOfWeek <> DayOfWeek.Sunday Then
                Dim fClose As Single = CSng(Math.Round(20 + 10 * nSymbol + 5 * Math.Sin(nBar / (8 + nSymbol)) + 0.02 * nBar, 2))
                If dDay >= dStart.Date AndAlso dDay <= dEnd Then
                    oDates.Add(dDay)
                    oBars.Add(New Single() {fPrev, Math.Max(fPrev, fClose) + 0.25F, Math.Min(fPrev, fClose) - 0.25F, fClose, 100000 + 1000 * ((nBar * 7 + nSymbol) Mod 50)})
                End If
                fPrev = fClose
                nBar += 1
            End If
            dDay = dDay.AddDays(1)
        Loop
        adDate = oDates.ToArray()
        afOpen = oBars.Select(Function(a) a(0)).ToArray()
        afHigh = oBars.Select(Function(a) a(1)).ToArray()
        afLow = oBars.Select(Function(a) a(2)).ToArray()
        afClose = oBars.Select(Function(a) a(3)).ToArray()
        afVolume = oBars.Select(Function(a) a(4)).ToArray()
        Return True
    End Function

    ''' <summary>
    ''' The daily quote files of the made days after dAfter, as the batch download keeps them in its
    ''' quotes folder: a file a day (yyyymmdd.quo, written by 092's CFileDatabase) with each made
    ''' symbol's bar of that day, zipped (yyyymmdd.zip) in sFolder. dLast is the last day of them
    ''' (dAfter when there is none).
    ''' </summary>
    Public Shared Function MakeQuoteFiles(ByVal dAfter As Date, ByVal sFolder As String, ByRef dLast As Date) As String()
        Dim oDays As New SortedList(Of Date, SortedList)
        For Each sSymbol As String In MadeSymbols
            Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing, afClose() As Single = Nothing, afVolume() As Single = Nothing
            MadeHistory(sSymbol, dAfter.Date.AddDays(1), MadeEnd, adDate, afOpen, afHigh, afLow, afClose, afVolume)
            For i As Integer = 0 To adDate.Length - 1
                If Not oDays.ContainsKey(adDate(i)) Then oDays.Add(adDate(i), New SortedList)
                Dim oQuote As New QuariVex.CSymbolQuote With {.tSymbol = New QuariVex.TypeSymbol(sSymbol, "US", "", ZenveLor.enuSymbolType.enuSymbolTypeStock)}
                oQuote.SetQuote(afOpen(i), afHigh(i), afLow(i), afClose(i), afVolume(i))
                oDays(adDate(i)).Add(sSymbol, oQuote)
            Next
        Next
        dLast = If(oDays.Count > 0, oDays.Keys(oDays.Count - 1), dAfter)

        Dim oWriter As New QuariVex.CFileDatabase
        Dim asFiles As New List(Of String)
        For Each oDay As KeyValuePair(Of Date, SortedList) In oDays
            Dim sQuotes As String = Path.Combine(sFolder, QuariVex.CFileDatabase.DateToQuoteFile(oDay.Key))
            oWriter.SaveQuotes(sQuotes, QuariVex.modPrilaVikStorage.SymbolTypeToPriceType(ZenveLor.enuSymbolType.enuSymbolTypeStock), False, oDay.Value)
            asFiles.Add(Path.ChangeExtension(sQuotes, ".zip"))
            Using oZip As New ZipOutputStream(File.Create(asFiles(asFiles.Count - 1)))
                Dim abQuotes() As Byte = File.ReadAllBytes(sQuotes)
                oZip.PutNextEntry(New ZipEntry(Path.GetFileName(sQuotes)))
                oZip.Write(abQuotes, 0, abQuotes.Length)
            End Using
            File.Delete(sQuotes)
        Next
        Return asFiles.ToArray()
    End Function

End Class

Friend Class CDistributionProtocol
    Inherits CProtocolBase

    Private mnLastCookie As Integer
    ''' <summary>The thread the connection's file sends pause on between their packets.</summary>
    Private ReadOnly moFileSender As New CThread("", "Distribution:SendFile", True)

    Public Sub New(ByVal oCommManager As CCommManager)
        MyBase.New(oCommManager, "", "Distribution")
    End Sub

    Public Shared ReadOnly Property ListenHost() As String
        Get
            Return CAppConfig.GetString("appSettings", "ListenHost", Net.Dns.GetHostName)
        End Get
    End Property

    ''' <summary>A refused request: the connection layer's error packet.</summary>
    Private Shared Function ErrorReply(ByVal nError As enuNSError, ByVal sDescription As String) As CBinaryData
        Dim oReply As New CBinaryData
        oReply.Type = enuDataCommand.enuReply
        oReply.SetByte(1, nError)
        oReply.SetString(2, sDescription)
        Return oReply
    End Function

    Public Overrides Sub ProcessServerData(ByVal oConnection As CConnection)
        Dim oData As CBinaryData = Nothing

        Do While oConnection.GetInput(oData, True)
            Dim oReply As New CBinaryData
            Dim asFiles() As String = New String() {}
            Dim sFolder As String = Nothing
            Select Case oData.Type
                Case enuDataCommand.enuLogon
                    oReply.Type = enuDataCommand.enuLogon
                    If VelnoMex.modCommGlobal.DecryptTripleDES(oData.GetByteArray(1)).Length = 0 Then
                        oReply.SetByte(20, enuNSError.enuInvalidUserPassword)
                    Else
                        oReply.SetByte(20, enuNSError.enuNoError)
                        oReply.SetInt(8, Threading.Interlocked.Increment(mnLastCookie))
                    End If

                Case enuDataCommand.enuHistory
                    Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing, afClose() As Single = Nothing, afVolume() As Single = Nothing
                    If Not COmniDataServer.MadeHistory(oData.GetString(1), oData.GetDate(6), oData.GetDate(7), adDate, afOpen, afHigh, afLow, afClose, afVolume) Then
                        oReply = ErrorReply(enuNSError.enuInvalidSymbol, oData.GetString(1) & ": unknown symbol")
                    Else
                        oReply.Type = enuDataCommand.enuHistory
                        oReply.SetByte(5, 0)
                        oReply.SetShort(8, CShort(adDate.Length))
                        oReply.SetDateArray(9, adDate)
                        oReply.SetSingleArray(10, afOpen)
                        oReply.SetSingleArray(11, afHigh)
                        oReply.SetSingleArray(12, afLow)
                        oReply.SetSingleArray(13, afClose)
                        oReply.SetSingleArray(14, afVolume)
                    End If

                Case enuDataCommand.enuQuote
                    Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing, afClose() As Single = Nothing, afVolume() As Single = Nothing
                    If Not COmniDataServer.MadeHistory(oData.GetString(1), Date.MinValue, oData.GetDate(5), adDate, afOpen, afHigh, afLow, afClose, afVolume) OrElse adDate.Length = 0 Then
                        oReply = ErrorReply(enuNSError.enuNoDataAvailable, oData.GetString(1) & ": no quote")
                    Else
                        Dim n As Integer = adDate.Length - 1
                        oReply.Type = enuDataCommand.enuQuote
                        oReply.SetSingle(6, afOpen(n)) : oReply.SetSingle(7, afHigh(n)) : oReply.SetSingle(8, afLow(n))
                        oReply.SetSingle(9, afClose(n)) : oReply.SetSingle(10, afVolume(n)) : oReply.SetSingle(12, 0)
                    End If

                Case enuDataCommand.enuMultiQuote
                    Dim asSymbols() As String = oData.GetStringArray(2)
                    Dim abSuccess(asSymbols.Length - 1) As Byte
                    Dim afQuote(4)() As Single
                    For f As Integer = 0 To 4 : ReDim afQuote(f)(asSymbols.Length - 1) : Next
                    For i As Integer = 0 To asSymbols.Length - 1
                        Dim adDate() As Date = Nothing, afOpen() As Single = Nothing, afHigh() As Single = Nothing, afLow() As Single = Nothing, afClose() As Single = Nothing, afVolume() As Single = Nothing
                        If COmniDataServer.MadeHistory(asSymbols(i), Date.MinValue, oData.GetDate(6), adDate, afOpen, afHigh, afLow, afClose, afVolume) AndAlso adDate.Length > 0 Then
                            Dim n As Integer = adDate.Length - 1
                            abSuccess(i) = 1
                            afQuote(0)(i) = afOpen(n) : afQuote(1)(i) = afHigh(n) : afQuote(2)(i) = afLow(n) : afQuote(3)(i) = afClose(n) : afQuote(4)(i) = afVolume(n)
                        End If
                    Next
                    oReply.Type = enuDataCommand.enuMultiQuote
                    oReply.SetByteArray(7, abSuccess)
                    For f As Integer = 0 To 4 : oReply.SetSingleArray(CByte(8 + f), afQuote(f)) : Next

                Case enuDataCommand.enuDataUpdate, enuDataCommand.enuSubscriptionsUpdate
                    Dim dLast As Date = oData.GetDate(enuDataUpdate.enuLastCompleteDate)
                    If oData.Type = enuDataCommand.enuDataUpdate AndAlso oData.GetByte(enuDataUpdate.enuSymbolType) = ZenveLor.enuSymbolType.enuSymbolTypeStock Then
                        sFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "OmniDataServer" & Guid.NewGuid().ToString("N"))).FullName
                        asFiles = COmniDataServer.MakeQuoteFiles(dLast, sFolder, dLast)
                    End If
                    oReply.Type = oData.Type
                    oReply.SetInt(enuDataUpdate.enuNumFiles, asFiles.Length)
                    oReply.SetInt(enuDataUpdate.enuNumBytes, CInt(asFiles.Sum(Function(s) New FileInfo(s).Length)))
                    oReply.SetDate(enuDataUpdate.enuLastCompleteDate, dLast)
                    oReply.SetDate(enuDataUpdate.enuLastUpdatedDate, dLast)
                    oReply.SetShort(enuDataUpdate.enuNumSubscriptions, 0)

                Case enuDataCommand.enuQuery
                    oReply.Type = enuDataCommand.enuNoop
                    oReply.SetDate(1, Now)

                Case Else
                    ' The logout and anything else need no answer.
                    oReply = Nothing
            End Select
            If oReply IsNot Nothing Then oConnection.QueueOutput(oReply)
            ' The update's files follow its reply, in the order the client receives them.
            For Each sFile As String In asFiles
                oConnection.SendFile(sFile, True, False, moFileSender)
            Next
            If sFolder IsNot Nothing Then Directory.Delete(sFolder, True)
        Loop
    End Sub

End Class
