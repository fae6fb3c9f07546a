' Carries the outcome of each asynchronous web-service call to the handler of its Completed event.
' Each arguments class is built, through its Friend constructor, from the reply's values array,
' the exception if the call failed, the cancelled flag and the caller's user state; the handler
' then reads typed properties. Every getter first calls RaiseExceptionIfNecessary, so a failed or
' cancelled call shows up as an exception at the first read rather than as a default value. Only
' after that check does the getter index the stored array and convert the element to the
' property's type.
Option Strict Off
Option Explicit On

Namespace OTWebService
    
    ' The handlers of the proxy's Completed events, and the event arguments that the other files
    ' leave out: Result is the reply's value, the ByRef parameters follow in declaration order.
    ' An event with no reply value (or no operation here) gets the plain completion arguments.
    Public Delegate Sub CheckRegCodesCompletedEventHandler(ByVal sender As Object, ByVal e As CheckRegCodesCompletedEventArgs)
    Public Delegate Sub CheckCDKeysCompletedEventHandler(ByVal sender As Object, ByVal e As CheckCDKeysCompletedEventArgs)
    Public Delegate Sub DoSubscriptionCheckCompletedEventHandler(ByVal sender As Object, ByVal e As DoSubscriptionCheckCompletedEventArgs)
    Public Delegate Sub HasBrokerageAgreementCompletedEventHandler(ByVal sender As Object, ByVal e As HasBrokerageAgreementCompletedEventArgs)
    Public Delegate Sub HasOmniPilotAgreementCompletedEventHandler(ByVal sender As Object, ByVal e As HasOmniPilotAgreementCompletedEventArgs)
    Public Delegate Sub NewMessageCountCompletedEventHandler(ByVal sender As Object, ByVal e As NewMessageCountCompletedEventArgs)
    Public Delegate Sub SetDataFeedCompletedEventHandler(ByVal sender As Object, ByVal e As SetDataFeedCompletedEventArgs)
    Public Delegate Sub SetTradeTypeCompletedEventHandler(ByVal sender As Object, ByVal e As SetTradeTypeCompletedEventArgs)
    Public Delegate Sub SetOrderExecutionCompletedEventHandler(ByVal sender As Object, ByVal e As SetOrderExecutionCompletedEventArgs)
    Public Delegate Sub SetOrderExecutionByProductCompletedEventHandler(ByVal sender As Object, ByVal e As SetOrderExecutionByProductCompletedEventArgs)
    Public Delegate Sub SetOrderExecutionByProductExCompletedEventHandler(ByVal sender As Object, ByVal e As SetOrderExecutionByProductExCompletedEventArgs)
    Public Delegate Sub SavePositionCompletedEventHandler(ByVal sender As Object, ByVal e As SavePositionCompletedEventArgs)
    Public Delegate Sub SavePositionTransactionCompletedEventHandler(ByVal sender As Object, ByVal e As SavePositionTransactionCompletedEventArgs)
    Public Delegate Sub GetCustInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetCustInfoCompletedEventArgs)
    Public Delegate Sub GetCustInfoExCompletedEventHandler(ByVal sender As Object, ByVal e As GetCustInfoExCompletedEventArgs)
    Public Delegate Sub GetRegListCompletedEventHandler(ByVal sender As Object, ByVal e As GetRegListCompletedEventArgs)
    Public Delegate Sub GetBrokerageKeyCompletedEventHandler(ByVal sender As Object, ByVal e As GetBrokerageKeyCompletedEventArgs)
    ''' <summary>
    ''' This handler gets no Result property, so nothing here throws for a failed CurrentClubMember
    ''' call; the handler itself has to test e.Error and e.Cancelled before it treats the call as
    ''' done.
    ''' </summary>
    Public Delegate Sub CurrentClubMemberCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub SendEmailCompletedEventHandler(ByVal sender As Object, ByVal e As SendEmailCompletedEventArgs)
    ''' <summary>
    ''' As with CurrentClubMember, a failed SetOmniDataStatus call is visible to the handler only
    ''' through e.Error, because no getter here runs the failure check for it.
    ''' </summary>
    Public Delegate Sub SetOmniDataStatusCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub LoginUserCompletedEventHandler(ByVal sender As Object, ByVal e As LoginUserCompletedEventArgs)
    ''' <summary>
    ''' LogoutUser likewise reports failure only through e.Error; a handler that skips that test
    ''' treats a failed logout the same as a successful one.
    ''' </summary>
    Public Delegate Sub LogoutUserCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    Public Delegate Sub GetOmniDataSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As GetOmniDataSettingsCompletedEventArgs)
    Public Delegate Sub GetOmniDataCorrectionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetOmniDataCorrectionsCompletedEventArgs)
    Public Delegate Sub GetEarningsCalendarCompletedEventHandler(ByVal sender As Object, ByVal e As GetEarningsCalendarCompletedEventArgs)
    Public Delegate Sub EliteTraderNewStrategyCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderNewStrategyCompletedEventArgs)
    Public Delegate Sub EliteTraderGetStrategyNamesCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderGetStrategyNamesCompletedEventArgs)
    Public Delegate Sub EliteTraderGetStrategiesCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderGetStrategiesCompletedEventArgs)
    Public Delegate Sub EliteTraderRenameStrategyCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderRenameStrategyCompletedEventArgs)
    Public Delegate Sub EliteTraderSaveAccountCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderSaveAccountCompletedEventArgs)
    Public Delegate Sub EliteTraderSavePositionCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderSavePositionCompletedEventArgs)
    Public Delegate Sub EliteTraderSaveOrderCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderSaveOrderCompletedEventArgs)
    Public Delegate Sub EliteTraderSaveOrder2CompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderSaveOrder2CompletedEventArgs)
    Public Delegate Sub EliteTraderSaveOrder3CompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderSaveOrder3CompletedEventArgs)
    Public Delegate Sub EliteTraderVerifyOpenPositionsCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderVerifyOpenPositionsCompletedEventArgs)
    Public Delegate Sub EliteTraderStrategyHasNonSimulatedTradesCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderStrategyHasNonSimulatedTradesCompletedEventArgs)
    Public Delegate Sub EliteTraderStrategyTradeCountOfFundingStyleCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderStrategyTradeCountOfFundingStyleCompletedEventArgs)
    Public Delegate Sub EliteTraderStrategyTradeCountNotOfFundingStyleCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderStrategyTradeCountNotOfFundingStyleCompletedEventArgs)
    Public Delegate Sub EliteTraderStrategyTotalTradeCountCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderStrategyTotalTradeCountCompletedEventArgs)
    Public Delegate Sub EliteTraderDeleteSimulationRecordsCompletedEventHandler(ByVal sender As Object, ByVal e As EliteTraderDeleteSimulationRecordsCompletedEventArgs)
    
    ''' <summary>
    ''' Single Boolean reply. The results array is kept as given and read lazily, so nothing is
    ''' checked or converted until Result is first read.
    ''' </summary>
    Public Class SetDataFeedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Reply values in the order the constructor's caller put them; this class reads element 0
        ''' only. The array is not touched at all when the call failed or was cancelled, because the
        ''' getter throws first.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly can build these arguments. The base
        ''' constructor keeps exception, cancelled and userState, which the handler reads back as
        ''' Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws TargetInvocationException with Error as its inner exception when the call
                ' failed, or InvalidOperationException when it was cancelled; the array below is
                ' reached only for a call that completed.
                Me.RaiseExceptionIfNecessary
                ' CType from Object goes through the Visual Basic runtime: a Nothing element reads
                ' as False, a string such as "True" is converted rather than rejected, and an
                ' element that cannot convert throws InvalidCastException.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same single-Boolean shape as SetDataFeedCompletedEventArgs. An empty results array passes
    ''' the failure check and then throws IndexOutOfRangeException at the index.
    ''' </summary>
    Public Class SetTradeTypeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Runs again on every read, so each read of a failed call throws anew instead of
                ' handing back a cached value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean reply for SetOrderExecution; reading Result twice repeats both the failure check and
    ''' the conversion.
    ''' </summary>
    Public Class SetOrderExecutionCompletedEventArgs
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
    ''' Same layout as SetOrderExecutionCompletedEventArgs: one Boolean at element 0.
    ''' </summary>
    Public Class SetOrderExecutionByProductCompletedEventArgs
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
    ''' One Boolean at element 0, read only after the failure check passes.
    ''' </summary>
    Public Class SetOrderExecutionByProductExCompletedEventArgs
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
    ''' Boolean reply at element 0; a Nothing element reads as False, so a missing value looks the
    ''' same as a False reply.
    ''' </summary>
    Public Class SavePositionCompletedEventArgs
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
    ''' Boolean reply at element 0, converted by the Visual Basic runtime on each read.
    ''' </summary>
    Public Class SavePositionTransactionCompletedEventArgs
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
    ''' Three reply values: the String reply at 0, the customer number at 1 and the name at 2.
    ''' Example: with results {"A", 42, "B"}, nCustNum is 42 and sName is "B"; a Nothing at element
    ''' 1 reads as 0.
    ''' </summary>
    Public Class GetCustInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Converting a non-String element to String formats it, so an Integer 5 reads as
                ' "5"; a Nothing element stays Nothing rather than becoming an empty string.
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        Public ReadOnly Property nCustNum() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' A string element such as "42" is converted to 42; text that is not a number
                ' throws InvalidCastException.
                Return CType(Me.results(1),Integer)
            End Get
        End Property
        
        Public ReadOnly Property sName() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Five reply values: the String reply at 0, the customer number at 1, the Boolean flag at 2,
    ''' sDalrizaPW at 3 and the name at 4. sName sits at index 4 here but at 2 in
    ''' GetCustInfoCompletedEventArgs, so the two layouts cannot be swapped.
    ''' </summary>
    Public Class GetCustInfoExCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        Public ReadOnly Property nCustNum() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Integer)
            End Get
        End Property
        
        Public ReadOnly Property bGXTrader() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element reads as False.
                Return CType(Me.results(2),Boolean)
            End Get
        End Property
        
        Public ReadOnly Property sDalrizaPW() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(3),String)
            End Get
        End Property
        
        Public ReadOnly Property sName() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Index 4 is the last one read, so the results array needs at least five elements
                ' or this getter throws IndexOutOfRangeException.
                Return CType(Me.results(4),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Integer reply only. A Nothing element reads as 0, so a zero Result cannot be told apart from
    ''' a missing value.
    ''' </summary>
    Public Class GetRegListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean at 0 and the key string at 1. Neither getter looks at the other: sBrokerageKey can
    ''' be read even when Result is False.
    ''' </summary>
    Public Class GetBrokerageKeyCompletedEventArgs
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
        
        Public ReadOnly Property sBrokerageKey() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean reply at element 0 for SendEmail.
    ''' </summary>
    Public Class SendEmailCompletedEventArgs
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
    ''' Result is a Date. A Nothing element reads as Date's default value, midnight on 1 January of
    ''' year 1, and a string element is parsed as a date.
    ''' </summary>
    Public Class LoginUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Date
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Date)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Integer reply plus two string arrays held in separate elements. Nothing here ties
    ''' asOmniNames to asOmniValues; any pairing by index, and any length check, is left to the
    ''' reader.
    ''' </summary>
    Public Class GetOmniDataSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        Public ReadOnly Property asOmniNames() As String()
            Get
                Me.RaiseExceptionIfNecessary
                ' Converting to String() is a reference cast: the getter returns the stored array
                ' itself, so changes a handler makes to it are seen by every later read. A Nothing
                ' element returns Nothing, not an empty array.
                Return CType(Me.results(1),String())
            End Get
        End Property
        
        Public ReadOnly Property asOmniValues() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Eight reply values: the Integer reply, the most recent posted date, then six arrays whose
    ''' order and meaning match CDataCorrection's constructor parameters (symbol, country, symbol
    ''' type, exchange, periodicity, frequency). The symbol type and periodicity arrive as Short and
    ''' need a conversion to their enumerations before they can be passed to that constructor.
    ''' </summary>
    Public Class GetOmniDataCorrectionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        ''' <summary>
        ''' A Nothing element reads as Date's default value, midnight on 1 January of year 1.
        ''' </summary>
        Public ReadOnly Property dMostRecentPostedDate() As Date
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Date)
            End Get
        End Property
        
        Public ReadOnly Property asSymbol() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String())
            End Get
        End Property
        
        Public ReadOnly Property asCountry() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(3),String())
            End Get
        End Property
        
        Public ReadOnly Property anSymbolType() As Short()
            Get
                Me.RaiseExceptionIfNecessary
                ' The cast to Short() is exact: an array of another element type, such as
                ' Integer(), throws InvalidCastException instead of being converted.
                Return CType(Me.results(4),Short())
            End Get
        End Property
        
        Public ReadOnly Property asExchange() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(5),String())
            End Get
        End Property
        
        Public ReadOnly Property anPeriodicity() As Short()
            Get
                Me.RaiseExceptionIfNecessary
                ' Same exact Short() cast as anSymbolType; the same array is returned on every
                ' read.
                Return CType(Me.results(6),Short())
            End Get
        End Property
        
        Public ReadOnly Property anFrequency() As Short()
            Get
                Me.RaiseExceptionIfNecessary
                ' Index 7 is the last one read, so the results array needs eight elements for
                ' every getter of this class to succeed.
                Return CType(Me.results(7),Short())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The whole reply arrives as one String at element 0, and any parsing is left to the handler.
    ''' </summary>
    Public Class GetEarningsCalendarCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean at 0 and an error string at 1. sError is read on its own, whatever Result is.
    ''' </summary>
    Public Class EliteTraderNewStrategyCompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Integer reply at 0 and nStrategyCount at 1. These are two separate elements, and nothing
    ''' here relates one to the other.
    ''' </summary>
    Public Class EliteTraderGetStrategyNamesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        Public ReadOnly Property nStrategyCount() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result casts element 0 to CStrategyName; an element of an unrelated type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Class EliteTraderGetStrategiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As CStrategyName
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CStrategyName)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean at 0 and sError at 1, the same two-value layout as
    ''' EliteTraderNewStrategyCompletedEventArgs.
    ''' </summary>
    Public Class EliteTraderRenameStrategyCompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Two values: the Boolean reply and the error text. Example: with results {False, "x"}, Result
    ''' is False and sError is "x".
    ''' </summary>
    Public Class EliteTraderSaveAccountCompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean at 0 and sError at 1; a Nothing at element 1 reads as Nothing.
    ''' </summary>
    Public Class EliteTraderSavePositionCompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean at 0 and sError at 1.
    ''' </summary>
    Public Class EliteTraderSaveOrderCompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same two-value layout as EliteTraderSaveOrderCompletedEventArgs.
    ''' </summary>
    Public Class EliteTraderSaveOrder2CompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same two-value layout as the other SaveOrder arguments: Boolean at 0, sError at 1.
    ''' </summary>
    Public Class EliteTraderSaveOrder3CompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result casts element 0 to ETPosition; an element of an unrelated type throws
    ''' InvalidCastException.
    ''' </summary>
    Public Class EliteTraderVerifyOpenPositionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As ETPosition
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),ETPosition)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean reply only, with no error text, unlike most Elite Trader arguments here.
    ''' </summary>
    Public Class EliteTraderStrategyHasNonSimulatedTradesCompletedEventArgs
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
    ''' Three values: the Boolean at 0, the trade count at 1 and the error text at 2. sError sits at
    ''' index 2 here, not at 1 as in the two-value Elite Trader classes.
    ''' </summary>
    Public Class EliteTraderStrategyTradeCountOfFundingStyleCompletedEventArgs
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
        
        Public ReadOnly Property nTradeCount() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element reads as 0, so a zero count cannot be told apart from a
                ' missing one.
                Return CType(Me.results(1),Integer)
            End Get
        End Property
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same three-value layout as EliteTraderStrategyTradeCountOfFundingStyleCompletedEventArgs:
    ''' Boolean, then count, then error text.
    ''' </summary>
    Public Class EliteTraderStrategyTradeCountNotOfFundingStyleCompletedEventArgs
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
        
        Public ReadOnly Property nTradeCount() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Integer)
            End Get
        End Property
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Index 2 means the results array needs three elements.
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same three-value layout as the other trade-count arguments: Boolean at 0, nTradeCount at 1,
    ''' sError at 2.
    ''' </summary>
    Public Class EliteTraderStrategyTotalTradeCountCompletedEventArgs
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
        
        Public ReadOnly Property nTradeCount() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' Example: with results {True, 7, ""}, Result is True, nTradeCount is 7 and sError
                ' is an empty string.
                Return CType(Me.results(1),Integer)
            End Get
        End Property
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Two values: the Boolean at 0 and sError at 1.
    ''' </summary>
    Public Class EliteTraderDeleteSimulationRecordsCompletedEventArgs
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
        
        Public ReadOnly Property sError() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Like every getter here, this throws for a failed or cancelled call before it
                ' reads index 1.
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
End Namespace
