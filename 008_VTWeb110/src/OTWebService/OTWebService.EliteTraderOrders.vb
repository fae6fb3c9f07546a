' Client-side proxy calls for a SOAP service that saves positions and orders and checks a list of
' open positions. Each remote operation is offered three ways: a blocking call, a Begin/End pair,
' and an Async call whose result arrives through a Completed event. Every variant packs its
' arguments into an object array in the declared order of the synchronous method, because the base
' class serializes them using that method's SOAP metadata. The response array holds the Boolean
' result at index 0, followed by the ByRef values. The event-based calls each use their own
' callback field, which is set on first use and routes completion into the matching Completed
' event.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OTWebService
Partial Public Class OTWebService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Overload that starts the save-position call with no user state. The outcome is reported only
    ''' through the EliteTraderSavePositionCompleted event, so a caller must subscribe before the
    ''' call completes in order to see it.
    ''' </summary>
    Public Overloads Sub EliteTraderSavePositionAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBrokerName As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nFundingStyle As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal nEntryPrice As Double, ByVal nExitPrice As Double, ByVal nEntryEquity As Double, ByVal nCloseableQuantity As Single, ByVal nPendingBuyQuantity As Single, ByVal nPendingSellQuantity As Single, ByVal nLastExecutionPrice As Double, ByVal nCurrentPL As Double, ByVal nRealizedPL As Double, ByVal sError As String)
        Me.EliteTraderSavePositionAsync(sDalrizaID, sDalrizaPW, nStrategyID, sBrokerName, sAccountName, sSymbol, nSymbolType, sCountry, sExchange, nFundingStyle, dEntryDate, dExitDate, nEntryPrice, nExitPrice, nEntryEquity, nCloseableQuantity, nPendingBuyQuantity, nPendingSellQuantity, nLastExecutionPrice, nCurrentPL, nRealizedPL, sError, Nothing)
    End Sub
    
    ''' <summary>
    ''' Starts the save-position request without blocking and returns at once. userState travels
    ''' with the request and comes back in the event args, so a handler can tell overlapping calls
    ''' apart. sError is sent by value here, and any value the service returns for it is available
    ''' only inside the results handed to the completed event.
    ''' </summary>
    Public Overloads Sub EliteTraderSavePositionAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBrokerName As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nFundingStyle As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal nEntryPrice As Double, ByVal nExitPrice As Double, ByVal nEntryEquity As Double, ByVal nCloseableQuantity As Single, ByVal nPendingBuyQuantity As Single, ByVal nPendingSellQuantity As Single, ByVal nLastExecutionPrice As Double, ByVal nCurrentPL As Double, ByVal nRealizedPL As Double, ByVal sError As String, ByVal userState As Object)
        ' The callback delegate is created on first use and kept in the field, so later calls
        ' reuse the same delegate.
        If (Me.EliteTraderSavePositionOperationCompleted Is Nothing) Then
            Me.EliteTraderSavePositionOperationCompleted = AddressOf Me.OnEliteTraderSavePositionOperationCompleted
        End If
        ' InvokeAsync looks up the SOAP metadata of the synchronous method named
        ' EliteTraderSavePosition, so this array must list the 22 values in exactly that method's
        ' parameter order. Swapping two values of the same type, such as the entry and exit dates,
        ' would send each one under the other's element name without any error.
        Me.InvokeAsync("EliteTraderSavePosition", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBrokerName, sAccountName, sSymbol, nSymbolType, sCountry, sExchange, nFundingStyle, dEntryDate, dExitDate, nEntryPrice, nExitPrice, nEntryEquity, nCloseableQuantity, nPendingBuyQuantity, nPendingSellQuantity, nLastExecutionPrice, nCurrentPL, nRealizedPL, sError}, Me.EliteTraderSavePositionOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Runs when the base class finishes the save-position request, on the synchronization context
    ''' captured when InvokeAsync was called (for example the UI thread of a forms application). It
    ''' turns the base-class completion data into this operation's own event.
    ''' </summary>
    Private Sub OnEliteTraderSavePositionOperationCompleted(ByVal arg As Object)
        ' VB keeps an event's handler list in a hidden field named with an Event suffix. When
        ' nobody has subscribed, that field is Nothing, and the result is dropped silently,
        ' including any exception carried in Error.
        If (Not (Me.EliteTraderSavePositionCompletedEvent) Is Nothing) Then
            ' The callback registered above receives an InvokeCompletedEventArgs from the base
            ' class, so this cast holds for calls started through InvokeAsync.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are copied straight across. Results holds
            ' the response array with the return value first, but it carries no usable response
            ' when Error is set or Cancelled is true.
            RaiseEvent EliteTraderSavePositionCompleted(Me, New EliteTraderSavePositionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' The attribute sets the SOAPAction and namespaces and selects wrapped literal style, so the
    ''' request body is one element named after the operation with one child element per parameter.
    ''' The Begin and Async variants carry no attribute of their own and reach this metadata through
    ''' the method name.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderSaveOrder", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function EliteTraderSaveOrder(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByRef sError As String) As Boolean
        ' Blocks until the response arrives. Because sError is ByRef, its incoming value is also
        ' sent in the request, and the service's value comes back in the response.
        Dim results() As Object = Me.Invoke("EliteTraderSaveOrder", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError})
        ' The response array puts the Boolean return value at index 0 and the ByRef parameters
        ' after it in declaration order. sError is the only ByRef parameter here, so it is at
        ' index 1. For a response of {False, "text"}, the caller gets False and sError becomes
        ' "text".
        sError = CType(results(1),String)
        ' If this slot were Nothing, CType would yield False rather than throw, so an empty result
        ' reads as failure.
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Starts the same request using the Begin/End pattern and returns the IAsyncResult that
    ''' EndEliteTraderSaveOrder needs. A supplied callback runs when the response is ready, and
    ''' asyncState is handed back through IAsyncResult.AsyncState. sError is only an input on this
    ''' path.
    ''' </summary>
    Public Function BeginEliteTraderSaveOrder(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("EliteTraderSaveOrder", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Must receive the IAsyncResult returned by BeginEliteTraderSaveOrder. EndInvoke waits if the
    ''' call has not finished and rethrows any failure of the request, so sError is assigned only
    ''' when a response was read.
    ''' </summary>
    Public Function EndEliteTraderSaveOrder(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Uses the same unpacking as the blocking call: index 1 holds the returned sError and
        ' index 0 holds the Boolean.
        sError = CType(results(1),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Overload without user state that forwards Nothing. Several concurrent calls made through it
    ''' therefore cannot be told apart by UserState in the completed handler.
    ''' </summary>
    Public Overloads Sub EliteTraderSaveOrderAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String)
        Me.EliteTraderSaveOrderAsync(sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError, Nothing)
    End Sub
    
    ''' <summary>
    ''' Follows the same flow as the save-position version above: the callback is set lazily,
    ''' InvokeAsync is called with the 25 arguments, and the result is delivered through
    ''' EliteTraderSaveOrderCompleted.
    ''' </summary>
    Public Overloads Sub EliteTraderSaveOrderAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String, ByVal userState As Object)
        If (Me.EliteTraderSaveOrderOperationCompleted Is Nothing) Then
            Me.EliteTraderSaveOrderOperationCompleted = AddressOf Me.OnEliteTraderSaveOrderOperationCompleted
        End If
        ' This array must stay in step with EliteTraderSaveOrder's signature. A parameter added
        ' there but not here at the same position would misalign every later value or break the
        ' request.
        Me.InvokeAsync("EliteTraderSaveOrder", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError}, Me.EliteTraderSaveOrderOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Completion handler for EliteTraderSaveOrderAsync. It is reached only through the delegate
    ''' stored on first use, and it runs on the context captured when the call began.
    ''' </summary>
    Private Sub OnEliteTraderSaveOrderOperationCompleted(ByVal arg As Object)
        ' Skips building the event args when no handler is attached, so the outcome of an
        ' unobserved call is lost.
        If (Not (Me.EliteTraderSaveOrderCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The event args receive the raw Results array, with the Boolean result and sError at
            ' indexes 0 and 1 as in the blocking call.
            RaiseEvent EliteTraderSaveOrderCompleted(Me, New EliteTraderSaveOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Second form of the save-order operation, sent under its own SOAPAction and element name. It
    ''' differs from EliteTraderSaveOrder only by the extra nEquity value placed after sExchange.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderSaveOrder2", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function EliteTraderSaveOrder2(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByRef sError As String) As Boolean
        ' nEquity sits at index 10, between sExchange and dOrderDate. The Begin and Async variants
        ' repeat this 26-element order and must change together with this signature.
        Dim results() As Object = Me.Invoke("EliteTraderSaveOrder2", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError})
        ' sError is the only ByRef parameter, so it comes back at index 1 with the Boolean result
        ' at index 0.
        sError = CType(results(1),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Begin half of the pattern for the second form. The IAsyncResult it returns is meant for
    ''' EndEliteTraderSaveOrder2, which reads the Boolean and sError from it.
    ''' </summary>
    Public Function BeginEliteTraderSaveOrder2(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("EliteTraderSaveOrder2", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Waits for the call begun by BeginEliteTraderSaveOrder2 if it is still running and rethrows a
    ''' failed request's exception. Otherwise it sets sError from index 1 and returns index 0.
    ''' </summary>
    Public Function EndEliteTraderSaveOrder2(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        sError = CType(results(1),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Forwards a Nothing user state to the full overload below.
    ''' </summary>
    Public Overloads Sub EliteTraderSaveOrder2Async(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String)
        Me.EliteTraderSaveOrder2Async(sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError, Nothing)
    End Sub
    
    ''' <summary>
    ''' Event-based start for the second form. Completion is raised as
    ''' EliteTraderSaveOrder2Completed through this form's own callback field, so handlers of the
    ''' other save-order events never see it.
    ''' </summary>
    Public Overloads Sub EliteTraderSaveOrder2Async(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String, ByVal userState As Object)
        If (Me.EliteTraderSaveOrder2OperationCompleted Is Nothing) Then
            Me.EliteTraderSaveOrder2OperationCompleted = AddressOf Me.OnEliteTraderSaveOrder2OperationCompleted
        End If
        ' Sends the same 26 values in the same order as the blocking call, with nEquity at index
        ' 10.
        Me.InvokeAsync("EliteTraderSaveOrder2", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError}, Me.EliteTraderSaveOrder2OperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Converts the base-class completion data for the second form into
    ''' EliteTraderSaveOrder2CompletedEventArgs and raises the event only when a handler exists.
    ''' </summary>
    Private Sub OnEliteTraderSaveOrder2OperationCompleted(ByVal arg As Object)
        If (Not (Me.EliteTraderSaveOrder2CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent EliteTraderSaveOrder2Completed(Me, New EliteTraderSaveOrder2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Third form of the save-order operation. It adds bInPosition before nEquity, giving 27
    ''' request values, and again returns a Boolean plus sError.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderSaveOrder3", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function EliteTraderSaveOrder3(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal bInPosition As Boolean, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByRef sError As String) As Boolean
        ' Order check for this form: index 9 is sExchange, 10 is bInPosition, 11 is nEquity and 12
        ' is dOrderDate. The Begin and Async arrays repeat exactly this sequence.
        Dim results() As Object = Me.Invoke("EliteTraderSaveOrder3", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, bInPosition, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError})
        ' sError is at index 1 and the result at index 0, the same layout as the other save-order
        ' forms, because bInPosition and nEquity are input-only.
        sError = CType(results(1),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Begin half for the third form, whose IAsyncResult goes to EndEliteTraderSaveOrder3. A
    ''' supplied callback runs once the response is ready, so calling the End method from inside it
    ''' does not block.
    ''' </summary>
    Public Function BeginEliteTraderSaveOrder3(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal bInPosition As Boolean, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("EliteTraderSaveOrder3", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, bInPosition, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' EndInvoke blocks until the third-form call completes and throws if the call failed, so
    ''' sError is set only when a response was read.
    ''' </summary>
    Public Function EndEliteTraderSaveOrder3(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        sError = CType(results(1),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Forwards a Nothing user state to the full overload below.
    ''' </summary>
    Public Overloads Sub EliteTraderSaveOrder3Async(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal bInPosition As Boolean, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String)
        Me.EliteTraderSaveOrder3Async(sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, bInPosition, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError, Nothing)
    End Sub
    
    ''' <summary>
    ''' Event-based start for the third form. It sets this form's own callback field on first use
    ''' before calling InvokeAsync.
    ''' </summary>
    Public Overloads Sub EliteTraderSaveOrder3Async(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal bInPosition As Boolean, ByVal nEquity As Double, ByVal dOrderDate As Date, ByVal nOrderType As Short, ByVal nOrderAction As Short, ByVal nTimeInForce As Short, ByVal nFundingStyle As Short, ByVal nOrderEvent As Short, ByVal nQuantity As Single, ByVal nLimitPrice As Double, ByVal nStopPrice As Double, ByVal nTrailOffset As Double, ByVal nCommission As Double, ByVal dExecutionDate As Date, ByVal nExecutionPrice As Double, ByVal sMessage As String, ByVal sError As String, ByVal userState As Object)
        If (Me.EliteTraderSaveOrder3OperationCompleted Is Nothing) Then
            Me.EliteTraderSaveOrder3OperationCompleted = AddressOf Me.OnEliteTraderSaveOrder3OperationCompleted
        End If
        ' The 27 values must match EliteTraderSaveOrder3's parameter order exactly, including
        ' bInPosition at index 10.
        Me.InvokeAsync("EliteTraderSaveOrder3", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, sOrderNumber, sSymbol, nSymbolType, sCountry, sExchange, bInPosition, nEquity, dOrderDate, nOrderType, nOrderAction, nTimeInForce, nFundingStyle, nOrderEvent, nQuantity, nLimitPrice, nStopPrice, nTrailOffset, nCommission, dExecutionDate, nExecutionPrice, sMessage, sError}, Me.EliteTraderSaveOrder3OperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Raises EliteTraderSaveOrder3Completed with the base-class results, but only when a handler
    ''' is attached.
    ''' </summary>
    Private Sub OnEliteTraderSaveOrder3OperationCompleted(ByVal arg As Object)
        If (Not (Me.EliteTraderSaveOrder3CompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent EliteTraderSaveOrder3Completed(Me, New EliteTraderSaveOrder3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends an ETPosition array in lOTPositions and receives an ETPosition array back through
    ''' lAbandonedPositions, alongside a Boolean result and sError.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderVerifyOpenPositions", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function EliteTraderVerifyOpenPositions(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal lOTPositions() As ETPosition, ByRef lAbandonedPositions() As ETPosition, ByRef sError As String) As Boolean
        ' Both ByRef parameters are also serialized into the request, so whatever
        ' lAbandonedPositions and sError hold on entry is sent to the service.
        Dim results() As Object = Me.Invoke("EliteTraderVerifyOpenPositions", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, lOTPositions, lAbandonedPositions, sError})
        ' With two ByRef parameters, the response array has three slots in declaration order:
        ' index 0 is the Boolean, index 1 is lAbandonedPositions and index 2 is sError. A response
        ' of {True, an empty ETPosition array, ""} leaves the caller with True, zero positions and
        ' an empty sError.
        lAbandonedPositions = CType(results(1),ETPosition())
        ' If sError were moved before lAbandonedPositions in the signature, these two indexes
        ' would swap, and the CType calls here and in the End method would throw an
        ' InvalidCastException at run time.
        sError = CType(results(2),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Begin half of the position check. Both ByRef values become plain inputs here, and their
    ''' returned values can be obtained only through EndEliteTraderVerifyOpenPositions.
    ''' </summary>
    Public Function BeginEliteTraderVerifyOpenPositions(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal lOTPositions() As ETPosition, ByVal lAbandonedPositions() As ETPosition, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("EliteTraderVerifyOpenPositions", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, lOTPositions, lAbandonedPositions, sError}, callback, asyncState)
    End Function
    
    ''' <summary>
    ''' Waits for the position check started by BeginEliteTraderVerifyOpenPositions and rethrows if
    ''' the request failed. Otherwise it unpacks the results using the same three-slot layout as the
    ''' blocking call.
    ''' </summary>
    Public Function EndEliteTraderVerifyOpenPositions(ByVal asyncResult As System.IAsyncResult, ByRef lAbandonedPositions() As ETPosition, ByRef sError As String) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        lAbandonedPositions = CType(results(1),ETPosition())
        sError = CType(results(2),String)
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Forwards a Nothing user state to the full overload below.
    ''' </summary>
    Public Overloads Sub EliteTraderVerifyOpenPositionsAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal lOTPositions() As ETPosition, ByVal lAbandonedPositions() As ETPosition, ByVal sError As String)
        Me.EliteTraderVerifyOpenPositionsAsync(sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, lOTPositions, lAbandonedPositions, sError, Nothing)
    End Sub
    
    ''' <summary>
    ''' Event-based start of the position check. The callback field is set on first use, and
    ''' completion is routed to OnEliteTraderVerifyOpenPositionsOperationCompleted.
    ''' </summary>
    Public Overloads Sub EliteTraderVerifyOpenPositionsAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal lOTPositions() As ETPosition, ByVal lAbandonedPositions() As ETPosition, ByVal sError As String, ByVal userState As Object)
        If (Me.EliteTraderVerifyOpenPositionsOperationCompleted Is Nothing) Then
            Me.EliteTraderVerifyOpenPositionsOperationCompleted = AddressOf Me.OnEliteTraderVerifyOpenPositionsOperationCompleted
        End If
        ' The eight values follow EliteTraderVerifyOpenPositions' parameter order, with
        ' lOTPositions at index 5, lAbandonedPositions at 6 and sError at 7.
        Me.InvokeAsync("EliteTraderVerifyOpenPositions", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBroker, sAccountName, lOTPositions, lAbandonedPositions, sError}, Me.EliteTraderVerifyOpenPositionsOperationCompleted, userState)
    End Sub
    
End Class

End Namespace
