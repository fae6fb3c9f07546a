' Sends requests to a remote SOAP service over HTTP and turns each reply back into typed values,
' for operations that record order executions, positions and position transactions and that look
' up customer details and item codes. Every operation is offered three ways, all routed through
' the base protocol class: a blocking method, a Begin/End pair for the IAsyncResult pattern, and
' an Async method whose outcome arrives as an event. The blocking and End methods read a reply
' array where index 0 is the return value and later slots carry ByRef outputs in declaration
' order. The Async methods share per-operation delegate fields that are built once and reused, and
' each On...OperationCompleted handler wraps the base class result into typed event arguments.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace OTWebService
    
    Partial Public Class OTWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' InvokeAsync hands this callback to the base class, which posts it through the
        ''' synchronization context captured when the call started, so the event is raised on that
        ''' context (a UI thread, for example) rather than on the thread that read the reply.
        ''' </summary>
        Private Sub OnSetOrderExecutionOperationCompleted(ByVal arg As Object)
            ' SetOrderExecutionCompletedEvent is the backing field VB creates for the event; it is
            ' Nothing when no handler is attached, and then the outcome, including any error, is
            ' dropped without notice.
            If (Not (Me.SetOrderExecutionCompletedEvent) Is Nothing) Then
                ' The Object argument is the InvokeCompletedEventArgs that InvokeAsync builds, so
                ' this cast holds for callbacks started through InvokeAsync.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is the same reply array the blocking call reads; Error holds a SOAP
                ' fault or transport failure instead of throwing it; Cancelled is set after
                ' CancelAsync is called with this call's userState; UserState lets a handler tell
                ' overlapping calls apart.
                RaiseEvent SetOrderExecutionCompleted(Me, New SetOrderExecutionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The SOAP action and the wrapped, literal style decide how the message is framed: the
        ''' parameters become child elements of an element named after the operation in the request
        ''' namespace, and the reply is read from the matching response element, so these values
        ''' must match the service's contract.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SetOrderExecutionByProduct", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetOrderExecutionByProduct(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sKey As String) As Boolean
            ' Invoke looks up this method by the name string to get its SOAP settings, so the
            ' string must equal the method name. Arguments are matched to parameters by position,
            ' so the array must keep declaration order. A fault or HTTP failure is thrown here,
            ' not returned as False.
            Dim results() As Object = Me.Invoke("SetOrderExecutionByProduct", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sKey})
            ' Index 0 of the reply array holds the return value; a Nothing in that slot would
            ' convert to False rather than throw.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking; callback runs when the reply or a failure
        ''' arrives, and asyncState comes back on the IAsyncResult, which must be passed to
        ''' EndSetOrderExecutionByProduct to get the result.
        ''' </summary>
        Public Function BeginSetOrderExecutionByProduct(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetOrderExecutionByProduct", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke waits if the request is still running and rethrows any failure from it, so
        ''' errors from the Begin half surface here.
        ''' </summary>
        Public Function EndSetOrderExecutionByProduct(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the completed event's UserState is Nothing and cannot be
        ''' used to tell overlapping calls apart.
        ''' </summary>
        Public Overloads Sub SetOrderExecutionByProductAsync(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sKey As String)
            Me.SetOrderExecutionByProductAsync(dOrderDate, nCustNum, sBroker, sProduct, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' Returns at once; the outcome arrives later through SetOrderExecutionByProductCompleted.
        ''' </summary>
        Public Overloads Sub SetOrderExecutionByProductAsync(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sKey As String, ByVal userState As Object)
            ' The completion delegate is created on the first async call and kept in the field, so
            ' every later call on this instance hands the same delegate to InvokeAsync.
            If (Me.SetOrderExecutionByProductOperationCompleted Is Nothing) Then
                Me.SetOrderExecutionByProductOperationCompleted = AddressOf Me.OnSetOrderExecutionByProductOperationCompleted
            End If
            ' userState travels with the call, comes back in the event arguments, and is the key
            ' CancelAsync uses to cancel this particular call.
            Me.InvokeAsync("SetOrderExecutionByProduct", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sKey}, Me.SetOrderExecutionByProductOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises SetOrderExecutionByProductCompleted only when a handler is attached; otherwise
        ''' the reply or error is discarded.
        ''' </summary>
        Private Sub OnSetOrderExecutionByProductOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetOrderExecutionByProductCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetOrderExecutionByProductCompleted(Me, New SetOrderExecutionByProductCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same framing as SetOrderExecutionByProduct, with one more value, sAccount, sent between
        ''' sProduct and sKey.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SetOrderExecutionByProductEx", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetOrderExecutionByProductEx(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sAccount As String, ByVal sKey As String) As Boolean
            ' sAccount is fifth in the array, matching its place in the signature; moving it in
            ' only one of the two places would send values under the wrong element names.
            Dim results() As Object = Me.Invoke("SetOrderExecutionByProductEx", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sAccount, sKey})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The Boolean result is read only by passing the returned IAsyncResult to
        ''' EndSetOrderExecutionByProductEx.
        ''' </summary>
        Public Function BeginSetOrderExecutionByProductEx(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sAccount As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SetOrderExecutionByProductEx", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sAccount, sKey}, callback, asyncState)
        End Function
        
        Public Function EndSetOrderExecutionByProductEx(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub SetOrderExecutionByProductExAsync(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sAccount As String, ByVal sKey As String)
            Me.SetOrderExecutionByProductExAsync(dOrderDate, nCustNum, sBroker, sProduct, sAccount, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' Builds the completion delegate once, then starts the call; the outcome arrives through
        ''' SetOrderExecutionByProductExCompleted.
        ''' </summary>
        Public Overloads Sub SetOrderExecutionByProductExAsync(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sProduct As String, ByVal sAccount As String, ByVal sKey As String, ByVal userState As Object)
            If (Me.SetOrderExecutionByProductExOperationCompleted Is Nothing) Then
                Me.SetOrderExecutionByProductExOperationCompleted = AddressOf Me.OnSetOrderExecutionByProductExOperationCompleted
            End If
            Me.InvokeAsync("SetOrderExecutionByProductEx", New Object() {dOrderDate, nCustNum, sBroker, sProduct, sAccount, sKey}, Me.SetOrderExecutionByProductExOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the reply array, error and cancel flag into the typed event arguments, skipping
        ''' the event when no handler is attached.
        ''' </summary>
        Private Sub OnSetOrderExecutionByProductExOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetOrderExecutionByProductExCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SetOrderExecutionByProductExCompleted(Me, New SetOrderExecutionByProductExCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one position record with entry and exit dates and prices and dRealizedPL exactly
        ''' as given; nothing is computed or checked on this side, so dRealizedPL is not derived
        ''' from the prices.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SavePosition", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SavePosition(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal dEntryPrice As Double, ByVal dExitPrice As Double, ByVal dRealizedPL As Double, ByVal sKey As String) As Boolean
            ' Thirteen values in signature order; nSymbolType goes out as a 16-bit Short.
            Dim results() As Object = Me.Invoke("SavePosition", New Object() {nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dExitDate, dEntryPrice, dExitPrice, dRealizedPL, sKey})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Same thirteen values as SavePosition; collect the Boolean with EndSavePosition.
        ''' </summary>
        Public Function BeginSavePosition(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal dEntryPrice As Double, ByVal dExitPrice As Double, ByVal dRealizedPL As Double, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SavePosition", New Object() {nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dExitDate, dEntryPrice, dExitPrice, dRealizedPL, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Any failure of the request is rethrown here by EndInvoke.
        ''' </summary>
        Public Function EndSavePosition(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub SavePositionAsync(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal dEntryPrice As Double, ByVal dExitPrice As Double, ByVal dRealizedPL As Double, ByVal sKey As String)
            Me.SavePositionAsync(nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dExitDate, dEntryPrice, dExitPrice, dRealizedPL, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' Shares the lazily created SavePositionOperationCompleted delegate with every other
        ''' SavePosition async call on this instance.
        ''' </summary>
        Public Overloads Sub SavePositionAsync(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal dEntryPrice As Double, ByVal dExitPrice As Double, ByVal dRealizedPL As Double, ByVal sKey As String, ByVal userState As Object)
            If (Me.SavePositionOperationCompleted Is Nothing) Then
                Me.SavePositionOperationCompleted = AddressOf Me.OnSavePositionOperationCompleted
            End If
            ' The argument array mirrors the blocking SavePosition, so a change to one must be
            ' made in all four call sites.
            Me.InvokeAsync("SavePosition", New Object() {nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dExitDate, dEntryPrice, dExitPrice, dRealizedPL, sKey}, Me.SavePositionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises SavePositionCompleted only when something is subscribed.
        ''' </summary>
        Private Sub OnSavePositionOperationCompleted(ByVal arg As Object)
            If (Not (Me.SavePositionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SavePositionCompleted(Me, New SavePositionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Carries the position fields plus one transaction's date, action and type codes,
        ''' quantity, price, commission and total; dTotalAmount is sent as given and is not computed
        ''' here from fQuantity, dPrice and dCommission.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SavePositionTransaction", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SavePositionTransaction(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dTransDate As Date, ByVal nOrderAction As Short, ByVal nOrderType As Short, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dTotalAmount As Double, ByVal sKey As String) As Boolean
            ' Sixteen values in signature order; fQuantity is a Single, so it keeps about seven
            ' significant digits, e.g. 12345678.9 is sent as 12345679.
            Dim results() As Object = Me.Invoke("SavePositionTransaction", New Object() {nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dTransDate, nOrderAction, nOrderType, fQuantity, dPrice, dCommission, dTotalAmount, sKey})
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Starts SavePositionTransaction without blocking; pair with EndSavePositionTransaction.
        ''' </summary>
        Public Function BeginSavePositionTransaction(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dTransDate As Date, ByVal nOrderAction As Short, ByVal nOrderType As Short, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dTotalAmount As Double, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SavePositionTransaction", New Object() {nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dTransDate, nOrderAction, nOrderType, fQuantity, dPrice, dCommission, dTotalAmount, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Rethrows any failure of the request before reading the Boolean in slot 0.
        ''' </summary>
        Public Function EndSavePositionTransaction(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub SavePositionTransactionAsync(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dTransDate As Date, ByVal nOrderAction As Short, ByVal nOrderType As Short, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dTotalAmount As Double, ByVal sKey As String)
            Me.SavePositionTransactionAsync(nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dTransDate, nOrderAction, nOrderType, fQuantity, dPrice, dCommission, dTotalAmount, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' Creates the completion delegate on first use, then starts the call; the result comes
        ''' through SavePositionTransactionCompleted.
        ''' </summary>
        Public Overloads Sub SavePositionTransactionAsync(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As Short, ByVal dEntryDate As Date, ByVal dTransDate As Date, ByVal nOrderAction As Short, ByVal nOrderType As Short, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dTotalAmount As Double, ByVal sKey As String, ByVal userState As Object)
            If (Me.SavePositionTransactionOperationCompleted Is Nothing) Then
                Me.SavePositionTransactionOperationCompleted = AddressOf Me.OnSavePositionTransactionOperationCompleted
            End If
            Me.InvokeAsync("SavePositionTransaction", New Object() {nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dTransDate, nOrderAction, nOrderType, fQuantity, dPrice, dCommission, dTotalAmount, sKey}, Me.SavePositionTransactionOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Wraps the outcome into SavePositionTransactionCompletedEventArgs when a handler is
        ''' attached.
        ''' </summary>
        Private Sub OnSavePositionTransactionOperationCompleted(ByVal arg As Object)
            If (Not (Me.SavePositionTransactionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SavePositionTransactionCompleted(Me, New SavePositionTransactionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the calls above, nCustNum, sName and asCDKeys are ByRef: their current values are
        ''' sent with the request and then overwritten from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetCustInfo", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCustInfo(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef nCustNum As Integer, ByRef sName As String, ByRef asCDKeys() As String, ByVal sKey As String) As Boolean
            ' The caller's values of the ByRef arguments go out in the request even when they are
            ' only placeholders.
            Dim results() As Object = Me.Invoke("GetCustInfo", New Object() {sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, sKey})
            ' Reply slots after index 0 follow the ByRef parameters in order: 1 is nCustNum, 2 is
            ' sName, 3 is asCDKeys.
            nCustNum = CType(results(1),Integer)
            sName = CType(results(2),String)
            ' If the reply omits the array, CType yields Nothing and asCDKeys becomes Nothing,
            ' replacing the array the caller passed in.
            asCDKeys = CType(results(3),String())
            ' The outputs are written before the Boolean is returned, so they hold the reply's
            ' values even when the result is False.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' nCustNum, sName and asCDKeys are request values only here; what the reply holds for them
        ''' reaches the caller through EndGetCustInfo.
        ''' </summary>
        Public Function BeginGetCustInfo(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nCustNum As Integer, ByVal sName As String, ByVal asCDKeys() As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetCustInfo", New Object() {sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Reads slots 1 to 3 into the caller's variables; if EndInvoke throws, none of them is
        ''' written and they keep their old values.
        ''' </summary>
        Public Function EndGetCustInfo(ByVal asyncResult As System.IAsyncResult, ByRef nCustNum As Integer, ByRef sName As String, ByRef asCDKeys() As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            nCustNum = CType(results(1),Integer)
            sName = CType(results(2),String)
            asCDKeys = CType(results(3),String())
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetCustInfoAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nCustNum As Integer, ByVal sName As String, ByVal asCDKeys() As String, ByVal sKey As String)
            Me.GetCustInfoAsync(sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' Nothing is written back to these arguments in this form; handlers read the outputs from
        ''' the Results array carried into GetCustInfoCompletedEventArgs.
        ''' </summary>
        Public Overloads Sub GetCustInfoAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal nCustNum As Integer, ByVal sName As String, ByVal asCDKeys() As String, ByVal sKey As String, ByVal userState As Object)
            If (Me.GetCustInfoOperationCompleted Is Nothing) Then
                Me.GetCustInfoOperationCompleted = AddressOf Me.OnGetCustInfoOperationCompleted
            End If
            ' The same six values as the blocking GetCustInfo, in the same order.
            Me.InvokeAsync("GetCustInfo", New Object() {sDalrizaID, sDalrizaPW, nCustNum, sName, asCDKeys, sKey}, Me.GetCustInfoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises GetCustInfoCompleted only when a handler is attached.
        ''' </summary>
        Private Sub OnGetCustInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCustInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCustInfoCompleted(Me, New GetCustInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like GetCustInfo but with a separate sPassword input and two more outputs, bGXTrader and
        ''' sDalrizaPW; sDalrizaPW is a plain input in GetCustInfo and an in/out value here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetCustInfoEx", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCustInfoEx(ByVal sDalrizaID As String, ByVal sPassword As String, ByRef nCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String, ByRef sName As String, ByRef asCDKeys() As String, ByVal sKey As String) As Boolean
            ' As with GetCustInfo, the incoming values of every ByRef argument, including
            ' sDalrizaPW and asCDKeys, are sent with the request.
            Dim results() As Object = Me.Invoke("GetCustInfoEx", New Object() {sDalrizaID, sPassword, nCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys, sKey})
            ' Indexes 1 to 5 map to nCustNum, bGXTrader, sDalrizaPW, sName and asCDKeys in
            ' declaration order. The inputs sDalrizaID, sPassword and sKey do not come back.
            nCustNum = CType(results(1),Integer)
            bGXTrader = CType(results(2),Boolean)
            ' The caller's sDalrizaPW is replaced by the reply's value even if it was meant only
            ' as input.
            sDalrizaPW = CType(results(3),String)
            sName = CType(results(4),String)
            asCDKeys = CType(results(5),String())
            ' Every output is assigned before this return, whatever the Boolean is.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The outputs nCustNum, bGXTrader, sDalrizaPW, sName and asCDKeys are taken ByVal so they
        ''' can be sent. Their returned values are read through EndGetCustInfoEx.
        ''' </summary>
        Public Function BeginGetCustInfoEx(ByVal sDalrizaID As String, ByVal sPassword As String, ByVal nCustNum As Integer, ByVal bGXTrader As Boolean, ByVal sDalrizaPW As String, ByVal sName As String, ByVal asCDKeys() As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetCustInfoEx", New Object() {sDalrizaID, sPassword, nCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Uses the same slot layout as GetCustInfoEx; a failure rethrown by EndInvoke leaves all
        ''' five output variables untouched.
        ''' </summary>
        Public Function EndGetCustInfoEx(ByVal asyncResult As System.IAsyncResult, ByRef nCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String, ByRef sName As String, ByRef asCDKeys() As String) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            nCustNum = CType(results(1),Integer)
            bGXTrader = CType(results(2),Boolean)
            sDalrizaPW = CType(results(3),String)
            sName = CType(results(4),String)
            asCDKeys = CType(results(5),String())
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetCustInfoExAsync(ByVal sDalrizaID As String, ByVal sPassword As String, ByVal nCustNum As Integer, ByVal bGXTrader As Boolean, ByVal sDalrizaPW As String, ByVal sName As String, ByVal asCDKeys() As String, ByVal sKey As String)
            Me.GetCustInfoExAsync(sDalrizaID, sPassword, nCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' The outputs come back only in GetCustInfoExCompletedEventArgs, not through these ByVal
        ''' arguments.
        ''' </summary>
        Public Overloads Sub GetCustInfoExAsync(ByVal sDalrizaID As String, ByVal sPassword As String, ByVal nCustNum As Integer, ByVal bGXTrader As Boolean, ByVal sDalrizaPW As String, ByVal sName As String, ByVal asCDKeys() As String, ByVal sKey As String, ByVal userState As Object)
            If (Me.GetCustInfoExOperationCompleted Is Nothing) Then
                Me.GetCustInfoExOperationCompleted = AddressOf Me.OnGetCustInfoExOperationCompleted
            End If
            Me.InvokeAsync("GetCustInfoEx", New Object() {sDalrizaID, sPassword, nCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys, sKey}, Me.GetCustInfoExOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Skips the event when no handler is attached, dropping the reply.
        ''' </summary>
        Private Sub OnGetCustInfoExOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCustInfoExCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCustInfoExCompleted(Me, New GetCustInfoExCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns an Integer rather than a Boolean, and anItemCodes is in/out: the caller's array
        ''' is sent and then replaced by the reply's array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetRegList", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRegList(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef anItemCodes() As Integer, ByVal sKey As String) As Integer
            ' Four values in signature order, including the incoming anItemCodes array.
            Dim results() As Object = Me.Invoke("GetRegList", New Object() {sDalrizaID, sDalrizaPW, anItemCodes, sKey})
            ' Slot 1 is anItemCodes; a reply without it sets the caller's array to Nothing.
            anItemCodes = CType(results(1),Integer())
            ' Slot 0 is the Integer result; a Nothing there converts to 0.
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' anItemCodes is sent as given; the reply's array is retrieved through EndGetRegList.
        ''' </summary>
        Public Function BeginGetRegList(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal anItemCodes() As Integer, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetRegList", New Object() {sDalrizaID, sDalrizaPW, anItemCodes, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Writes slot 1 into anItemCodes only after EndInvoke succeeds, then returns the Integer
        ''' from slot 0.
        ''' </summary>
        Public Function EndGetRegList(ByVal asyncResult As System.IAsyncResult, ByRef anItemCodes() As Integer) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            anItemCodes = CType(results(1),Integer())
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState.
        ''' </summary>
        Public Overloads Sub GetRegListAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal anItemCodes() As Integer, ByVal sKey As String)
            Me.GetRegListAsync(sDalrizaID, sDalrizaPW, anItemCodes, sKey, Nothing)
        End Sub
        
        ''' <summary>
        ''' Creates the GetRegList completion delegate on first use and reuses it afterwards.
        ''' </summary>
        Public Overloads Sub GetRegListAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal anItemCodes() As Integer, ByVal sKey As String, ByVal userState As Object)
            If (Me.GetRegListOperationCompleted Is Nothing) Then
                Me.GetRegListOperationCompleted = AddressOf Me.OnGetRegListOperationCompleted
            End If
            ' Starts the request; the Integer result and item codes arrive in the
            ' GetRegListCompleted event arguments.
            Me.InvokeAsync("GetRegList", New Object() {sDalrizaID, sDalrizaPW, anItemCodes, sKey}, Me.GetRegListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRegListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRegListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments wrap the whole reply array, so the Integer result and the
                ' item codes are both available from them.
                RaiseEvent GetRegListCompleted(Me, New GetRegListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
