Imports System.Threading

''' <summary>
''' The session a client opens (sConfigName "NIRVMULTI": it connects to sFIXIP:nFIXPort and logs
''' on as sUserID), or the file log that a session writes (sConfigName "LOGSERVER": under
''' sRootLogPath, in sLogDir). The session's identities and timings are fixed here.
''' </summary>
Partial Public Class CFixServer
    Private Const LOGSERVER As String = "LOGSERVER"

    Public Sub New(ByVal sConfigName As String, ByVal sRootPath As String, ByVal sRootLogPath As String, ByVal sLogDir As String, ByVal bFileLog As Boolean,
                   ByVal sFIXIP As String, ByVal nFIXPort As Integer, ByVal bGXisIB As Boolean, ByVal sUserID As String, ByVal sPassword As String, ByVal bRepLogin As Boolean)
        msConfigName = sConfigName
        ROOTPATH = sRootPath
        ROOTLOGPATH = sRootLogPath
        msLogDir = sLogDir
        mbFileLog = bFileLog
        FIXIP = sFIXIP
        manFIXPORT = New Integer() {nFIXPort}
        mbGXisIB = bGXisIB
        mnDOTYPE = If(sConfigName = LOGSERVER, enuDoType.enuFileLog, enuDoType.enuTCPConnect)
        mbAllowConnect = (mnDOTYPE = enuDoType.enuTCPConnect)

        FIXVERSION = "4.2"
        SENDERCOMPANYID = "CLIENT"
        SENDERSUBID = If(sUserID, "")
        TARGETCOMPID = sConfigName
        ONBEHALFOFCOMPID = ""
        CANADACLIENTID = ""
        PASSWORD = ""
        HEARTBEATINTERVAL = 30
        mnSocketSendTimeout = 10000
        mnSocketReceiveTimeout = 10000
        madMessageLoopSpeed = New TimeSpan(99) {}

        moLockConnections = New ReaderWriterLockSlim
        mcolConnections = New SortedList(Of String, CFixConnection)
        moRcvdLock = New ReaderWriterLockSlim
        moRcvdSignal = New AutoResetEvent(False)
        moLogLock = New ReaderWriterLockSlim
        moLogSignal = New AutoResetEvent(False)
        moFuturesSymbolsLock = New ReaderWriterLockSlim
        mcolFuturesSymbols = New Dictionary(Of String, CFixFuturesSymbol)

        Init(If(sUserID, ""), If(sPassword, ""), bRepLogin)
    End Sub
End Class
