' Acts as a client for a SOAP web service over HTTP, and inherits message building, sending and
' reply parsing from SoapHttpClientProtocol. It declares a SendOrPostCallback field for each
' remote operation, along with Completed events through which asynchronous calls can report their
' results. The constructor sets a default endpoint. Url and UseDefaultCredentials are shadowed so
' that they share one private flag. Default credentials that were switched on automatically for a
' local file-system endpoint are switched off again when the endpoint moves elsewhere, but a
' credentials choice the caller made is kept through any later Url change.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OTWebService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="OTWebServiceSoap", [Namespace]:="http://tempuri.org/OTWebService/Service1")>  _
    Partial Public Class OTWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' These SendOrPostCallback delegates take a single Object state argument, which is the
        ''' shape used when work is posted back through a SynchronizationContext. Each operation has
        ''' its own field so that the completion of one call type cannot be routed to another.
        ''' </summary>
        Private CheckRegCodesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckCDKeysOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DoSubscriptionCheckOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasBrokerageAgreementOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HasOmniPilotAgreementOperationCompleted As System.Threading.SendOrPostCallback
        
        Private NewMessageCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetDataFeedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetTradeTypeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetOrderExecutionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetOrderExecutionByProductOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetOrderExecutionByProductExOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SavePositionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SavePositionTransactionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCustInfoExOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRegListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetBrokerageKeyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CurrentClubMemberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SendEmailOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetOmniDataStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoginUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogoutUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetOmniDataSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetOmniDataCorrectionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetEarningsCalendarOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderNewStrategyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderGetStrategyNamesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderGetStrategiesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderRenameStrategyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderSaveAccountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderSavePositionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderSaveOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderSaveOrder2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private EliteTraderSaveOrder3OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This operation has a completion callback slot like the others. Its name, unlike the
        ''' fields above, has no paired Completed event among the declarations that follow.
        ''' </summary>
        Private EliteTraderVerifyOpenPositionsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False when default credentials were enabled only by the constructor's
        ''' local-endpoint check, and True once the credentials choice counts as deliberate. The Url
        ''' setter reads it to decide whether it may undo that automatic choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor must run first so that the inherited Url and credential
            ' properties exist before they are touched here.
            MyBase.New
            ' This assignment goes through the shadowed Url setter below, not straight to the
            ' base. At that moment the explicit flag still holds its Boolean default of False.
            Me.Url = "http://www.tradingservice.example/OTWebService/OTWebService.asmx"
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property also sets the explicit flag to True as a
                ' side effect, so the next line must run after this one.
                Me.UseDefaultCredentials = true
                ' This resets the flag that the line above just set, which marks the credentials
                ' as an automatic choice that a later move to a remote Url may reverse. Swapping
                ' these two lines would leave the flag True and lock the credentials on.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the credentials are left at the base default, and that
                ' default is treated as settled, so no later Url change will alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This is declared Shadows so that every Url change, including the one in the constructor,
        ''' passes through the credential check before it reaches the base.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold. The old Url tested local, the credentials were
                ' enabled automatically, and the new Url does not test local. For example, suppose
                ' the constructor enabled credentials for a local path, and the caller then
                ' assigns a remote address: the credentials are turned off. If the caller had set
                ' UseDefaultCredentials to True beforehand, the flag would be True, and the
                ' setting would survive.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to MyBase rather than the shadowed property, so the explicit
                    ' flag stays False. Going through the shadowed property would wrongly record
                    ' the reset as a caller's choice.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The check above compares the old base value with the new one, so the base Url
                ' must only be replaced after that comparison.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' This is shadowed so that any assignment by a caller is recorded as explicit, which
        ''' protects it from the automatic reset in the Url setter.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The value is stored on the base first, so the inherited request logic sees it
                ' regardless of the flag.
                MyBase.UseDefaultCredentials = value
                ' Any assignment counts as explicit, including False and a value equal to the
                ' current one. After that, no Url change turns the credentials off again.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event CheckRegCodesCompleted As CheckRegCodesCompletedEventHandler
        
        '''<remarks/>
        Public Event CheckCDKeysCompleted As CheckCDKeysCompletedEventHandler
        
        '''<remarks/>
        Public Event DoSubscriptionCheckCompleted As DoSubscriptionCheckCompletedEventHandler
        
        '''<remarks/>
        Public Event HasBrokerageAgreementCompleted As HasBrokerageAgreementCompletedEventHandler
        
        '''<remarks/>
        Public Event HasOmniPilotAgreementCompleted As HasOmniPilotAgreementCompletedEventHandler
        
        '''<remarks/>
        Public Event NewMessageCountCompleted As NewMessageCountCompletedEventHandler
        
        '''<remarks/>
        Public Event SetDataFeedCompleted As SetDataFeedCompletedEventHandler
        
        '''<remarks/>
        Public Event SetTradeTypeCompleted As SetTradeTypeCompletedEventHandler
        
        '''<remarks/>
        Public Event SetOrderExecutionCompleted As SetOrderExecutionCompletedEventHandler
        
        '''<remarks/>
        Public Event SetOrderExecutionByProductCompleted As SetOrderExecutionByProductCompletedEventHandler
        
        '''<remarks/>
        Public Event SetOrderExecutionByProductExCompleted As SetOrderExecutionByProductExCompletedEventHandler
        
        '''<remarks/>
        Public Event SavePositionCompleted As SavePositionCompletedEventHandler
        
        '''<remarks/>
        Public Event SavePositionTransactionCompleted As SavePositionTransactionCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCustInfoCompleted As GetCustInfoCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCustInfoExCompleted As GetCustInfoExCompletedEventHandler
        
        '''<remarks/>
        Public Event GetRegListCompleted As GetRegListCompletedEventHandler
        
        '''<remarks/>
        Public Event GetBrokerageKeyCompleted As GetBrokerageKeyCompletedEventHandler
        
        '''<remarks/>
        Public Event CurrentClubMemberCompleted As CurrentClubMemberCompletedEventHandler
        
        '''<remarks/>
        Public Event SendEmailCompleted As SendEmailCompletedEventHandler
        
        '''<remarks/>
        Public Event SetOmniDataStatusCompleted As SetOmniDataStatusCompletedEventHandler
        
        '''<remarks/>
        Public Event LoginUserCompleted As LoginUserCompletedEventHandler
        
        '''<remarks/>
        Public Event LogoutUserCompleted As LogoutUserCompletedEventHandler
        
        '''<remarks/>
        Public Event GetOmniDataSettingsCompleted As GetOmniDataSettingsCompletedEventHandler
        
        '''<remarks/>
        Public Event GetOmniDataCorrectionsCompleted As GetOmniDataCorrectionsCompletedEventHandler
        
        '''<remarks/>
        Public Event GetEarningsCalendarCompleted As GetEarningsCalendarCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderNewStrategyCompleted As EliteTraderNewStrategyCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderGetStrategyNamesCompleted As EliteTraderGetStrategyNamesCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderGetStrategiesCompleted As EliteTraderGetStrategiesCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderRenameStrategyCompleted As EliteTraderRenameStrategyCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderSaveAccountCompleted As EliteTraderSaveAccountCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderSavePositionCompleted As EliteTraderSavePositionCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderSaveOrderCompleted As EliteTraderSaveOrderCompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderSaveOrder2Completed As EliteTraderSaveOrder2CompletedEventHandler
        
        '''<remarks/>
        Public Event EliteTraderSaveOrder3Completed As EliteTraderSaveOrder3CompletedEventHandler
        
    End Class
    
End Namespace
