' Runs CWebComm against a local web service host that serves the messages and earnings read from
' an XML file written by the constructor. Each test gets a fresh instance, so each test has its
' own folder and its own host. The host must start before Database\VTWeb.INI is written, because
' the INI's URL comes from the started host. Dispose stops the host after each test. MainWindow
' answers the window calls that CheckForNewMessages makes, reporting 800 by 600 at the origin.
Imports System.IO
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor

''' <summary>
''' CWebComm's jobs against the web service's stand-in, which each test starts on 127.0.0.1 at a
''' free port; the program folder's Database\VTWeb.INI points the client at it.
''' </summary>
Public Class WebCommTests
    Implements IDisposable

    ''' <summary>
    ''' Customer number shared by the XML rows and the calls below; the row with CustNum 99 belongs
    ''' to another customer.
    ''' </summary>
    Private Const CUST_NUM As Integer = 1234

    Private ReadOnly msDir As String
    Private ReadOnly moService As OTWebServiceStandIn.OTWebServiceHost

    Public Sub New()
        ' A GUID-named folder keeps repeated or parallel runs from sharing files.
        msDir = Path.Combine(Path.GetTempPath(), "vtweb-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        ' There are two messages for CUST_NUM, one already read, so NewMessagesAreNotified expects
        ' a count of 1.
        File.WriteAllText(Path.Combine(msDir, "OTWebService.xml"), String.Join(vbLf, New String() {
            "<OTWebService>",
            "  <Message CustNum=""" & CUST_NUM & """ Type=""2"" Text=""Your subscription renews soon"" />",
            "  <Message CustNum=""" & CUST_NUM & """ Type=""3"" Read=""true"" Text=""Read before"" />",
            "  <Message CustNum=""99"" Type=""4"" Text=""Another customer's"" />",
            "  <Earnings Symbol=""IBM"" Posted=""2024-01-05"" Expected=""2024-01-25"" Estimate=""3.25"" />",
            "</OTWebService>"}))
        ' Port 0 lets the host take a free port; moService.Url carries the port it took.
        moService = New OTWebServiceStandIn.OTWebServiceHost(0, Path.Combine(msDir, "OTWebService.xml"))
        File.WriteAllText(Path.Combine(msDir, "Database", "VTWeb.INI"), "[URLs]" & vbCrLf & "OTWebService=" & moService.Url & vbCrLf)
        ' Sets the program folder to the temporary folder, where the INI just written sits.
        VelnoMex.modAppUtils.AppPath = msDir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moService.Dispose()
    End Sub

    <Fact>
    Public Sub LicenceChecksAreRefused()
        Using oWeb As New VTWeb110.CWebComm()
            Dim sKey As String = Nothing
            Dim abValid() As Boolean = Nothing

            ' HasBrokerageAgreement answers yes when the service can't be reached: no is the service's.
            Assert.False(oWeb.HasBrokerageAgreement("user", "password"))
            Assert.False(oWeb.GetBrokerageKey("user", "password", sKey))
            Assert.True(String.IsNullOrEmpty(sKey))
            ' Two keys are passed, so abValid is expected to hold one False per key.
            Assert.False(oWeb.CheckCDKeys(New String() {"AAAA-BBBB", "CCCC-DDDD"}, 7, abValid))
            Assert.Equal(New Boolean() {False, False}, abValid)
        End Using
    End Sub

    <Fact>
    Public Sub NewMessagesAreNotified()
        Using oWeb As New VTWeb110.CWebComm()
            oWeb.CheckForNewMessages(CType(New MainWindow(GetType(IOTSignalWatch)).GetTransparentProxy(), IOTSignalWatch),
                                     Path.Combine(msDir, "VT.otd"), "http://messages.example/?cust=", CUST_NUM)
        End Using
        ' Runs pending window messages before the open notice form is looked up; Single fails
        ' unless exactly one is open.
        Application.DoEvents()

        Dim oNotice As VTWeb110.frmMessageNotify = Application.OpenForms.OfType(Of VTWeb110.frmMessageNotify)().Single()
        Try
            Dim sText As String = String.Join(vbLf, oNotice.Controls.Cast(Of Control)().Select(Function(o) o.Text))
            Assert.Equal("1 new subscription message(s)" & vbLf & "Open the message center", sText)
            ' The notice sits at the window's bottom-right corner: a form 200 wide has its left
            ' edge at 800 - 200 = 600.
            Assert.Equal(New Drawing.Point(800 - oNotice.Width, 600 - oNotice.Height), oNotice.Location)
        Finally
            ' Closing in Finally keeps a failed assertion from leaving the form open, which would
            ' break a later Single.
            oNotice.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EarningsCalendarIsFetched()
        Using oWeb As New VTWeb110.CWebComm()
            Dim asSymbol() As String = Nothing, adPosted() As Date = Nothing, adExpected() As Date = Nothing
            Dim afEstimate() As Single = Nothing, dLastPost As Date, sError As String = Nothing

            ' Asks from 1 January 2024; the IBM row, posted 5 January, is returned, and its posted
            ' date becomes dLastPost.
            Assert.True(oWeb.GetEarningsCalendar(CUST_NUM, #1/1/2024#, asSymbol, adPosted, adExpected, afEstimate, dLastPost, sError))
            Assert.Equal(New String() {"IBM"}, asSymbol)
            Assert.Equal(New Date() {#1/25/2024#}, adExpected)
            Assert.Equal(New Single() {3.25F}, afEstimate)
            Assert.Equal(#1/5/2024#, dLastPost)
        End Using
    End Sub

    ''' <summary>
    ''' The program's main window as CheckForNewMessages asks for it: IOTSignalWatch hands out the
    ''' window's IWindowInfo, 800 by 600 at the screen's origin.
    ''' </summary>
    Private Class MainWindow
        Inherits RealProxy

        Public Sub New(ByVal oType As Type)
            MyBase.New(oType)
        End Sub

        Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
            Dim oCall As IMethodCallMessage = CType(oMessage, IMethodCallMessage)
            Dim aoArgs() As Object = oCall.Args
            Dim oReturn As Object = Nothing

            Select Case oCall.MethodName
                ' MainWindowDetails hands back its window through its first argument, so a proxy
                ' for IWindowInfo is stored in the argument array returned below.
                Case "MainWindowDetails" : aoArgs(0) = New MainWindow(GetType(IWindowInfo)).GetTransparentProxy()
                Case "get_Left", "get_Top" : oReturn = 0
                Case "get_Width" : oReturn = 800
                Case "get_Height" : oReturn = 600
                ' Any other call throws, so the test fails if the code asks the window for
                ' anything else.
                Case Else : Throw New NotSupportedException(oCall.MethodName)
            End Select
            ' The argument array goes back as the out arguments, which carries MainWindowDetails'
            ' result to the caller.
            Return New ReturnMessage(oReturn, aoArgs, aoArgs.Length, oCall.LogicalCallContext, oCall)
        End Function
    End Class

End Class
