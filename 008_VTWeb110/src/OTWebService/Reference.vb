' Client-side SOAP proxy that lets the program call remote trade-strategy operations and carries
' the data and completion types those calls exchange. Each remote operation comes in three forms,
' and all three share the same operation name string and parameter order: a blocking call through
' Invoke, a Begin/End pair on IAsyncResult, and an event-based Async call that reports through a
' Completed event. In every form the server's reply is an object array with the return value at
' index 0 and any ByRef values after it, in declaration order. CStrategyName and ETPosition are
' XML-serialized data holders, and the CompletedEventArgs classes expose typed results from that
' array.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OTWebService
    
    Partial Public Class OTWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate for the event-based strategy query. It starts as Nothing and is
        ''' created on the first Async call, then reused for every later call, so each operation
        ''' needs only one delegate for its whole lifetime. The fields below follow the same
        ''' pattern, one per operation.
        ''' </summary>
        Private EliteTraderStrategyHasNonSimulatedTradesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderStrategyTradeCountOfFundingStyleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderStrategyTradeCountNotOfFundingStyleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderStrategyTotalTradeCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderDeleteSimulationRecordsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Raised once for each event-based call after the reply arrives, fails or is cancelled.
        ''' Handlers must read the event arguments' Error and Cancelled before reading any result.
        ''' </summary>
        Public Event EliteTraderVerifyOpenPositionsCompleted As EliteTraderVerifyOpenPositionsCompletedEventHandler
        
        Public Event EliteTraderStrategyHasNonSimulatedTradesCompleted As EliteTraderStrategyHasNonSimulatedTradesCompletedEventHandler
        
        Public Event EliteTraderStrategyTradeCountOfFundingStyleCompleted As EliteTraderStrategyTradeCountOfFundingStyleCompletedEventHandler
        
        Public Event EliteTraderStrategyTradeCountNotOfFundingStyleCompleted As EliteTraderStrategyTradeCountNotOfFundingStyleCompletedEventHandler
        
        Public Event EliteTraderStrategyTotalTradeCountCompleted As EliteTraderStrategyTotalTradeCountCompletedEventHandler
        
        Public Event EliteTraderDeleteSimulationRecordsCompleted As EliteTraderDeleteSimulationRecordsCompletedEventHandler
        
        ''' <summary>
        ''' Receives the raw InvokeCompletedEventArgs that the protocol base passes as Object. It
        ''' repackages them as the typed args for the event.
        ''' </summary>
        Private Sub OnEliteTraderVerifyOpenPositionsOperationCompleted(ByVal arg As Object)
            ' EliteTraderVerifyOpenPositionsCompletedEvent is the backing delegate field that VB
            ' creates for the event. Checking it first means that when no handler is attached, no
            ' event args are built and nothing is raised.
            If (Not (Me.EliteTraderVerifyOpenPositionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderVerifyOpenPositionsCompleted(Me, New EliteTraderVerifyOpenPositionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' With Literal use and Wrapped style, the request is one element named after the
        ''' operation, holding the parameters as child elements in the given namespace, and the
        ''' reply is wrapped the same way. The action and namespaces must match the server exactly,
        ''' or it will not recognise the message.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderStrategyHasNonSimulatedTrades", _
            RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderStrategyHasNonSimulatedTrades(ByVal nStrategyID As Integer) As Boolean
            ' Blocks until the reply arrives. The string names this .NET method, and the base
            ' class uses it to find the SOAP attribute above. A SOAP fault or transport error
            ' comes back as an exception, not as False.
            Dim results() As Object = Me.Invoke("EliteTraderStrategyHasNonSimulatedTrades", New Object() {nStrategyID})
            ' The reply has no ByRef values, so only index 0 is used. For example, a reply of
            ' {True} for strategy 42 returns True.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. It passes the synchronous method's name so
        ''' that the same SOAP metadata applies. The caller must later pass the returned
        ''' IAsyncResult to the matching End method.
        ''' </summary>
        Public Function BeginEliteTraderStrategyHasNonSimulatedTrades(ByVal nStrategyID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderStrategyHasNonSimulatedTrades", New Object() {nStrategyID}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for the reply if it has not arrived yet, and rethrows any failure from the call.
        ''' Call it once for each Begin.
        ''' </summary>
        Public Function EndEliteTraderStrategyHasNonSimulatedTrades(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes no user state. Because of that, this call cannot be
        ''' told apart from others in the Completed handler or targeted by CancelAsync.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyHasNonSimulatedTradesAsync(ByVal nStrategyID As Integer)
            Me.EliteTraderStrategyHasNonSimulatedTradesAsync(nStrategyID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based form. The result is delivered through the Completed event rather than
        ''' returned here. The userState is handed back in the event args and is the key CancelAsync
        ''' uses to cancel this particular call.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyHasNonSimulatedTradesAsync(ByVal nStrategyID As Integer, ByVal userState As Object)
            ' The delegate is created lazily and cached in the field, so repeated calls reuse one
            ' instance instead of allocating a new one each time.
            If (Me.EliteTraderStrategyHasNonSimulatedTradesOperationCompleted Is Nothing) Then
                Me.EliteTraderStrategyHasNonSimulatedTradesOperationCompleted = AddressOf Me.OnEliteTraderStrategyHasNonSimulatedTradesOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderStrategyHasNonSimulatedTrades", New Object() {nStrategyID}, Me.EliteTraderStrategyHasNonSimulatedTradesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the base class finishes the event-based call, and turns its untyped completion
        ''' data into this operation's typed event.
        ''' </summary>
        Private Sub OnEliteTraderStrategyHasNonSimulatedTradesOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderStrategyHasNonSimulatedTradesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderStrategyHasNonSimulatedTradesCompleted(Me, New EliteTraderStrategyHasNonSimulatedTradesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same Literal/Wrapped binding as the other operations. The parameter names and their
        ''' order form the wire contract, so renaming or reordering them changes the request the
        ''' server receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderStrategyTradeCountOfFundingStyle", _
            RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderStrategyTradeCountOfFundingStyle(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByRef nTradeCount As Integer, ByRef sError As String) As Boolean
            ' The ByRef parameters are also sent in the request, with their current values, before
            ' they are overwritten from the reply.
            Dim results() As Object = Me.Invoke("EliteTraderStrategyTradeCountOfFundingStyle", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError})
            ' The reply array's order follows the signature: the return value first, then
            ' nTradeCount, then sError. For example, a reply of {False, 0, "message"} sets
            ' nTradeCount to 0 and sError to "message", and returns False.
            nTradeCount = CType(results(1),Integer)
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Here nTradeCount and sError are ByVal and only fill the request. Their returned values
        ''' come back only through the ByRef parameters of the End method.
        ''' </summary>
        Public Function BeginEliteTraderStrategyTradeCountOfFundingStyle(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByVal nTradeCount As Integer, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderStrategyTradeCountOfFundingStyle", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Unpacks the same three-slot reply as the synchronous call. The ByRef variables are
        ''' written only when the call succeeds, because EndInvoke throws before that point on
        ''' failure.
        ''' </summary>
        Public Function EndEliteTraderStrategyTradeCountOfFundingStyle(ByVal asyncResult As System.IAsyncResult, ByRef nTradeCount As Integer, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            nTradeCount = CType(results(1),Integer)
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Overload with no user state. The count and error values given here are only sent to the
        ''' server, and the caller's variables are never updated.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyTradeCountOfFundingStyleAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByVal nTradeCount As Integer, ByVal sError As String)
            Me.EliteTraderStrategyTradeCountOfFundingStyleAsync(sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the call without blocking. The count and error values the server returns reach
        ''' the caller only through the Completed event's args, not through these parameters.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyTradeCountOfFundingStyleAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByVal nTradeCount As Integer, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderStrategyTradeCountOfFundingStyleOperationCompleted Is Nothing) Then
                Me.EliteTraderStrategyTradeCountOfFundingStyleOperationCompleted = AddressOf Me.OnEliteTraderStrategyTradeCountOfFundingStyleOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderStrategyTradeCountOfFundingStyle", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError}, Me.EliteTraderStrategyTradeCountOfFundingStyleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Builds the typed args from the whole Results array, so the event args hold the return
        ''' value and both returned values together.
        ''' </summary>
        Private Sub OnEliteTraderStrategyTradeCountOfFundingStyleOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderStrategyTradeCountOfFundingStyleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderStrategyTradeCountOfFundingStyleCompleted(Me, New EliteTraderStrategyTradeCountOfFundingStyleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This operation differs from the one above only in its operation name, action and
        ''' namespace path. The parameter list and reply layout are identical, so the two can be
        ''' confused easily when edited.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderStrategyTradeCountNotOfFundingStyle", _
            RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderStrategyTradeCountNotOfFundingStyle(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByRef nTradeCount As Integer, ByRef sError As String) As Boolean
            ' The request carries the same six values as the matching funding-style query, in the
            ' same order.
            Dim results() As Object = Me.Invoke("EliteTraderStrategyTradeCountNotOfFundingStyle", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError})
            ' Same reply layout as the funding-style count: index 1 holds the count and index 2
            ' the error text.
            nTradeCount = CType(results(1),Integer)
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' APM start. The returned count and error text are only available through the End method's
        ''' ByRef parameters.
        ''' </summary>
        Public Function BeginEliteTraderStrategyTradeCountNotOfFundingStyle(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByVal nTradeCount As Integer, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderStrategyTradeCountNotOfFundingStyle", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Rethrows any failure from the call before it touches the ByRef outputs, so on error they
        ''' keep the values the caller passed in.
        ''' </summary>
        Public Function EndEliteTraderStrategyTradeCountNotOfFundingStyle(ByVal asyncResult As System.IAsyncResult, ByRef nTradeCount As Integer, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            nTradeCount = CType(results(1),Integer)
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing user state, so this call cannot be cancelled individually.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyTradeCountNotOfFundingStyleAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByVal nTradeCount As Integer, ByVal sError As String)
            Me.EliteTraderStrategyTradeCountNotOfFundingStyleAsync(sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' The completion delegate is cached on the first call. The ByVal count and error values
        ''' only seed the request.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyTradeCountNotOfFundingStyleAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nFundingStyle As Short, ByVal nTradeCount As Integer, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderStrategyTradeCountNotOfFundingStyleOperationCompleted Is Nothing) Then
                Me.EliteTraderStrategyTradeCountNotOfFundingStyleOperationCompleted = AddressOf Me.OnEliteTraderStrategyTradeCountNotOfFundingStyleOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderStrategyTradeCountNotOfFundingStyle", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nFundingStyle, nTradeCount, sError}, Me.EliteTraderStrategyTradeCountNotOfFundingStyleOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Builds the typed event args from the whole reply array, which includes the count and the
        ''' error text.
        ''' </summary>
        Private Sub OnEliteTraderStrategyTradeCountNotOfFundingStyleOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderStrategyTradeCountNotOfFundingStyleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderStrategyTradeCountNotOfFundingStyleCompleted(Me, New EliteTraderStrategyTradeCountNotOfFundingStyleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The [Literal] bracket is only VB keyword escaping and means the same as Literal in the
        ''' attributes above.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderStrategyTotalTradeCount", _
            RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.[Literal], ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderStrategyTotalTradeCount(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByRef nTradeCount As Integer, ByRef sError As String) As Boolean
            ' There is no funding-style argument, so the request carries five values: the two
            ' credentials, the strategy ID, the count and the error text.
            Dim results() As Object = Me.Invoke("EliteTraderStrategyTotalTradeCount", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nTradeCount, sError})
            ' The reply layout is still {return, count, error}, even though the request is
            ' shorter, because reply slots are numbered from the ByRef parameters only.
            nTradeCount = CType(results(1),Integer)
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begins the total-count request. The ByVal count and error values only fill the request.
        ''' </summary>
        Public Function BeginEliteTraderStrategyTotalTradeCount(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nTradeCount As Integer, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderStrategyTotalTradeCount", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nTradeCount, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Returns the same {return, count, error} layout as the synchronous call, through its
        ''' ByRef parameters.
        ''' </summary>
        Public Function EndEliteTraderStrategyTotalTradeCount(ByVal asyncResult As System.IAsyncResult, ByRef nTradeCount As Integer, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            nTradeCount = CType(results(1),Integer)
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Overload that passes Nothing as user state and forwards all other arguments unchanged.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyTotalTradeCountAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nTradeCount As Integer, ByVal sError As String)
            Me.EliteTraderStrategyTotalTradeCountAsync(sDalrizaID, sDalrizaPW, nStrategyID, nTradeCount, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' The event-based call creates its completion delegate once and caches it. The result
        ''' arrives through EliteTraderStrategyTotalTradeCountCompleted.
        ''' </summary>
        Public Overloads Sub EliteTraderStrategyTotalTradeCountAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal nTradeCount As Integer, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderStrategyTotalTradeCountOperationCompleted Is Nothing) Then
                Me.EliteTraderStrategyTotalTradeCountOperationCompleted = AddressOf Me.OnEliteTraderStrategyTotalTradeCountOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderStrategyTotalTradeCount", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, nTradeCount, sError}, Me.EliteTraderStrategyTotalTradeCountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises the typed completion event only when a handler is attached.
        ''' </summary>
        Private Sub OnEliteTraderStrategyTotalTradeCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderStrategyTotalTradeCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderStrategyTotalTradeCountCompleted(Me, New EliteTraderStrategyTotalTradeCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same Literal/Wrapped binding. This operation returns only a success flag and an error
        ''' text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderDeleteSimulationRecords", _
            RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.[Literal], ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderDeleteSimulationRecords(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByRef sError As String) As Boolean
            ' The request holds four values. sError is sent with whatever value the caller's
            ' variable currently has.
            Dim results() As Object = Me.Invoke("EliteTraderDeleteSimulationRecords", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sError})
            ' With only one ByRef parameter, the error text is at index 1. For example, a reply of
            ' {True, Nothing} sets sError to Nothing and returns True.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begins the delete request. The returned error text is available only from the End
        ''' method.
        ''' </summary>
        Public Function BeginEliteTraderDeleteSimulationRecords(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderDeleteSimulationRecords", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Reads the two-slot reply: index 0 is the flag and index 1 is the error text.
        ''' </summary>
        Public Function EndEliteTraderDeleteSimulationRecords(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with no user state, so the completion cannot be matched to this call and it
        ''' cannot be cancelled individually.
        ''' </summary>
        Public Overloads Sub EliteTraderDeleteSimulationRecordsAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sError As String)
            Me.EliteTraderDeleteSimulationRecordsAsync(sDalrizaID, sDalrizaPW, nStrategyID, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' The completion delegate is created on the first use and reused. The outcome arrives
        ''' through EliteTraderDeleteSimulationRecordsCompleted.
        ''' </summary>
        Public Overloads Sub EliteTraderDeleteSimulationRecordsAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderDeleteSimulationRecordsOperationCompleted Is Nothing) Then
                Me.EliteTraderDeleteSimulationRecordsOperationCompleted = AddressOf Me.OnEliteTraderDeleteSimulationRecordsOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderDeleteSimulationRecords", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sError}, Me.EliteTraderDeleteSimulationRecordsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Repackages the base completion data as this operation's typed event args, but only when
        ''' a handler is attached.
        ''' </summary>
        Private Sub OnEliteTraderDeleteSimulationRecordsOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderDeleteSimulationRecordsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderDeleteSimulationRecordsCompleted(Me, New EliteTraderDeleteSimulationRecordsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Exposes the base class's cancellation under this class's name. It cancels the pending
        ''' event-based call that was started with the same userState object. Calls started with a
        ''' Nothing userState cannot be targeted this way.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for an absolute URL whose host matches "localHost" ignoring case and
        ''' whose port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing is rejected before the Uri constructor runs, because passing Nothing to that
            ' constructor would throw.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes this constructor throw UriFormatException
            ' rather than return False.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' For example, a localhost URL on port 8080 returns True, while one on the default
            ' HTTP port 80, or a named host on any port, returns False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' XML-serialized data holder. XmlSerializer needs the public default constructor and the
    ''' read/write properties, and the XmlType namespace must match the service's schema, or the
    ''' elements will not bind.
    ''' </summary>
    <System.Serializable(),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/OTWebService/Service1"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")>  _
    Public Class CStrategyName
        Inherits Object
        
        ''' <summary>
        ''' Backing field for StrategyID. An element missing from the reply leaves it at 0, so 0
        ''' cannot be told apart from an absent value.
        ''' </summary>
        Private strategyIDField As Integer
        
        Private strategyNameField As String
        
        Public Property StrategyID() As Integer
            Get
                Return Me.strategyIDField
            End Get
            Set
                Me.strategyIDField = value
            End Set
        End Property
        
        Public Property StrategyName() As String
            Get
                Return Me.strategyNameField
            End Get
            Set
                Me.strategyNameField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One position record as it appears on the wire. Each property maps to an element of the same
    ''' name, and XmlSerializer fills them in through the setters when deserializing.
    ''' </summary>
    <System.Serializable(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/OTWebService/Service1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234")>  _
    Public Class ETPosition
        Inherits Object
        
        Private strategyIDField As Integer
        
        Private brokerNameField As String
        
        Private accountNameField As String
        
        Private symbolField As String
        
        ''' <summary>
        ''' Carried as a raw Short code. No meaning is assigned to the values here.
        ''' </summary>
        Private symbolTypeField As Short
        
        Private countryField As String
        
        Private exchangeField As String
        
        ''' <summary>
        ''' A Short code of the same type as the nFundingStyle argument of the trade-count
        ''' operations.
        ''' </summary>
        Private fundingStyleField As Short
        
        ''' <summary>
        ''' Dates are value types, so an absent element leaves Date.MinValue rather than Nothing.
        ''' The same applies to exitDateField.
        ''' </summary>
        Private entryDateField As Date
        
        Private exitDateField As Date
        
        Private entryPriceField As Double
        
        Private exitPriceField As Double
        
        Private entryEquityField As Double
        
        ''' <summary>
        ''' The quantity fields are Single, not Integer, so fractional amounts survive a round trip.
        ''' They are subject to single-precision rounding.
        ''' </summary>
        Private closeableQuantityField As Single
        
        Private pendingBuyQuantityField As Single
        
        Private pendingSellQuantityField As Single
        
        Private lastExecutionPriceField As Double
        
        Private currentPLField As Double
        
        Private realizedPLField As Double
        
        Public Property StrategyID() As Integer
            Get
                Return Me.strategyIDField
            End Get
            Set
                Me.strategyIDField = value
            End Set
        End Property
        
        Public Property BrokerName() As String
            Get
                Return Me.brokerNameField
            End Get
            Set
                Me.brokerNameField = value
            End Set
        End Property
        
        Public Property AccountName() As String
            Get
                Return Me.accountNameField
            End Get
            Set
                Me.accountNameField = value
            End Set
        End Property
        
        Public Property Symbol() As String
            Get
                Return Me.symbolField
            End Get
            Set
                Me.symbolField = value
            End Set
        End Property
        
        Public Property SymbolType() As Short
            Get
                Return Me.symbolTypeField
            End Get
            Set
                Me.symbolTypeField = value
            End Set
        End Property
        
        Public Property Country() As String
            Get
                Return Me.countryField
            End Get
            Set
                Me.countryField = value
            End Set
        End Property
        
        Public Property Exchange() As String
            Get
                Return Me.exchangeField
            End Get
            Set
                Me.exchangeField = value
            End Set
        End Property
        
        Public Property FundingStyle() As Short
            Get
                Return Me.fundingStyleField
            End Get
            Set
                Me.fundingStyleField = value
            End Set
        End Property
        
        Public Property EntryDate() As Date
            Get
                Return Me.entryDateField
            End Get
            Set
                Me.entryDateField = value
            End Set
        End Property
        
        Public Property ExitDate() As Date
            Get
                Return Me.exitDateField
            End Get
            Set
                Me.exitDateField = value
            End Set
        End Property
        
        Public Property EntryPrice() As Double
            Get
                Return Me.entryPriceField
            End Get
            Set
                Me.entryPriceField = value
            End Set
        End Property
        
        Public Property ExitPrice() As Double
            Get
                Return Me.exitPriceField
            End Get
            Set
                Me.exitPriceField = value
            End Set
        End Property
        
        Public Property EntryEquity() As Double
            Get
                Return Me.entryEquityField
            End Get
            Set
                Me.entryEquityField = value
            End Set
        End Property
        
        Public Property CloseableQuantity() As Single
            Get
                Return Me.closeableQuantityField
            End Get
            Set
                Me.closeableQuantityField = value
            End Set
        End Property
        
        Public Property PendingBuyQuantity() As Single
            Get
                Return Me.pendingBuyQuantityField
            End Get
            Set
                Me.pendingBuyQuantityField = value
            End Set
        End Property
        
        Public Property PendingSellQuantity() As Single
            Get
                Return Me.pendingSellQuantityField
            End Get
            Set
                Me.pendingSellQuantityField = value
            End Set
        End Property
        
        Public Property LastExecutionPrice() As Double
            Get
                Return Me.lastExecutionPriceField
            End Get
            Set
                Me.lastExecutionPriceField = value
            End Set
        End Property
        
        Public Property CurrentPL() As Double
            Get
                Return Me.currentPLField
            End Get
            Set
                Me.currentPLField = value
            End Set
        End Property
        
        Public Property RealizedPL() As Double
            Get
                Return Me.realizedPLField
            End Get
            Set
                Me.realizedPLField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Typed completion data for an event-based call. It keeps the raw reply array and exposes its
    ''' slots as typed properties.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute()>  _
    Public Class CheckRegCodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The reply array, in the layout {return value, ByRef values in order}, held exactly as
        ''' the protocol base returned it.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so it is only constructed inside this assembly. The exception, cancelled flag
        ''' and user state go to AsyncCompletedEventArgs for the base class's checks.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The call's Boolean return value, read from slot 0.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws a TargetInvocationException that wraps Error if the call failed, or an
                ' InvalidOperationException if it was cancelled. This prevents a read of the
                ' results array, which may not hold valid data in those cases.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        ''' <summary>
        ''' Slot 1 is a Boolean array returned beside the main result. It goes through the same
        ''' failure and cancellation check before it is read.
        ''' </summary>
        Public ReadOnly Property abValid() As Boolean()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same layout as CheckRegCodesCompletedEventArgs: slot 0 is the Boolean result and slot 1 is
    ''' the abValid array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckCDKeysCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        Public ReadOnly Property abValid() As Boolean()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for a reply that has only a return value, which sits in slot 0.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
    Public Class DoSubscriptionCheckCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Single-result completion data. Reading Result rethrows a failure or reports a cancellation
    ''' before returning the Boolean in slot 0.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
    Public Class HasBrokerageAgreementCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Single-result completion data with the same check-then-read pattern as the other args
    ''' classes.
    ''' </summary>
    <System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
    Public Class HasOmniPilotAgreementCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data whose return value is an Integer rather than a Boolean.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class NewMessageCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' After the failure and cancellation check, slot 0 is converted to Integer. For example, a
        ''' reply of {3} yields 3.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
End Namespace
