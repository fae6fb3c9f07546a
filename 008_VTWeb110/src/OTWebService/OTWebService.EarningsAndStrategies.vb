' Client-side calls to a remote SOAP service that returns an earnings calendar, creates, lists and
' renames strategies, and stores account and position records. Each remote operation has a
' blocking call and a Begin/End pair, and all but the position save also have event-based Async
' overloads that report through a Completed event. Every style packs its arguments into an object
' array in signature order, and the reply comes back as an object array. Slot 0 of that reply
' holds the Boolean status, and the following slots hold the ByRef values in declaration order.
' ByRef values are therefore both sent in the request and overwritten from the reply. The Async
' path keeps one completion delegate per operation on the instance and reuses it for every call.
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
        ''' Blocking earnings-calendar call. The attribute sets the SOAPAction header and the
        ''' namespaces of the request and response wrapper elements. In the wrapped literal style
        ''' each parameter becomes a child element named after it, so renaming or reordering
        ''' parameters changes the message the service receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetEarningsCalendar", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetEarningsCalendar(ByVal nCustNum As Integer, ByVal sKey As String, ByVal dSinceDate As Date, ByRef asSymbol() As String, ByRef adDatePosted() As Date, ByRef adExpectedReportDate() As Date, ByRef afConsensusEstimate() As Single, ByRef dLastPostDate As Date, ByRef sErrorMsg As String) As Boolean
            ' Invoke serializes these nine values in this order, posts them and blocks until the
            ' reply is parsed. A SOAP fault or transport error is thrown from here, so no ByRef
            ' argument is assigned in that case.
            Dim results() As Object = Me.Invoke("GetEarningsCalendar", New Object() {nCustNum, sKey, dSinceDate, asSymbol, adDatePosted, adExpectedReportDate, afConsensusEstimate, dLastPostDate, sErrorMsg})
            ' Slot 0 holds the status, and the ByRef outputs follow in declaration order: 1
            ' symbols, 2 posting dates, 3 expected report dates, 4 consensus estimates, 5 last
            ' post date and 6 error text, seven slots in all.
            asSymbol = CType(results(1),String())
            ' The four arrays arrive as separate reply elements. Nothing here checks that their
            ' lengths match, so code that pairs them by index depends on the service keeping them
            ' aligned.
            adDatePosted = CType(results(2),Date())
            adExpectedReportDate = CType(results(3),Date())
            afConsensusEstimate = CType(results(4),Single())
            dLastPostDate = CType(results(5),Date)
            ' The error text is copied back whatever the Boolean says, so the caller decides from
            ' the return value whether it matters.
            sErrorMsg = CType(results(6),String)
            ' The status is read last, so the caller's ByRef variables already hold the reply by
            ' the time the Boolean is returned.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The output parameters are ByVal here because
        ''' their returned values are delivered only by EndGetEarningsCalendar. The callback runs
        ''' when the reply arrives, and asyncState is exposed on the returned IAsyncResult.
        ''' </summary>
        Public Function BeginGetEarningsCalendar(ByVal nCustNum As Integer, ByVal sKey As String, ByVal dSinceDate As Date, ByVal asSymbol() As String, ByVal adDatePosted() As Date, ByVal adExpectedReportDate() As Date, ByVal afConsensusEstimate() As Single, ByVal dLastPostDate As Date, ByVal sErrorMsg As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The method name string tells BeginInvoke which attributed method describes the
            ' message, so the argument order must match the blocking call's signature.
            Return Me.BeginInvoke("GetEarningsCalendar", New Object() {nCustNum, sKey, dSinceDate, asSymbol, adDatePosted, adExpectedReportDate, afConsensusEstimate, dLastPostDate, sErrorMsg}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a call started by BeginGetEarningsCalendar. It must receive that call's
        ''' IAsyncResult, and it blocks if the reply has not yet arrived.
        ''' </summary>
        Public Function EndGetEarningsCalendar(ByVal asyncResult As System.IAsyncResult, ByRef asSymbol() As String, ByRef adDatePosted() As Date, ByRef adExpectedReportDate() As Date, ByRef afConsensusEstimate() As Single, ByRef dLastPostDate As Date, ByRef sErrorMsg As String) As Boolean
            ' EndInvoke rethrows any fault or transport error from the request, so the unpacking
            ' below runs only on a parsed reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Uses the same seven-slot layout as the blocking call.
            asSymbol = CType(results(1),String())
            adDatePosted = CType(results(2),Date())
            adExpectedReportDate = CType(results(3),Date())
            afConsensusEstimate = CType(results(4),Single())
            dLastPostDate = CType(results(5),Date)
            sErrorMsg = CType(results(6),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts the call with a user state of Nothing, so a handler cannot tell overlapping calls
        ''' apart by state.
        ''' </summary>
        Public Overloads Sub GetEarningsCalendarAsync(ByVal nCustNum As Integer, ByVal sKey As String, ByVal dSinceDate As Date, ByVal asSymbol() As String, ByVal adDatePosted() As Date, ByVal adExpectedReportDate() As Date, ByVal afConsensusEstimate() As Single, ByVal dLastPostDate As Date, ByVal sErrorMsg As String)
            Me.GetEarningsCalendarAsync(nCustNum, sKey, dSinceDate, asSymbol, adDatePosted, adExpectedReportDate, afConsensusEstimate, dLastPostDate, sErrorMsg, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once. Results reach the caller only through the GetEarningsCalendarCompleted
        ''' event, whose arguments carry the reply array, because these ByVal parameters are never
        ''' written back.
        ''' </summary>
        Public Overloads Sub GetEarningsCalendarAsync(ByVal nCustNum As Integer, ByVal sKey As String, ByVal dSinceDate As Date, ByVal asSymbol() As String, ByVal adDatePosted() As Date, ByVal adExpectedReportDate() As Date, ByVal afConsensusEstimate() As Single, ByVal dLastPostDate As Date, ByVal sErrorMsg As String, ByVal userState As Object)
            ' The completion delegate is created on first use and kept on the instance, so later
            ' calls on this object reuse it.
            If (Me.GetEarningsCalendarOperationCompleted Is Nothing) Then
                Me.GetEarningsCalendarOperationCompleted = AddressOf Me.OnGetEarningsCalendarOperationCompleted
            End If
            ' InvokeAsync posts the completion through the synchronization context captured here,
            ' so on a UI thread the handler runs on that same thread.
            Me.InvokeAsync("GetEarningsCalendar", New Object() {nCustNum, sKey, dSinceDate, asSymbol, adDatePosted, adExpectedReportDate, afConsensusEstimate, dLastPostDate, sErrorMsg}, Me.GetEarningsCalendarOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives InvokeCompletedEventArgs from InvokeAsync and wraps its reply array, error,
        ''' cancellation flag and user state in the operation's own event arguments.
        ''' </summary>
        Private Sub OnGetEarningsCalendarOperationCompleted(ByVal arg As Object)
            ' With no handler subscribed the completion is dropped, including any error, so a
            ' caller that never subscribes cannot learn that the call failed.
            If (Not (Me.GetEarningsCalendarCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The reply array is passed whole, and the event-argument type exposes its slots
                ' to the handler.
                RaiseEvent GetEarningsCalendarCompleted(Me, New GetEarningsCalendarCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that sends an ID, a password and a strategy name and gets back a success
        ''' flag. Only sError travels in both directions.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderNewStrategy", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderNewStrategy(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sStrategyName As String, ByRef sError As String) As Boolean
            ' Sends four values in signature order, including sError because it is ByRef.
            Dim results() As Object = Me.Invoke("EliteTraderNewStrategy", New Object() {sDalrizaID, sDalrizaPW, sStrategyName, sError})
            ' The reply has two slots: 0 is the Boolean and 1 is the error text.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begin half of strategy creation. sError is ByVal because its returned value comes back
        ''' only through EndEliteTraderNewStrategy.
        ''' </summary>
        Public Function BeginEliteTraderNewStrategy(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sStrategyName As String, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderNewStrategy", New Object() {sDalrizaID, sDalrizaPW, sStrategyName, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Needs the IAsyncResult from BeginEliteTraderNewStrategy. It blocks until the reply
        ''' arrives and rethrows any error from the call.
        ''' </summary>
        Public Function EndEliteTraderNewStrategy(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Uses the same two-slot layout as the blocking call.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a user state of Nothing.
        ''' </summary>
        Public Overloads Sub EliteTraderNewStrategyAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sStrategyName As String, ByVal sError As String)
            Me.EliteTraderNewStrategyAsync(sDalrizaID, sDalrizaPW, sStrategyName, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same lazy-delegate and event flow as the earnings async call. The outcome
        ''' reaches the caller only through EliteTraderNewStrategyCompleted.
        ''' </summary>
        Public Overloads Sub EliteTraderNewStrategyAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sStrategyName As String, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderNewStrategyOperationCompleted Is Nothing) Then
                Me.EliteTraderNewStrategyOperationCompleted = AddressOf Me.OnEliteTraderNewStrategyOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderNewStrategy", New Object() {sDalrizaID, sDalrizaPW, sStrategyName, sError}, Me.EliteTraderNewStrategyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises EliteTraderNewStrategyCompleted only when a handler is attached, and otherwise
        ''' discards the result and any error.
        ''' </summary>
        Private Sub OnEliteTraderNewStrategyOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderNewStrategyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderNewStrategyCompleted(Me, New EliteTraderNewStrategyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking call that returns strategies as a count plus two parallel arrays of IDs and
        ''' names. All three are ByRef, so their current values are sent in the request too.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderGetStrategyNames", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderGetStrategyNames(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef nStrategyCount As Integer, ByRef lStrategyIDs() As Integer, ByRef lStrategyNames() As String, ByRef sError As String) As Boolean
            ' Sends six values in signature order.
            Dim results() As Object = Me.Invoke("EliteTraderGetStrategyNames", New Object() {sDalrizaID, sDalrizaPW, nStrategyCount, lStrategyIDs, lStrategyNames, sError})
            ' The reply has five slots: 0 status, 1 count, 2 IDs, 3 names and 4 error. The count
            ' is its own element and is never compared with the array lengths, so looping to
            ' nStrategyCount depends on the service keeping them equal.
            nStrategyCount = CType(results(1),Integer)
            lStrategyIDs = CType(results(2),Integer())
            ' Names are matched to IDs only by index position across the two arrays.
            lStrategyNames = CType(results(3),String())
            sError = CType(results(4),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begin half of the strategy-name listing. The count and the arrays are ByVal because
        ''' their returned values come back through EndEliteTraderGetStrategyNames.
        ''' </summary>
        Public Function BeginEliteTraderGetStrategyNames(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyCount As Integer, ByVal lStrategyIDs() As Integer, ByVal lStrategyNames() As String, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderGetStrategyNames", New Object() {sDalrizaID, sDalrizaPW, nStrategyCount, lStrategyIDs, lStrategyNames, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a listing started by BeginEliteTraderGetStrategyNames and fills slots 1 to 4
        ''' exactly as the blocking call does.
        ''' </summary>
        Public Function EndEliteTraderGetStrategyNames(ByVal asyncResult As System.IAsyncResult, ByRef nStrategyCount As Integer, ByRef lStrategyIDs() As Integer, ByRef lStrategyNames() As String, ByRef sError As String) As Boolean
            ' Rethrows any fault from the request before any output is touched.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            nStrategyCount = CType(results(1),Integer)
            lStrategyIDs = CType(results(2),Integer())
            lStrategyNames = CType(results(3),String())
            sError = CType(results(4),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a user state of Nothing.
        ''' </summary>
        Public Overloads Sub EliteTraderGetStrategyNamesAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyCount As Integer, ByVal lStrategyIDs() As Integer, ByVal lStrategyNames() As String, ByVal sError As String)
            Me.EliteTraderGetStrategyNamesAsync(sDalrizaID, sDalrizaPW, nStrategyCount, lStrategyIDs, lStrategyNames, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' Results arrive only through EliteTraderGetStrategyNamesCompleted. The delegate is cached
        ''' on first use as in the other async starts.
        ''' </summary>
        Public Overloads Sub EliteTraderGetStrategyNamesAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyCount As Integer, ByVal lStrategyIDs() As Integer, ByVal lStrategyNames() As String, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderGetStrategyNamesOperationCompleted Is Nothing) Then
                Me.EliteTraderGetStrategyNamesOperationCompleted = AddressOf Me.OnEliteTraderGetStrategyNamesOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderGetStrategyNames", New Object() {sDalrizaID, sDalrizaPW, nStrategyCount, lStrategyIDs, lStrategyNames, sError}, Me.EliteTraderGetStrategyNamesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Skips raising the event, and so loses any error, when nothing is subscribed.
        ''' </summary>
        Private Sub OnEliteTraderGetStrategyNamesOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderGetStrategyNamesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderGetStrategyNamesCompleted(Me, New EliteTraderGetStrategyNamesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns strategies as one array of CStrategyName rather than parallel arrays. How each
        ''' element maps to XML is decided by CStrategyName, not here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderGetStrategies", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderGetStrategies(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef lStrategies() As CStrategyName, ByRef sError As String) As Boolean
            ' Sends four values, including the caller's current lStrategies because it is ByRef.
            Dim results() As Object = Me.Invoke("EliteTraderGetStrategies", New Object() {sDalrizaID, sDalrizaPW, lStrategies, sError})
            ' The reply has three slots: 0 status, 1 the strategy array and 2 the error text.
            lStrategies = CType(results(1),CStrategyName())
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begin half. lStrategies and sError are ByVal because their returned values come back
        ''' only through EndEliteTraderGetStrategies.
        ''' </summary>
        Public Function BeginEliteTraderGetStrategies(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal lStrategies() As CStrategyName, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderGetStrategies", New Object() {sDalrizaID, sDalrizaPW, lStrategies, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a call started by BeginEliteTraderGetStrategies and reads the same three-slot
        ''' layout.
        ''' </summary>
        Public Function EndEliteTraderGetStrategies(ByVal asyncResult As System.IAsyncResult, ByRef lStrategies() As CStrategyName, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            lStrategies = CType(results(1),CStrategyName())
            sError = CType(results(2),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a user state of Nothing.
        ''' </summary>
        Public Overloads Sub EliteTraderGetStrategiesAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal lStrategies() As CStrategyName, ByVal sError As String)
            Me.EliteTraderGetStrategiesAsync(sDalrizaID, sDalrizaPW, lStrategies, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' The strategy array reaches the caller only through EliteTraderGetStrategiesCompleted.
        ''' </summary>
        Public Overloads Sub EliteTraderGetStrategiesAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal lStrategies() As CStrategyName, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderGetStrategiesOperationCompleted Is Nothing) Then
                Me.EliteTraderGetStrategiesOperationCompleted = AddressOf Me.OnEliteTraderGetStrategiesOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderGetStrategies", New Object() {sDalrizaID, sDalrizaPW, lStrategies, sError}, Me.EliteTraderGetStrategiesOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises the event only when a handler is attached.
        ''' </summary>
        Private Sub OnEliteTraderGetStrategiesOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderGetStrategiesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderGetStrategiesCompleted(Me, New EliteTraderGetStrategiesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking rename that identifies the strategy by the integer nStrategyID, as returned by
        ''' the listing calls, and sends the new name. Only sError comes back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderRenameStrategy", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderRenameStrategy(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sNewStrategyName As String, ByRef sError As String) As Boolean
            ' Sends five values in signature order.
            Dim results() As Object = Me.Invoke("EliteTraderRenameStrategy", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sNewStrategyName, sError})
            ' The reply has two slots: status and error text.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begin half of the rename. sError is returned only through EndEliteTraderRenameStrategy.
        ''' </summary>
        Public Function BeginEliteTraderRenameStrategy(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sNewStrategyName As String, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderRenameStrategy", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sNewStrategyName, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Needs the IAsyncResult from BeginEliteTraderRenameStrategy and rethrows any error from
        ''' the call.
        ''' </summary>
        Public Function EndEliteTraderRenameStrategy(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a user state of Nothing.
        ''' </summary>
        Public Overloads Sub EliteTraderRenameStrategyAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sNewStrategyName As String, ByVal sError As String)
            Me.EliteTraderRenameStrategyAsync(sDalrizaID, sDalrizaPW, nStrategyID, sNewStrategyName, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' The outcome arrives only through EliteTraderRenameStrategyCompleted.
        ''' </summary>
        Public Overloads Sub EliteTraderRenameStrategyAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sNewStrategyName As String, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderRenameStrategyOperationCompleted Is Nothing) Then
                Me.EliteTraderRenameStrategyOperationCompleted = AddressOf Me.OnEliteTraderRenameStrategyOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderRenameStrategy", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sNewStrategyName, sError}, Me.EliteTraderRenameStrategyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises the event only when a handler is attached.
        ''' </summary>
        Private Sub OnEliteTraderRenameStrategyOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderRenameStrategyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderRenameStrategyCompleted(Me, New EliteTraderRenameStrategyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking save of an account record: broker, account name and six Double balances, with
        ''' only sError returned.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderSaveAccount", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderSaveAccount(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBroker As String, ByVal sAccountName As String, ByVal nCurrentCash As Double, ByVal nCurrentBuyingPower As Double, ByVal nCurrentEquity As Double, ByVal nMargin As Double, ByVal nLongPositionsValue As Double, ByVal nShortPositionsValue As Double, ByRef sError As String) As Boolean
            ' Sends eleven values in signature order. The six balances share one type, so swapping
            ' two of them at a call site still compiles and sends each value under the other's
            ' element name.
            Dim results() As Object = Me.Invoke("EliteTraderSaveAccount", New Object() {sDalrizaID, sDalrizaPW, sBroker, sAccountName, nCurrentCash, nCurrentBuyingPower, nCurrentEquity, nMargin, nLongPositionsValue, nShortPositionsValue, sError})
            ' The reply has two slots: status and error text.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begin half of the account save. sError is returned only through
        ''' EndEliteTraderSaveAccount.
        ''' </summary>
        Public Function BeginEliteTraderSaveAccount(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBroker As String, ByVal sAccountName As String, ByVal nCurrentCash As Double, ByVal nCurrentBuyingPower As Double, ByVal nCurrentEquity As Double, ByVal nMargin As Double, ByVal nLongPositionsValue As Double, ByVal nShortPositionsValue As Double, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderSaveAccount", New Object() {sDalrizaID, sDalrizaPW, sBroker, sAccountName, nCurrentCash, nCurrentBuyingPower, nCurrentEquity, nMargin, nLongPositionsValue, nShortPositionsValue, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a save started by BeginEliteTraderSaveAccount and rethrows any error from it.
        ''' </summary>
        Public Function EndEliteTraderSaveAccount(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a user state of Nothing.
        ''' </summary>
        Public Overloads Sub EliteTraderSaveAccountAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBroker As String, ByVal sAccountName As String, ByVal nCurrentCash As Double, ByVal nCurrentBuyingPower As Double, ByVal nCurrentEquity As Double, ByVal nMargin As Double, ByVal nLongPositionsValue As Double, ByVal nShortPositionsValue As Double, ByVal sError As String)
            Me.EliteTraderSaveAccountAsync(sDalrizaID, sDalrizaPW, sBroker, sAccountName, nCurrentCash, nCurrentBuyingPower, nCurrentEquity, nMargin, nLongPositionsValue, nShortPositionsValue, sError, Nothing)
        End Sub
        
        ''' <summary>
        ''' The outcome arrives only through EliteTraderSaveAccountCompleted.
        ''' </summary>
        Public Overloads Sub EliteTraderSaveAccountAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBroker As String, ByVal sAccountName As String, ByVal nCurrentCash As Double, ByVal nCurrentBuyingPower As Double, ByVal nCurrentEquity As Double, ByVal nMargin As Double, ByVal nLongPositionsValue As Double, ByVal nShortPositionsValue As Double, ByVal sError As String, ByVal userState As Object)
            If (Me.EliteTraderSaveAccountOperationCompleted Is Nothing) Then
                Me.EliteTraderSaveAccountOperationCompleted = AddressOf Me.OnEliteTraderSaveAccountOperationCompleted
            End If
            Me.InvokeAsync("EliteTraderSaveAccount", New Object() {sDalrizaID, sDalrizaPW, sBroker, sAccountName, nCurrentCash, nCurrentBuyingPower, nCurrentEquity, nMargin, nLongPositionsValue, nShortPositionsValue, sError}, Me.EliteTraderSaveAccountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises the event only when a handler is attached.
        ''' </summary>
        Private Sub OnEliteTraderSaveAccountOperationCompleted(ByVal arg As Object)
            If (Not (Me.EliteTraderSaveAccountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent EliteTraderSaveAccountCompleted(Me, New EliteTraderSaveAccountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Blocking save of one position with twenty-one input values and sError. The symbol type
        ''' and funding style are Short, so they are limited to -32768 to 32767. The quantities are
        ''' Single, which allows fractions but keeps only about seven significant digits. A Date
        ''' cannot be Nothing, so an exit date the caller never set is sent as Date.MinValue.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/EliteTraderSavePosition", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function EliteTraderSavePosition(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBrokerName As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nFundingStyle As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal nEntryPrice As Double, ByVal nExitPrice As Double, ByVal nEntryEquity As Double, ByVal nCloseableQuantity As Single, ByVal nPendingBuyQuantity As Single, ByVal nPendingSellQuantity As Single, ByVal nLastExecutionPrice As Double, ByVal nCurrentPL As Double, ByVal nRealizedPL As Double, ByRef sError As String) As Boolean
            ' Sends twenty-two values in signature order. Several neighbours share a type (two
            ' Dates, six Doubles, three Singles), so an argument swapped at a call site compiles
            ' without error and sends the value under the wrong element.
            Dim results() As Object = Me.Invoke("EliteTraderSavePosition", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBrokerName, sAccountName, sSymbol, nSymbolType, sCountry, sExchange, nFundingStyle, dEntryDate, dExitDate, nEntryPrice, nExitPrice, nEntryEquity, nCloseableQuantity, nPendingBuyQuantity, nPendingSellQuantity, nLastExecutionPrice, nCurrentPL, nRealizedPL, sError})
            ' The reply has two slots: status and error text.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Begin half of the position save. It takes the same twenty-two values, and sError is
        ''' returned only through EndEliteTraderSavePosition.
        ''' </summary>
        Public Function BeginEliteTraderSavePosition(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nStrategyID As Integer, ByVal sBrokerName As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal nSymbolType As Short, ByVal sCountry As String, ByVal sExchange As String, ByVal nFundingStyle As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal nEntryPrice As Double, ByVal nExitPrice As Double, ByVal nEntryEquity As Double, ByVal nCloseableQuantity As Single, ByVal nPendingBuyQuantity As Single, ByVal nPendingSellQuantity As Single, ByVal nLastExecutionPrice As Double, ByVal nCurrentPL As Double, ByVal nRealizedPL As Double, ByVal sError As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("EliteTraderSavePosition", New Object() {sDalrizaID, sDalrizaPW, nStrategyID, sBrokerName, sAccountName, sSymbol, nSymbolType, sCountry, sExchange, nFundingStyle, dEntryDate, dExitDate, nEntryPrice, nExitPrice, nEntryEquity, nCloseableQuantity, nPendingBuyQuantity, nPendingSellQuantity, nLastExecutionPrice, nCurrentPL, nRealizedPL, sError}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Completes a save started by BeginEliteTraderSavePosition. It blocks until the reply
        ''' arrives and rethrows any fault.
        ''' </summary>
        Public Function EndEliteTraderSavePosition(ByVal asyncResult As System.IAsyncResult, ByRef sError As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Uses the same two-slot layout as the blocking call.
            sError = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
    End Class
    
End Namespace
