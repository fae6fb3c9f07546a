' Handles the history-server connection. It requests geometry history for a list of server symbol
' ids, decodes each answer record into CGeometryData and CSymbolClockData objects, and raises them
' on moAPI. Requesting, cancelling and parsing input all hold the same writer lock, so they never
' overlap. mbHistStarted decides which records turn into events: a 32 record opens a history, and
' a 33 or 1 record closes it. Only type 9 records and a new connection refresh mdLastTimeUpdate,
' and DoEvents disconnects once that time is more than 30 seconds old.
Imports MelvaVik
Imports ObviRia
Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modBaseTypes
Imports ObviRia.modBinTools

Imports System.Net.Sockets
Imports System.Threading
Imports System.Runtime.InteropServices

<ComVisible(False)> _
Friend Class CGeometryHistory
Inherits CConnectionHandler

   Private moLogin As CLogin
   Private moDistribution As CGeometryUpdate

   Private mtSettings As tTransformSettings

   ''' <summary>
   ''' Every method here takes only the writer side, so the lock behaves as a plain exclusive lock.
   ''' </summary>
   Private moHistLock As ReaderWriterLock = New ReaderWriterLock
   ''' <summary>
   ''' These are the server ids of the last request. The mask bits of each 34 record are matched to
   ''' this list by position.
   ''' </summary>
   Private manSymbolId() As Integer
   Private mnPeriodicity As enuPeriodicity
   Private mnCompression As Short
   Private mdLastTimeUpdate As Date

   Private mbHistStarted As Boolean

   Public Sub New(ByVal oCommManager As CCommManager, ByVal oAPI As CServerScanAPI, ByVal oLogin As CLogin, ByVal oDistribution As CGeometryUpdate)
   MyBase.New(oCommManager, oAPI, "HistoryAPI")

      moLogin = oLogin
      moDistribution = oDistribution
   End Sub

   Public Overloads Sub Initialize(ByVal sHost As String, ByVal nPort As Integer)
      MyBase.Initialize(sHost, nPort, 1000)
   End Sub

   Public Overloads Overrides Sub Connect()
      MyBase.Connect()

      ' Starting the clock here gives the server 30 seconds before DoEvents treats silence as a
      ' timeout.
      mdLastTimeUpdate = Now

      moConnection.ConnectTimeout = moLogin.ConnectTimeout
      ' The input buffer limit is 2 * 1024 * 1024 = 2097152 bytes.
      moConnection.MaxInputBufferSize = 2 * 1024 * 1024
   End Sub

   Public Sub CancelGeometryHistory()
      Try
         moHistLock.AcquireWriterLock(-1)

         ' Exit Sub inside the Try still runs Finally, so the lock is released.
         If mbConnected = False Then Exit Sub

         Dim oData As New CBinaryData
         With oData
            .Type = 37
            .SetInt(1, moLogin.HistServerCookie)
         End With

         moConnection.QueueOutput(oData)
         moConnection.FlushOutput()

         moConnection.Reset(True)

      Catch Ex As Exception
         Call CFileLog.LogException(Ex)

         Throw Ex
      Finally
         moHistLock.ReleaseWriterLock()
      End Try
   End Sub

   ''' <summary>
   ''' anSymbolId holds server ids (CGeometryUpdate.FixSymbolsList). The request carries the transform
   ''' set by SetTransform; the answer is a 32 record, then 34 records, then 33.
   ''' </summary>
   Public Sub RequestGeometryHistory(ByRef anSymbolId() As Integer, ByVal nCount As Integer, ByVal dBeginDate As Date, ByVal dEndDate As Date, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
      Try
         moHistLock.AcquireWriterLock(-1)

         If mbConnected = False Then Exit Sub

         manSymbolId = anSymbolId
         mnPeriodicity = nPeriodicity
         mnCompression = nCompression
         ' The flag is cleared so that any 34 or 33 record arriving before this request's 32
         ' record is ignored.
         mbHistStarted = False

         Dim oData As New CBinaryData
         With oData
            .Type = enuScanData.enuGetHistory
            .SetInt(enuGetHistory.enuCookie, moLogin.HistServerCookie)
            .SetByte(enuGetHistory.enuPeriodicity, CByte(nPeriodicity))
            .SetByte(enuGetHistory.enuCompression, CByte(nCompression))
            .SetIntArray(enuGetHistory.enuListSymbolId, anSymbolId)
            ' CShort throws when nCount is above 32767 (for example 40000). The exception is
            ' logged and rethrown, and nothing is sent.
            .SetShort(enuGetHistory.enuCount, CShort(nCount))
            ' Dates go out as UTC, and ProcessClientData converts answer dates back to local time.
            .SetDate(enuGetHistory.enuBeginDate, dBeginDate.ToUniversalTime)
            .SetDate(enuGetHistory.enuEndDate, dEndDate.ToUniversalTime)
            .SetByte(enuGetHistory.enuTrHeight, mtSettings.byHeight)
            .SetByte(enuGetHistory.enuTrRadius, mtSettings.byRadius)
            .SetByte(enuGetHistory.enuTrBodyColor, mtSettings.byBodyColor)
            .SetByte(enuGetHistory.enuTrRoofColor, mtSettings.byRoofColor)
            .SetByte(enuGetHistory.enuTrClockLeading, mtSettings.byClockLeading)
            .SetByte(enuGetHistory.enuTrClockTrend, mtSettings.byClockTrend)
         End With

         moConnection.QueueOutput(oData)
         moConnection.FlushOutput()

      Catch Ex As Exception
         Call CFileLog.LogException(Ex)

         Throw Ex
      Finally
         moHistLock.ReleaseWriterLock()
      End Try
   End Sub

   Public Sub SetTransform(ByRef tSettings As tTransformSettings)
      ' No lock is taken here. The settings apply to the next RequestGeometryHistory, not to one
      ' already sent.
      mtSettings = tSettings
   End Sub

   Public Overrides Sub ProcessClientData(ByVal oConnection As CConnection)
      Dim oData As CBinaryData = Nothing

      Try
         moHistLock.AcquireWriterLock(-1)

         If mbConnected = False Then Exit Sub

         ' All queued input is drained while the lock is held.
         While oConnection.GetInput(oData, True)
            Select Case oData.Type
               Case 1
                  Dim nError As enuNSError = CType(oData.GetByte(1), enuNSError)
                  Dim sDescription As String = oData.GetString(2)

                  moAPI.RaiseError(nError, sDescription)

                  ' An error record ends the current history. The completion uses the stored
                  ' request values because the record carries none.
                  moAPI.RaiseGeometryHistoryCompleted(mnPeriodicity, mnCompression)

                  mbHistStarted = False

               Case 32
                  mbHistStarted = True

               Case 34
                  If mbHistStarted = False Then Exit Select

                  Dim nPeriodicity As enuPeriodicity = CType(oData.GetByte(2), enuPeriodicity)
                  Dim nCompression As Short = oData.GetByte(3)
                  Dim dDateTime As Date = oData.GetDate(12)
                  ' The date is converted to local time, and FixDate then drops the fraction of a
                  ' second.
                  dDateTime = FixDate(dDateTime.ToLocalTime)
                  Dim nSymbolCount As Short = oData.GetShort(11)
                  Dim anData() As Byte = oData.GetByteArray(16)
                  Dim anClockLead() As Single = oData.GetSingleArray(17)
                  Dim anClockTrend() As Single = oData.GetSingleArray(18)
                  Dim bLastOfSlice As Boolean = oData.GetByte(19) <> 0
                  ' There is one mask bit per requested id, in request order. Each set bit uses
                  ' the next slot: 4 bytes of anData plus one clock lead and one clock trend
                  ' value.
                  Dim anMask() As Boolean = oData.GetBitArray(9)

                  If manSymbolId Is Nothing OrElse nSymbolCount < 0 OrElse anMask Is Nothing OrElse anData Is Nothing _
                     OrElse anClockLead Is Nothing OrElse anClockTrend Is Nothing Then Exit Select
                  If anMask.Length < manSymbolId.Length Then Exit Select

                  ' With nSymbolCount 0 these arrays are empty, the loop stops at the first set
                  ' bit, and no event is raised.
                  Dim atData(nSymbolCount - 1) As tGeometry
                  Dim atSymClock(nSymbolCount - 1) As tSymbolClock

                  Dim nSymbol As Integer = 0
                  Dim nSlot As Integer = 0
                  Dim i As Integer

                  ' Example: ids {A,B,C}, mask {True,False,True}, nSymbolCount 2. A reads bytes
                  ' 0-3 and C reads bytes 4-7. If C has no client id, slot 1 is still used up,
                  ' nSymbol ends at 1, and the arrays are trimmed to one element.
                  For i = 0 To manSymbolId.Length - 1
                     If anMask(i) Then
                        ' Short input ends the loop early, and the symbols already decoded are
                        ' still raised.
                        If nSlot >= nSymbolCount OrElse nSlot >= anClockLead.Length OrElse nSlot >= anClockTrend.Length _
                           OrElse (nSlot + 1) * 4 > anData.Length Then Exit For
                        atData(nSymbol).lSymbolId = moDistribution.SymbolIdSrvToClient(manSymbolId(i))
                        ' A server id that maps to client id 0 is skipped, but its slot is still
                        ' counted.
                        If atData(nSymbol).lSymbolId <> 0 Then
                           atData(nSymbol).Unpack(anData, nSlot * 4)
                           atSymClock(nSymbol).fClockLeading = anClockLead(nSlot)
                           atSymClock(nSymbol).fClockTrend = anClockTrend(nSlot)
                           nSymbol += 1
                        End If
                        nSlot += 1
                     End If
                  Next

                  If nSymbol > 0 Then
                     If nSymbol <> atData.Length Then
                        ReDim Preserve atData(nSymbol - 1)
                        ReDim Preserve atSymClock(nSymbol - 1)
                     End If

                     Dim oGeometry As New CGeometryData(atData, nSymbol)
                     Dim oSymClock As New CSymbolClockData(atSymClock, nSymbol)

                     ' Periodicity and compression come from the record, not from the request.
                     moAPI.RaiseGeometryHistory(nPeriodicity, nCompression, dDateTime, oGeometry, oSymClock, bLastOfSlice)
                  End If

               Case 33
                  If mbHistStarted = False Then Exit Select

                  Dim nPeriodicity As enuPeriodicity = CType(oData.GetByte(2), enuPeriodicity)
                  Dim nCompression As Short = oData.GetByte(3)

                  moAPI.RaiseGeometryHistoryCompleted(nPeriodicity, nCompression)

                  mbHistStarted = False

               Case 9
                  mdLastTimeUpdate = Now
            End Select

            ' The 1 ms pause happens while the lock is still held, so a long burst delays any
            ' request or cancel waiting for it.
            Thread.Sleep(1)
         End While

      Catch Ex As Exception
         ' Unlike the request methods, parsing errors are logged and not rethrown.
         Call CFileLog.LogException(Ex)
      Finally
         moHistLock.ReleaseWriterLock()
      End Try
   End Sub

   Public Overrides Sub DoEvents(ByVal oThread As CThread)
      If mbConnected = False Then Exit Sub

      ' Example: if the last type 9 record came 31 seconds ago, the handler disconnects and
      ' reports enuTimeout. DoEvents does not take the history lock.
      If DateDiff(DateInterval.Second, mdLastTimeUpdate, Now) > 30 Then
         If mbConnected Then
            Disconnect()

            moAPI.OnConnectionDisconnected(Me, enuNSError.enuTimeout)
         End If
         Exit Sub
      End If
   End Sub

   Public Overrides Sub OnClientConnectionConnected(ByVal oConnection As CConnection)
      MyBase.OnClientConnectionConnected(oConnection)

      moAPI.OnConnectionConnected(Me)

      mdLastTimeUpdate = Now

      CFileLog.LogInfo("MWAPI", "Connection to History server succeeded.")
   End Sub

   Public Overrides Sub OnClientConnectionDisconnected(ByVal oConnection As CConnection)
      MyBase.OnClientConnectionDisconnected(oConnection)

      ' An unfinished history is dropped without raising a completion event.
      mbHistStarted = False
   End Sub

   Public Shared Function FixDate(ByVal dDate As Date) As Date
      ' The result is cut to whole seconds with an unspecified Kind. For example, 10:15:30.750
      ' becomes 10:15:30.
      Return New Date(dDate.Year, dDate.Month, dDate.Day, dDate.Hour, dDate.Minute, dDate.Second)
   End Function

End Class
