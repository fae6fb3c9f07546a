' Sends six SOAP operations of the service through the web-service client methods Invoke,
' BeginInvoke, EndInvoke and InvokeAsync: a brokerage key lookup, user login and logout, an e-mail
' send, and two settings and corrections queries. Each operation has three forms that share one
' message format: a blocking call, a Begin/End pair, and an event-based pair. In the event-based
' pair, a private handler turns the raw completion into the typed Completed event. Arguments go
' out as an object array in declared order, and replies are read back by index from the returned
' object array.
Option Strict Off
Option Explicit On

Namespace OTWebService
    
    ''' <summary>
    ''' The operations that CWebComm calls and the other parts of the proxy leave out, in the form
    ''' of the others: a blocking call, the Begin/End pair and the event-based pair. ByRef parameters
    ''' are sent and come back after the return value, in declaration order.
    ''' </summary>
    Partial Public Class OTWebService
        
        ''' <summary>
        ''' The attribute sets the SOAP action and the request and response namespaces for a
        ''' document/literal wrapped message. These must match what the service publishes, or the
        ''' server will not dispatch the call. The same attribute form appears on each blocking
        ''' method below.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetBrokerageKey", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetBrokerageKey(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef sBrokerageKey As String, ByVal sSiteKey As String) As Boolean
            ' sBrokerageKey is sent as well as received because it is ByRef, so whatever the
            ' caller holds goes out in the request before the server's reply replaces it.
            Dim results() As Object = Me.Invoke("GetBrokerageKey", New Object() {sDalrizaID, sDalrizaPW, sBrokerageKey, sSiteKey})
            ' For example, a reply of {True, "K1"} sets sBrokerageKey to "K1" and returns True. If
            ' the parameter order changes, this index must change with it.
            sBrokerageKey = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The ByRef parameter becomes ByVal here: its value goes out with the request, and the
        ''' server's new value can only be read through EndGetBrokerageKey. The callback runs when
        ''' the reply arrives, and asyncState is carried on the returned IAsyncResult.
        ''' </summary>
        Public Function BeginGetBrokerageKey(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBrokerageKey As String, ByVal sSiteKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetBrokerageKey", New Object() {sDalrizaID, sDalrizaPW, sBrokerageKey, sSiteKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must be given the IAsyncResult from BeginGetBrokerageKey. EndInvoke waits for the reply
        ''' if it has not yet arrived and rethrows any error from the call, so sBrokerageKey is only
        ''' set when the call succeeded.
        ''' </summary>
        Public Function EndGetBrokerageKey(ByVal asyncResult As System.IAsyncResult, ByRef sBrokerageKey As String) As Boolean
            ' Reads the reply with the same layout as the blocking form, so the return value is at
            ' 0 and the key at 1.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            sBrokerageKey = CType(results(1),String)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as userState, so the GetBrokerageKeyCompleted handler gets no state that
        ''' tells this call apart from others.
        ''' </summary>
        Public Overloads Sub GetBrokerageKeyAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBrokerageKey As String, ByVal sSiteKey As String)
            Me.GetBrokerageKeyAsync(sDalrizaID, sDalrizaPW, sBrokerageKey, sSiteKey, Nothing)
        End Sub
        
        Public Overloads Sub GetBrokerageKeyAsync(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sBrokerageKey As String, ByVal sSiteKey As String, ByVal userState As Object)
            ' The completion delegate is made on the first call and kept, so later calls reuse the
            ' same instance rather than building a new one each time.
            If (Me.GetBrokerageKeyOperationCompleted Is Nothing) Then
                Me.GetBrokerageKeyOperationCompleted = AddressOf Me.OnGetBrokerageKeyOperationCompleted
            End If
            ' InvokeAsync returns at once. When the reply comes, the delegate runs with an
            ' InvokeCompletedEventArgs, posted through the caller's synchronization context, so a
            ' Windows Forms caller gets the event on its UI thread.
            Me.InvokeAsync("GetBrokerageKey", New Object() {sDalrizaID, sDalrizaPW, sBrokerageKey, sSiteKey}, Me.GetBrokerageKeyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' arg is the InvokeCompletedEventArgs built by InvokeAsync, so the cast holds. It carries
        ''' the results, any error, the cancel flag and the caller's userState.
        ''' </summary>
        Private Sub OnGetBrokerageKeyOperationCompleted(ByVal arg As Object)
            ' When no handler is attached to GetBrokerageKeyCompleted, the reply, and any error it
            ' holds, is dropped without notice.
            If (Not (Me.GetBrokerageKeyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw Results array is passed on as is, so the typed args read the Boolean and
                ' the new key from the same positions the blocking call uses.
                RaiseEvent GetBrokerageKeyCompleted(Me, New GetBrokerageKeyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends thirteen strings and returns only a Date. No parameter is ByRef, so the reply
        ''' holds a single value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/LoginUser", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoginUser(ByVal sProvider As String, ByVal sUserId As String, ByVal sServiceType As String, ByVal sProduct As String, ByVal sProductVersion As String, ByVal sAPIVersion As String, ByVal sOSVersion As String, ByVal sComputerId As String, ByVal sStreamServer As String, ByVal sHistoryServer As String, ByVal sCompositeServer As String, ByVal sMisc As String, ByVal sKey As String) As Date
            ' The order in this array must follow the parameter list exactly. Swapping two strings
            ' would still compile and serialize, but would send each value under the other's
            ' element name.
            Dim results() As Object = Me.Invoke("LoginUser", New Object() {sProvider, sUserId, sServiceType, sProduct, sProductVersion, sAPIVersion, sOSVersion, sComputerId, sStreamServer, sHistoryServer, sCompositeServer, sMisc, sKey})
            ' Only index 0 is present in the reply, because there are no ByRef parameters to echo
            ' back.
            Return CType(results(0),Date)
        End Function
        
        ''' <summary>
        ''' All thirteen strings go out exactly as in the blocking form. The Date is read later by
        ''' EndLoginUser.
        ''' </summary>
        Public Function BeginLoginUser(ByVal sProvider As String, ByVal sUserId As String, ByVal sServiceType As String, ByVal sProduct As String, ByVal sProductVersion As String, ByVal sAPIVersion As String, ByVal sOSVersion As String, ByVal sComputerId As String, ByVal sStreamServer As String, ByVal sHistoryServer As String, ByVal sCompositeServer As String, ByVal sMisc As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("LoginUser", New Object() {sProvider, sUserId, sServiceType, sProduct, sProductVersion, sAPIVersion, sOSVersion, sComputerId, sStreamServer, sHistoryServer, sCompositeServer, sMisc, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Like the blocking form, this reads only results(0), and EndInvoke rethrows a SOAP fault
        ''' or transport error raised by the call.
        ''' </summary>
        Public Function EndLoginUser(ByVal asyncResult As System.IAsyncResult) As Date
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Date)
        End Function
        
        ''' <summary>
        ''' Uses Nothing as userState, leaving the LoginUserCompleted handler with no state to match
        ''' the reply to this call.
        ''' </summary>
        Public Overloads Sub LoginUserAsync(ByVal sProvider As String, ByVal sUserId As String, ByVal sServiceType As String, ByVal sProduct As String, ByVal sProductVersion As String, ByVal sAPIVersion As String, ByVal sOSVersion As String, ByVal sComputerId As String, ByVal sStreamServer As String, ByVal sHistoryServer As String, ByVal sCompositeServer As String, ByVal sMisc As String, ByVal sKey As String)
            Me.LoginUserAsync(sProvider, sUserId, sServiceType, sProduct, sProductVersion, sAPIVersion, sOSVersion, sComputerId, sStreamServer, sHistoryServer, sCompositeServer, sMisc, sKey, Nothing)
        End Sub
        
        Public Overloads Sub LoginUserAsync(ByVal sProvider As String, ByVal sUserId As String, ByVal sServiceType As String, ByVal sProduct As String, ByVal sProductVersion As String, ByVal sAPIVersion As String, ByVal sOSVersion As String, ByVal sComputerId As String, ByVal sStreamServer As String, ByVal sHistoryServer As String, ByVal sCompositeServer As String, ByVal sMisc As String, ByVal sKey As String, ByVal userState As Object)
            If (Me.LoginUserOperationCompleted Is Nothing) Then
                Me.LoginUserOperationCompleted = AddressOf Me.OnLoginUserOperationCompleted
            End If
            ' Uses its own completion delegate, so a LoginUser reply raises only
            ' LoginUserCompleted, even while calls of other operations are pending.
            Me.InvokeAsync("LoginUser", New Object() {sProvider, sUserId, sServiceType, sProduct, sProductVersion, sAPIVersion, sOSVersion, sComputerId, sStreamServer, sHistoryServer, sCompositeServer, sMisc, sKey}, Me.LoginUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoginUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args get the Results array and so find the Date at index 0.
                RaiseEvent LoginUserCompleted(Me, New LoginUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A Sub: the operation has no return value and no ByRef parameters, so nothing is read
        ''' from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/LogoutUser", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogoutUser(ByVal sProvider As String, ByVal sUserId As String, ByVal dLoginDate As Date, ByVal nNumSymbols As Integer, ByVal anSymbolTypes() As Short, ByVal anPeriodicities() As Short, ByVal anCompressions() As Short, ByVal sKey As String)
            ' Nothing here checks that anSymbolTypes, anPeriodicities and anCompressions have
            ' nNumSymbols elements. The three arrays and the count go out as given.
            Me.Invoke("LogoutUser", New Object() {sProvider, sUserId, dLoginDate, nNumSymbols, anSymbolTypes, anPeriodicities, anCompressions, sKey})
        End Sub
        
        Public Function BeginLogoutUser(ByVal sProvider As String, ByVal sUserId As String, ByVal dLoginDate As Date, ByVal nNumSymbols As Integer, ByVal anSymbolTypes() As Short, ByVal anPeriodicities() As Short, ByVal anCompressions() As Short, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same eight values go out as in the blocking call, with callback and asyncState
            ' kept apart from the message.
            Return Me.BeginInvoke("LogoutUser", New Object() {sProvider, sUserId, dLoginDate, nNumSymbols, anSymbolTypes, anPeriodicities, anCompressions, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke is still needed to finish the call and to surface any error, even though it
        ''' returns nothing used here.
        ''' </summary>
        Public Sub EndLogoutUser(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub LogoutUserAsync(ByVal sProvider As String, ByVal sUserId As String, ByVal dLoginDate As Date, ByVal nNumSymbols As Integer, ByVal anSymbolTypes() As Short, ByVal anPeriodicities() As Short, ByVal anCompressions() As Short, ByVal sKey As String)
            ' Forwards with Nothing as userState.
            Me.LogoutUserAsync(sProvider, sUserId, dLoginDate, nNumSymbols, anSymbolTypes, anPeriodicities, anCompressions, sKey, Nothing)
        End Sub
        
        Public Overloads Sub LogoutUserAsync(ByVal sProvider As String, ByVal sUserId As String, ByVal dLoginDate As Date, ByVal nNumSymbols As Integer, ByVal anSymbolTypes() As Short, ByVal anPeriodicities() As Short, ByVal anCompressions() As Short, ByVal sKey As String, ByVal userState As Object)
            If (Me.LogoutUserOperationCompleted Is Nothing) Then
                ' Created once and reused, as for the other operations.
                Me.LogoutUserOperationCompleted = AddressOf Me.OnLogoutUserOperationCompleted
            End If
            Me.InvokeAsync("LogoutUser", New Object() {sProvider, sUserId, dLoginDate, nNumSymbols, anSymbolTypes, anPeriodicities, anCompressions, sKey}, Me.LogoutUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogoutUserOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Plain AsyncCompletedEventArgs is used because there are no results.
                ' invokeArgs.Results is left unread, and only the error, cancel flag and userState
                ' reach the handler.
                RaiseEvent LogoutUserCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Returns the server's Boolean. nCustNum and bHighPriority travel as XML integer and
        ''' boolean values, and the other seven arguments as strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/SendEmail", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sKey As String) As Boolean
            ' The nine values must stay in signature order. sKey goes last, as it does in every
            ' other operation of this file.
            Dim results() As Object = Me.Invoke("SendEmail", New Object() {nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, sKey})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginSendEmail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SendEmail", New Object() {nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Reads the Boolean from index 0, the only reply value, after EndInvoke has rethrown any
        ''' error.
        ''' </summary>
        Public Function EndSendEmail(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub SendEmailAsync(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sKey As String)
            Me.SendEmailAsync(nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, sKey, Nothing)
        End Sub
        
        Public Overloads Sub SendEmailAsync(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean, ByVal sKey As String, ByVal userState As Object)
            If (Me.SendEmailOperationCompleted Is Nothing) Then
                Me.SendEmailOperationCompleted = AddressOf Me.OnSendEmailOperationCompleted
            End If
            ' Replies arrive through SendEmailOperationCompleted, which is kept per instance after
            ' its first creation.
            Me.InvokeAsync("SendEmail", New Object() {nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, sKey}, Me.SendEmailOperationCompleted, userState)
        End Sub
        
        Private Sub OnSendEmailOperationCompleted(ByVal arg As Object)
            If (Not (Me.SendEmailCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args take the whole Results array, with the Boolean at index 0.
                RaiseEvent SendEmailCompleted(Me, New SendEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Both arrays are ByRef: whatever the caller passes goes out in the request, and the
        ''' arrays in the reply replace the caller's references, so the old arrays are not filled in
        ''' place.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetOmniDataSettings", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOmniDataSettings(ByRef asOmniNames() As String, ByRef asOmniValues() As String, ByVal sKey As String) As Integer
            ' The arrays are sent even when the caller only wants them filled, because ByRef
            ' parameters form part of the request message.
            Dim results() As Object = Me.Invoke("GetOmniDataSettings", New Object() {asOmniNames, asOmniValues, sKey})
            ' Index 1 and 2 follow the ByRef parameters' order. For example, a reply of {2,
            ' {"a","b"}, {"x","y"}} sets asOmniNames to {"a","b"} and asOmniValues to {"x","y"},
            ' and returns 2.
            asOmniNames = CType(results(1),String())
            asOmniValues = CType(results(2),String())
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Nothing here checks the arrays, so Nothing may be passed for both. The reply's arrays
        ''' come back only through EndGetOmniDataSettings.
        ''' </summary>
        Public Function BeginGetOmniDataSettings(ByVal asOmniNames() As String, ByVal asOmniValues() As String, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetOmniDataSettings", New Object() {asOmniNames, asOmniValues, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Writes the reply into the caller's variables with the same index layout as the blocking
        ''' call, and only after EndInvoke has succeeded.
        ''' </summary>
        Public Function EndGetOmniDataSettings(ByVal asyncResult As System.IAsyncResult, ByRef asOmniNames() As String, ByRef asOmniValues() As String) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            asOmniNames = CType(results(1),String())
            asOmniValues = CType(results(2),String())
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState.
        ''' </summary>
        Public Overloads Sub GetOmniDataSettingsAsync(ByVal asOmniNames() As String, ByVal asOmniValues() As String, ByVal sKey As String)
            Me.GetOmniDataSettingsAsync(asOmniNames, asOmniValues, sKey, Nothing)
        End Sub
        
        Public Overloads Sub GetOmniDataSettingsAsync(ByVal asOmniNames() As String, ByVal asOmniValues() As String, ByVal sKey As String, ByVal userState As Object)
            If (Me.GetOmniDataSettingsOperationCompleted Is Nothing) Then
                Me.GetOmniDataSettingsOperationCompleted = AddressOf Me.OnGetOmniDataSettingsOperationCompleted
            End If
            ' The input arrays go out ByVal, so the caller's variables stay unchanged; the new
            ' arrays reach the handler only through the completed args.
            Me.InvokeAsync("GetOmniDataSettings", New Object() {asOmniNames, asOmniValues, sKey}, Me.GetOmniDataSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetOmniDataSettingsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetOmniDataSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args get the whole Results array, with the count at index 0 and the
                ' two arrays at 1 and 2.
                RaiseEvent GetOmniDataSettingsCompleted(Me, New GetOmniDataSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' dSinceDate only goes out. dMostRecentPostedDate and the six arrays go out and come back,
        ''' so the reply has eight values, with the Integer at index 0.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/OTWebService/Service1/GetOmniDataCorrections", RequestNamespace:="http://tempuri.org/OTWebService/Service1", ResponseNamespace:="http://tempuri.org/OTWebService/Service1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetOmniDataCorrections(ByVal dSinceDate As Date, ByRef dMostRecentPostedDate As Date, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef anSymbolType() As Short, ByRef asExchange() As String, ByRef anPeriodicity() As Short, ByRef anFrequency() As Short, ByVal sKey As String) As Integer
            ' The array must keep the signature's order so that each value lands in the right
            ' message part.
            Dim results() As Object = Me.Invoke("GetOmniDataCorrections", New Object() {dSinceDate, dMostRecentPostedDate, asSymbol, asCountry, anSymbolType, asExchange, anPeriodicity, anFrequency, sKey})
            ' Index n holds the nth ByRef parameter: 1 is dMostRecentPostedDate, 2 asSymbol, 3
            ' asCountry, 4 anSymbolType, 5 asExchange, 6 anPeriodicity and 7 anFrequency. Adding a
            ' ByRef parameter in the middle shifts every later index here and in
            ' EndGetOmniDataCorrections.
            dMostRecentPostedDate = CType(results(1),Date)
            asSymbol = CType(results(2),String())
            asCountry = CType(results(3),String())
            anSymbolType = CType(results(4),Short())
            asExchange = CType(results(5),String())
            anPeriodicity = CType(results(6),Short())
            anFrequency = CType(results(7),Short())
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Begin takes every ByRef value ByVal, so the caller's variables are not touched until
        ''' EndGetOmniDataCorrections writes the reply into them.
        ''' </summary>
        Public Function BeginGetOmniDataCorrections(ByVal dSinceDate As Date, ByVal dMostRecentPostedDate As Date, ByVal asSymbol() As String, ByVal asCountry() As String, ByVal anSymbolType() As Short, ByVal asExchange() As String, ByVal anPeriodicity() As Short, ByVal anFrequency() As Short, ByVal sKey As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetOmniDataCorrections", New Object() {dSinceDate, dMostRecentPostedDate, asSymbol, asCountry, anSymbolType, asExchange, anPeriodicity, anFrequency, sKey}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Reads the same indexes as the blocking form, so the two must be kept in step whenever
        ''' the operation changes.
        ''' </summary>
        Public Function EndGetOmniDataCorrections(ByVal asyncResult As System.IAsyncResult, ByRef dMostRecentPostedDate As Date, ByRef asSymbol() As String, ByRef asCountry() As String, ByRef anSymbolType() As Short, ByRef asExchange() As String, ByRef anPeriodicity() As Short, ByRef anFrequency() As Short) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            dMostRecentPostedDate = CType(results(1),Date)
            asSymbol = CType(results(2),String())
            asCountry = CType(results(3),String())
            anSymbolType = CType(results(4),Short())
            asExchange = CType(results(5),String())
            anPeriodicity = CType(results(6),Short())
            anFrequency = CType(results(7),Short())
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub GetOmniDataCorrectionsAsync(ByVal dSinceDate As Date, ByVal dMostRecentPostedDate As Date, ByVal asSymbol() As String, ByVal asCountry() As String, ByVal anSymbolType() As Short, ByVal asExchange() As String, ByVal anPeriodicity() As Short, ByVal anFrequency() As Short, ByVal sKey As String)
            ' Forwards with Nothing as userState.
            Me.GetOmniDataCorrectionsAsync(dSinceDate, dMostRecentPostedDate, asSymbol, asCountry, anSymbolType, asExchange, anPeriodicity, anFrequency, sKey, Nothing)
        End Sub
        
        Public Overloads Sub GetOmniDataCorrectionsAsync(ByVal dSinceDate As Date, ByVal dMostRecentPostedDate As Date, ByVal asSymbol() As String, ByVal asCountry() As String, ByVal anSymbolType() As Short, ByVal asExchange() As String, ByVal anPeriodicity() As Short, ByVal anFrequency() As Short, ByVal sKey As String, ByVal userState As Object)
            If (Me.GetOmniDataCorrectionsOperationCompleted Is Nothing) Then
                Me.GetOmniDataCorrectionsOperationCompleted = AddressOf Me.OnGetOmniDataCorrectionsOperationCompleted
            End If
            ' The completed handler receives every reply value through the event args, since none
            ' of these parameters is ByRef.
            Me.InvokeAsync("GetOmniDataCorrections", New Object() {dSinceDate, dMostRecentPostedDate, asSymbol, asCountry, anSymbolType, asExchange, anPeriodicity, anFrequency, sKey}, Me.GetOmniDataCorrectionsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetOmniDataCorrectionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetOmniDataCorrectionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The typed args read the same eight positions from Results as the blocking call.
                RaiseEvent GetOmniDataCorrectionsCompleted(Me, New GetOmniDataCorrectionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
