' Client-side SOAP proxy that sends each call to a remote web service as a document/literal,
' wrapped request and turns the reply back into .NET values. Each remote operation is offered in
' up to four forms: a blocking call through Invoke, a Begin/End pair through BeginInvoke and
' EndInvoke, and event-based Async overloads that go through InvokeAsync. The Async overloads
' finish in a private completion handler that raises a typed Completed event. Every form packs its
' arguments into an object array in the parameter order of the synchronous method that carries the
' SOAP attribute. Replies are read as an array whose element 0 is the return value and whose later
' elements are ByRef values. Each operation's completion callback field is filled on the first
' Async call and then reused for the life of the instance.
Imports VelnoMex
Imports ZenveLor

Namespace OTWebService
Partial Public Class OTWebService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/CheckRegCodes", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
            Public Function CheckRegCodes( _
                        ByVal asRegCodes() As String, _
                        ByVal lCustNum As Integer, _
                        ByVal lComputerID As Integer, _
                        ByRef abValid() As Boolean, _
                        ByVal sSiteKey As String) As Boolean
        ' Invoke looks up the operation by this name among the class's methods and serializes the
        ' array by position against that method's parameter list. The string must therefore match
        ' the method name exactly, and the array must keep the parameter order. abValid is sent as
        ' well because a ByRef parameter is treated as in/out. A SOAP fault or transport error
        ' surfaces here as an exception, so the two lines below do not run and abValid keeps the
        ' caller's reference.
        Dim results() As Object = Me.Invoke("CheckRegCodes", New Object() {asRegCodes, lCustNum, lComputerID, abValid, sSiteKey})
        ' Element 1 of the reply holds the returned validity array, which replaces the caller's
        ' reference instead of being copied into the array passed in. For example, a reply of
        ' {True, {True, False}} sets abValid to a two-element array True, False, and the function
        ' returns True.
        abValid = CType(results(1), Boolean())
        ' The overall answer comes from element 0, separately from the per-code flags placed in
        ' abValid.
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Function BeginCheckRegCodes(ByVal asRegCodes() As String, ByVal lCustNum As Integer, ByVal lComputerID As Integer, ByVal abValid() As Boolean, ByVal sSiteKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Starts the same request without blocking and returns the handle that EndCheckRegCodes
        ' needs. abValid is ByVal here because it is only sent; the updated values can be read
        ' back only through the End call.
        Return Me.BeginInvoke("CheckRegCodes", New Object() {asRegCodes, lCustNum, lComputerID, abValid, sSiteKey}, callback, asyncState)
    End Function

    'differs from WSDL, byref boolean array is added to the return value
    ''' <remarks/>
    Public Function EndCheckRegCodes(ByVal asyncResult As System.IAsyncResult, ByRef abValid() As Boolean) As Boolean
        ' EndInvoke waits for the request begun by BeginCheckRegCodes if it has not finished yet,
        ' and rethrows any failure from that request. It must be given the handle returned by the
        ' matching Begin call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Reads the updated array from the same position as the synchronous call, so callers get
        ' the same two results whichever form they use.
        abValid = CType(results(1), Boolean())
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub CheckRegCodesAsync(ByVal asRegCodes() As String, ByVal lCustNum As Integer, ByVal lComputerID As Integer, ByVal abValid() As Boolean, ByVal sSiteKey As String)
        ' Passes Nothing as userState, so handlers of CheckRegCodesCompleted cannot tell
        ' overlapping calls apart by their state. Use the other overload to tag each call.
        CheckRegCodesAsync(asRegCodes, lCustNum, lComputerID, abValid, sSiteKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub CheckRegCodesAsync(ByVal asRegCodes() As String, ByVal lCustNum As Integer, ByVal lComputerID As Integer, ByVal abValid() As Boolean, ByVal sSiteKey As String, ByVal userState As Object)
        ' The completion callback is created on first use and cached in this field, so later calls
        ' reuse the same delegate instead of binding a new one each time.
        If (Me.CheckRegCodesOperationCompleted Is Nothing) Then
            Me.CheckRegCodesOperationCompleted = AddressOf Me.OnCheckRegCodesOperationCompleted
        End If
        ' InvokeAsync returns at once. When the reply arrives, the cached callback runs with an
        ' InvokeCompletedEventArgs and is posted to the synchronization context captured at this
        ' call, so a UI caller receives the event on its UI thread. userState is carried through
        ' unchanged.
        Me.InvokeAsync("CheckRegCodes", New Object() {asRegCodes, lCustNum, lComputerID, abValid, sSiteKey}, Me.CheckRegCodesOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Bridges the untyped completion from InvokeAsync to the typed CheckRegCodesCompleted event.
    ''' </summary>
    Private Sub OnCheckRegCodesOperationCompleted(ByVal arg As Object)
        ' CheckRegCodesCompletedEvent is the hidden backing delegate that Visual Basic creates for
        ' the event. It is Nothing when no handler is attached, and in that case the reply is
        ' dropped without building event arguments.
        If (Not (Me.CheckRegCodesCompletedEvent) Is Nothing) Then
            ' The cast relies on InvokeAsync handing its callback an InvokeCompletedEventArgs.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results still holds the raw reply array, with the Boolean first and the abValid
            ' array second. Error and Cancelled are forwarded as well, so handlers should check
            ' them before reading results.
            RaiseEvent CheckRegCodesCompleted(Me, New CheckRegCodesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/CheckCDKeys", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
                Public Function CheckCDKeys(ByVal asCDKeys() As String, ByVal lComputerID As Integer, ByRef abValid() As Boolean, ByVal sSiteKey As String) As Boolean
        ' Same request shape as CheckRegCodes without the customer number, so the array has four
        ' elements in the order asCDKeys, lComputerID, abValid, sSiteKey. Reordering them would
        ' pair values with the wrong parameters.
        Dim results() As Object = Me.Invoke("CheckCDKeys", New Object() {asCDKeys, lComputerID, abValid, sSiteKey})
        ' As with CheckRegCodes, the per-key flags come back in element 1 and overwrite the
        ' caller's array reference.
        abValid = CType(results(1), Boolean())
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Function BeginCheckCDKeys(ByVal asCDKeys() As String, ByVal lComputerID As Integer, ByVal abValid() As Boolean, ByVal sSiteKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The returned handle must be passed to EndCheckCDKeys, which is the only way to read the
        ' returned flags for this form.
        Return Me.BeginInvoke("CheckCDKeys", New Object() {asCDKeys, lComputerID, abValid, sSiteKey}, callback, asyncState)
    End Function

    'differs from WSDL, byref boolean array is added to the return value
    ''' <remarks/>
    Public Function EndCheckCDKeys(ByVal asyncResult As System.IAsyncResult, ByRef abValid() As Boolean) As Boolean
        ' Blocks until the request behind this handle completes, and rethrows its error if it
        ' failed.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Element 1 is the updated validity array, in the same position as in the synchronous
        ' reply.
        abValid = CType(results(1), Boolean())
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub CheckCDKeysAsync(ByVal asCDKeys() As String, ByVal lComputerID As Integer, ByVal abValid() As Boolean, ByVal sSiteKey As String)
        ' Forwards with a Nothing userState to the overload that does the work.
        CheckCDKeysAsync(asCDKeys, lComputerID, abValid, sSiteKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub CheckCDKeysAsync(ByVal asCDKeys() As String, ByVal lComputerID As Integer, ByVal abValid() As Boolean, ByVal sSiteKey As String, ByVal userState As Object)
        ' The callback is cached on first use, following the same pattern as the other operations.
        If (Me.CheckCDKeysOperationCompleted Is Nothing) Then
            Me.CheckCDKeysOperationCompleted = AddressOf Me.OnCheckCDKeysOperationCompleted
        End If
        ' The request array must match the order used by the synchronous CheckCDKeys, because the
        ' service metadata is taken from that method.
        Me.InvokeAsync("CheckCDKeys", New Object() {asCDKeys, lComputerID, abValid, sSiteKey}, Me.CheckCDKeysOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Converts the raw completion into CheckCDKeysCompleted and does nothing when no handler is
    ''' attached.
    ''' </summary>
    Private Sub OnCheckCDKeysOperationCompleted(ByVal arg As Object)
        If (Not (Me.CheckCDKeysCompletedEvent) Is Nothing) Then
            ' InvokeAsync supplies its result to this callback as an InvokeCompletedEventArgs.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Error, Cancelled and UserState pass through unchanged alongside the raw Results
            ' array.
            RaiseEvent CheckCDKeysCompleted(Me, New CheckCDKeysCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/DoSubscriptionCheck", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function DoSubscriptionCheck(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String, ByVal sKey As String) As Boolean
        ' Only element 0 is read because every parameter is ByVal, so the reply carries just the
        ' Boolean result.
        Dim results() As Object = Me.Invoke("DoSubscriptionCheck", New Object() {sDalrizaID, sDalrizaPW, sCDKey, sKey})
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Function BeginDoSubscriptionCheck(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same four values in the same order as the synchronous call; the answer is read
        ' back with EndDoSubscriptionCheck.
        Return Me.BeginInvoke("DoSubscriptionCheck", New Object() {sDalrizaID, sDalrizaPW, sCDKey, sKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndDoSubscriptionCheck(ByVal asyncResult As System.IAsyncResult) As Boolean
        ' Waits for completion and rethrows any failure from the request started with this handle.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub DoSubscriptionCheckAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String, ByVal sKey As String)
        ' Uses Nothing as userState, so overlapping calls cannot be distinguished in the event
        ' handler.
        DoSubscriptionCheckAsync(sDalrizaID, sDalrizaPW, sCDKey, sKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub DoSubscriptionCheckAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String, ByVal sKey As String, ByVal userState As Object)
        ' Binds the completion handler on first use and reuses it on every later call.
        If (Me.DoSubscriptionCheckOperationCompleted Is Nothing) Then
            Me.DoSubscriptionCheckOperationCompleted = AddressOf Me.OnDoSubscriptionCheckOperationCompleted
        End If
        ' Returns immediately; the Boolean reaches DoSubscriptionCheckCompleted handlers through
        ' the completion handler below.
        Me.InvokeAsync("DoSubscriptionCheck", New Object() {sDalrizaID, sDalrizaPW, sCDKey, sKey}, Me.DoSubscriptionCheckOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises DoSubscriptionCheckCompleted only when a handler is attached, wrapping the raw
    ''' results together with the error and cancel state.
    ''' </summary>
    Private Sub OnDoSubscriptionCheckOperationCompleted(ByVal arg As Object)
        If (Not (Me.DoSubscriptionCheckCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DoSubscriptionCheckCompleted(Me, New DoSubscriptionCheckCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/HasBrokerageAgreement", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function HasBrokerageAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String) As Boolean
        ' HasBrokerageAgreement and HasOmniPilotAgreement send the same three strings in the same
        ' order and differ only in the operation name. That name selects both the SOAP action and
        ' the method whose metadata is used.
        Dim results() As Object = Me.Invoke("HasBrokerageAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey})
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Function BeginHasBrokerageAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The asynchronous handle must be completed with EndHasBrokerageAgreement to obtain the
        ' Boolean.
        Return Me.BeginInvoke("HasBrokerageAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndHasBrokerageAgreement(ByVal asyncResult As System.IAsyncResult) As Boolean
        ' Rethrows any failure recorded for the request behind this handle.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub HasBrokerageAgreementAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String)
        ' Forwards with a Nothing userState.
        HasBrokerageAgreementAsync(sDalrizaID, sDalrizaPW, sSiteKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub HasBrokerageAgreementAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String, ByVal userState As Object)
        ' Caches the completion delegate on first use.
        If (Me.HasBrokerageAgreementOperationCompleted Is Nothing) Then
            Me.HasBrokerageAgreementOperationCompleted = AddressOf Me.OnHasBrokerageAgreementOperationCompleted
        End If
        ' The reply is delivered to HasBrokerageAgreementCompleted handlers on the context
        ' captured at this call.
        Me.InvokeAsync("HasBrokerageAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey}, Me.HasBrokerageAgreementOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Skips work when nothing is subscribed to HasBrokerageAgreementCompleted.
    ''' </summary>
    Private Sub OnHasBrokerageAgreementOperationCompleted(ByVal arg As Object)
        If (Not (Me.HasBrokerageAgreementCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent HasBrokerageAgreementCompleted(Me, New HasBrokerageAgreementCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub


    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/HasOmniPilotAgreement", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function HasOmniPilotAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String) As Boolean
        ' Same argument triple as HasBrokerageAgreement; only the operation name changes the
        ' request.
        Dim results() As Object = Me.Invoke("HasOmniPilotAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey})
        Return CType(results(0), Boolean)
    End Function


    ''' <remarks/>
    Public Function BeginHasOmniPilotAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The handle must later go to EndHasOmniPilotAgreement.
        Return Me.BeginInvoke("HasOmniPilotAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndHasOmniPilotAgreement(ByVal asyncResult As System.IAsyncResult) As Boolean
        ' Waits for and returns the result of the matching Begin call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub HasOmniPilotAgreementAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String)
        ' Forwards with a Nothing userState.
        HasOmniPilotAgreementAsync(sDalrizaID, sDalrizaPW, sSiteKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub HasOmniPilotAgreementAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sSiteKey As String, ByVal userState As Object)
        ' Caches the completion delegate on first use.
        If (Me.HasOmniPilotAgreementOperationCompleted Is Nothing) Then
            Me.HasOmniPilotAgreementOperationCompleted = AddressOf Me.OnHasOmniPilotAgreementOperationCompleted
        End If
        ' Result handling follows the same path as the other event-based calls.
        Me.InvokeAsync("HasOmniPilotAgreement", New Object() {sDalrizaID, sDalrizaPW, sSiteKey}, Me.HasOmniPilotAgreementOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises HasOmniPilotAgreementCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OnHasOmniPilotAgreementOperationCompleted(ByVal arg As Object)
        If (Not (Me.HasOmniPilotAgreementCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent HasOmniPilotAgreementCompleted(Me, New HasOmniPilotAgreementCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/NewMessageCount", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function NewMessageCount(ByVal nCustNum As Integer, ByVal nMessageType As Integer, ByVal sSiteKey As String) As Integer
        ' The one operation in this class whose result is an Integer. The count in element 0 is
        ' returned as the service reports it.
        Dim results() As Object = Me.Invoke("NewMessageCount", New Object() {nCustNum, nMessageType, sSiteKey})
        Return CType(results(0), Integer)
    End Function

    ''' <remarks/>
    Public Function BeginNewMessageCount(ByVal nCustNum As Integer, ByVal nMessageType As Integer, ByVal sSiteKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same three values in the same order as NewMessageCount; the answer is read
        ' back with EndNewMessageCount.
        Return Me.BeginInvoke("NewMessageCount", New Object() {nCustNum, nMessageType, sSiteKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndNewMessageCount(ByVal asyncResult As System.IAsyncResult) As Integer
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Element 0 is converted to Integer, as in the synchronous call.
        Return CType(results(0), Integer)
    End Function

    ''' <remarks/>
    Public Overloads Sub NewMessageCountAsync(ByVal nCustNum As Integer, ByVal nMessageType As Integer, ByVal sSiteKey As String)
        ' Forwards with a Nothing userState.
        NewMessageCountAsync(nCustNum, nMessageType, sSiteKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub NewMessageCountAsync(ByVal nCustNum As Integer, ByVal nMessageType As Integer, ByVal sSiteKey As String, ByVal userState As Object)
        ' Caches the completion delegate on first use.
        If (Me.NewMessageCountOperationCompleted Is Nothing) Then
            Me.NewMessageCountOperationCompleted = AddressOf Me.OnNewMessageCountOperationCompleted
        End If
        ' The Integer reaches NewMessageCountCompleted handlers in the first element of Results.
        Me.InvokeAsync("NewMessageCount", New Object() {nCustNum, nMessageType, sSiteKey}, Me.NewMessageCountOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises NewMessageCountCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OnNewMessageCountOperationCompleted(ByVal arg As Object)
        If (Not (Me.NewMessageCountCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent NewMessageCountCompleted(Me, New NewMessageCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SetDataFeed", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function SetDataFeed(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String, ByVal sKey As String) As Boolean
        ' The four arguments are serialized by position, so sData1 and sData2 must stay in this
        ' order to reach the matching service parameters.
        Dim results() As Object = Me.Invoke("SetDataFeed", New Object() {nCustNum, sData1, sData2, sKey})
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Function BeginSetDataFeed(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same four values in the same order as SetDataFeed; the answer is read back
        ' with EndSetDataFeed.
        Return Me.BeginInvoke("SetDataFeed", New Object() {nCustNum, sData1, sData2, sKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndSetDataFeed(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Element 0 carries the service's Boolean answer for this request.
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub SetDataFeedAsync(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String, ByVal sKey As String)
        ' Forwards with a Nothing userState.
        SetDataFeedAsync(nCustNum, sData1, sData2, sKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub SetDataFeedAsync(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String, ByVal sKey As String, ByVal userState As Object)
        ' Caches the completion delegate on first use.
        If (Me.SetDataFeedOperationCompleted Is Nothing) Then
            Me.SetDataFeedOperationCompleted = AddressOf Me.OnSetDataFeedOperationCompleted
        End If
        ' Result handling follows the same path as the other event-based calls.
        Me.InvokeAsync("SetDataFeed", New Object() {nCustNum, sData1, sData2, sKey}, Me.SetDataFeedOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises SetDataFeedCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OnSetDataFeedOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetDataFeedCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SetDataFeedCompleted(Me, New SetDataFeedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SetTradeType", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function SetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean, ByVal sKey As String) As Boolean
        ' bAutomatic is boxed into the array as a Boolean and sent as its own element, between the
        ' customer number and the key.
        Dim results() As Object = Me.Invoke("SetTradeType", New Object() {nCustNum, bAutomatic, sKey})
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Function BeginSetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same three values in the same order as SetTradeType; the answer is read back
        ' with EndSetTradeType.
        Return Me.BeginInvoke("SetTradeType", New Object() {nCustNum, bAutomatic, sKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndSetTradeType(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Element 0 carries the service's Boolean answer for this request.
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub SetTradeTypeAsync(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean, ByVal sKey As String)
        ' Forwards with a Nothing userState.
        SetTradeTypeAsync(nCustNum, bAutomatic, sKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub SetTradeTypeAsync(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean, ByVal sKey As String, ByVal userState As Object)
        ' Caches the completion delegate on first use.
        If (Me.SetTradeTypeOperationCompleted Is Nothing) Then
            Me.SetTradeTypeOperationCompleted = AddressOf Me.OnSetTradeTypeOperationCompleted
        End If
        ' Result handling follows the same path as the other event-based calls.
        Me.InvokeAsync("SetTradeType", New Object() {nCustNum, bAutomatic, sKey}, Me.SetTradeTypeOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises SetTradeTypeCompleted only when a handler is attached.
    ''' </summary>
    Private Sub OnSetTradeTypeOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetTradeTypeCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SetTradeTypeCompleted(Me, New SetTradeTypeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <remarks/>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SetOrderExecution", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
    Public Function SetOrderExecution(ByVal dOrderDate As System.DateTime, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sKey As String) As Boolean
        ' dOrderDate is serialized as an XML dateTime value in the first position, ahead of the
        ' customer number, broker and key.
        Dim results() As Object = Me.Invoke("SetOrderExecution", New Object() {dOrderDate, nCustNum, sBroker, sKey})
        Return CType(results(0), Boolean)
    End Function


    ''' <remarks/>
    Public Function BeginSetOrderExecution(ByVal dOrderDate As System.DateTime, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' Sends the same four values in the same order as SetOrderExecution; the answer is read
        ' back with EndSetOrderExecution.
        Return Me.BeginInvoke("SetOrderExecution", New Object() {dOrderDate, nCustNum, sBroker, sKey}, callback, asyncState)
    End Function

    ''' <remarks/>
    Public Function EndSetOrderExecution(ByVal asyncResult As System.IAsyncResult) As Boolean
        Dim results() As Object = Me.EndInvoke(asyncResult)
        ' Element 0 carries the service's Boolean answer for this request.
        Return CType(results(0), Boolean)
    End Function

    ''' <remarks/>
    Public Overloads Sub SetOrderExecutionAsync(ByVal dOrderDate As System.DateTime, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sKey As String)
        ' Forwards with a Nothing userState.
        SetOrderExecutionAsync(dOrderDate, nCustNum, sBroker, sKey, Nothing)
    End Sub

    ''' <remarks/>
    Public Overloads Sub SetOrderExecutionAsync(ByVal dOrderDate As System.DateTime, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sKey As String, ByVal userState As Object)
        ' Binds the completion delegate on first use, as for every other operation.
        If (Me.SetOrderExecutionOperationCompleted Is Nothing) Then
            Me.SetOrderExecutionOperationCompleted = AddressOf Me.OnSetOrderExecutionOperationCompleted
        End If
        ' Returns immediately; completion is delivered through the delegate cached in
        ' SetOrderExecutionOperationCompleted.
        Me.InvokeAsync("SetOrderExecution", New Object() {dOrderDate, nCustNum, sBroker, sKey}, Me.SetOrderExecutionOperationCompleted, userState)
    End Sub

End Class

End Namespace
