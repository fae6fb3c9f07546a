Imports System.Runtime.InteropServices
Imports ZenveLor
''' <summary>
''' Container class that compiles data for brokerage reports -- account data/summary, positions (open/closed) data/summary,
''' transaction data/summary, orders data/summary
''' </summary>
Public Class CBrokerage
#Region "Top - Declares"

    ''' <summary>
    ''' Each schema file name is handed to CCrystalUtils.SetFromXMLSchema by its matching
    ''' Get...DataSchema method. The Equity schema goes with the Equity dataset name below.
    ''' </summary>
    Private Const ACCOUNT_DATA_SCHEMA As String = "Brokerage_Accounts.xsd"
    Private Const POSITION_DATA_SCHEMA As String = "Brokerage_Positions.xsd"
    Private Const ORDER_DATA_SCHEMA As String = "Brokerage_Orders.xsd"
    Private Const TRANSACTION_DATA_SCHEMA As String = "Brokerage_Transactions.xsd"
    Private Const STATS_DS_SCHEMA_NAME As String = "Equity.xsd"
    Private Const STATS_DS_NAME As String = "Equity"

    ''' <summary>
    ''' Each title is used twice: as the REPORT_TITLE header parameter and as the title given to
    ''' ShowReport. Editing one constant changes both.
    ''' </summary>
    Private Const ACCOUNT_TITLE As String = "Account Summary Report"
    Private Const OPEN_POSITION_TITLE As String = "Open Position Summary Report"
    Private Const CLOSED_POSITION_TITLE As String = "Closed Position Summary Report"
    Private Const OPEN_ORDER_TITLE As String = "Open Order Summary Report"
    Private Const TRANSACTION_TITLE As String = "Transaction Summary Report"
    Private Const SCHEDULE_D_TITLE As String = "Schedule D Report"

    ''' <summary>
    ''' This is Nothing until the Brokerage property is set. Every report's BROKER header takes
    ''' whatever value this holds when the report is generated.
    ''' </summary>
    Private msBrokerage As String
    Private moStats As DataSet

    ''' <summary>
    ''' sBrokerage names the broker in every report's header.
    ''' </summary>
    Public Sub New(ByVal sBrokerage As String)
        MyBase.New()
        msBrokerage = sBrokerage
    End Sub

#End Region
#Region "Top - Cleanup"
    ' The Dispose method must be called to close and
    ' release all resources.
    Public Sub Dispose()
        Dim sSource As String = String.Empty

        ' Calling Dispose again does no harm, because after the first call moStats is Nothing and
        ' the dispose step is skipped.
        Try
            ' clean up our collections
            If moStats IsNot Nothing Then
                moStats.Dispose()
            End If
            moStats = Nothing

            GC.SuppressFinalize(Me)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            ' The When filter runs before the stack unwinds, while Marshal.GetExceptionPointers
            ' still describes the failing exception. Exceptions the filter rejects are not caught
            ' and pass to the caller. Caught ones are logged and go no further.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub

    Public Sub GetAccountDataSchema(ByVal dsAccountData As DataSet)
        Dim sSource As String = String.Empty

        Try
            ' A Nothing dataset returns silently, with no error and no tables. Otherwise the
            ' caller's dataset is filled in place rather than replaced, and its old tables are
            ' removed first so it holds only what the schema defines.
            If dsAccountData Is Nothing Then Return

            ' clean out our tables
            dsAccountData.Tables.Clear()

            ' load the dataset with empty data with the proper schema
            Call CCrystalUtils.SetFromXMLSchema(dsAccountData, ACCOUNT_DATA_SCHEMA)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetPositionDataSchema(ByVal dsPositionData As DataSet)
        Dim sSource As String = String.Empty

        Try
            ' This follows the same pattern as GetAccountDataSchema. The one position dataset
            ' feeds the open, closed and Schedule D reports.
            If dsPositionData Is Nothing Then Return

            ' clean out our tables
            dsPositionData.Tables.Clear()

            ' load the dataset with empty data with the proper schema
            Call CCrystalUtils.SetFromXMLSchema(dsPositionData, POSITION_DATA_SCHEMA)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetOrderDataSchema(ByVal dsOrderData As DataSet)
        Dim sSource As String = String.Empty

        Try
            ' This follows the same pattern as GetAccountDataSchema, with the orders schema.
            If dsOrderData Is Nothing Then Return

            ' clean out our tables
            dsOrderData.Tables.Clear()

            ' load the dataset with empty data with the proper schema
            Call CCrystalUtils.SetFromXMLSchema(dsOrderData, ORDER_DATA_SCHEMA)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetTransactionDataSchema(ByVal dsTransactionData As DataSet)
        Dim sSource As String = String.Empty

        Try
            ' This follows the same pattern as GetAccountDataSchema, with the transactions schema.
            If dsTransactionData Is Nothing Then Return

            ' clean out our tables
            dsTransactionData.Tables.Clear()

            ' load the dataset with empty data with the proper schema
            Call CCrystalUtils.SetFromXMLSchema(dsTransactionData, TRANSACTION_DATA_SCHEMA)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GetEquityDataSchema(ByVal dsEquityData As DataSet)
        Dim sSource As String = String.Empty

        Try
            If dsEquityData Is Nothing Then Return

            ' A new, empty Equity dataset replaces moStats on every call that gets past the
            ' Nothing check. It is not filled here, and it is separate from the caller's dataset.
            moStats = New DataSet(STATS_DS_NAME)

            ' clean out our tables
            dsEquityData.Tables.Clear()

            ' load the dataset with empty data with the proper schema
            Call CCrystalUtils.SetFromXMLSchema(dsEquityData, STATS_DS_SCHEMA_NAME)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Generate account summary report
    ''' </summary>
    Public Sub GenerateAccountSummary(ByVal dsAccountData As DataSet, ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        ' dsAccountData is not checked here. Prepare it with GetAccountDataSchema so its tables
        ' follow the account schema the report is built on. bPrint chooses printing over preview.
        Try
            ' create instance of crystal reports
            Dim oReportDoc As New CReportBrokerageAccounts

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, dsAccountData)

            ' set the parameters that appear on the report header
            With oReportDoc
                ' Parameter names must match those defined in the report document, and all of them
                ' are set before ShowReport renders the header.
                .SetParameterValue("REPORT_TITLE", ACCOUNT_TITLE)
                .SetParameterValue("BROKER", msBrokerage)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuPortfolioAccountSummary, ACCOUNT_TITLE, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Generate open position summary report
    ''' </summary>
    Public Sub GenerateOpenPositionSummary(ByVal dsPositionData As DataSet, ByVal sAccountName As String, ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            ' create instance of crystal reports
            Dim oReportDoc As New CReportBrokerageOpenPositions

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, dsPositionData)

            ' set the parameters that appear on the report header
            With oReportDoc
                .SetParameterValue("REPORT_TITLE", OPEN_POSITION_TITLE)
                .SetParameterValue("BROKER", msBrokerage)
                ' sAccountName goes to the header as given, with no check for Nothing or empty
                ' text.
                .SetParameterValue("ACCOUNT_NAME", sAccountName)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuPortfolioOpenPositions, OPEN_POSITION_TITLE, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Generate closed position summary report
    ''' </summary>
    Public Sub GenerateClosedPositionSummary(ByVal dsPositionData As DataSet, ByVal sAccountName As String, ByVal dBeginDate As DateTime, ByVal dEndDate As DateTime, ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            ' create instance of crystal reports
            Dim oReportDoc As New CReportBrokerageClosedPositions

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, dsPositionData)

            ' set the parameters that appear on the report header
            With oReportDoc
                .SetParameterValue("REPORT_TITLE", CLOSED_POSITION_TITLE)
                .SetParameterValue("BROKER", msBrokerage)
                .SetParameterValue("ACCOUNT_NAME", sAccountName)
                ' The date range is passed through as given, with no check that the begin date
                ' comes before the end date.
                .SetParameterValue("BEGIN_DATE", dBeginDate)
                .SetParameterValue("END_DATE", dEndDate)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuPortfolioClosedPositions, CLOSED_POSITION_TITLE, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Generate open orders summary report
    ''' </summary>
    Public Sub GenerateOpenOrdersSummary(ByVal dsOrderData As DataSet, ByVal sAccountName As String, ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            ' create instance of crystal reports
            Dim oReportDoc As New CReportBrokerageOpenOrders

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, dsOrderData)

            ' set the parameters that appear on the report header
            With oReportDoc
                .SetParameterValue("REPORT_TITLE", OPEN_ORDER_TITLE)
                .SetParameterValue("BROKER", msBrokerage)
                .SetParameterValue("ACCOUNT_NAME", sAccountName)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuPortfolioClosedPositions, OPEN_ORDER_TITLE, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Generate transactions summary report
    ''' </summary>
    Public Sub GenerateTransactionSummary(ByVal dsTransactionData As DataSet, ByVal sAccountName As String, ByVal dBeginDate As DateTime, ByVal dEndDate As DateTime, ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            ' create instance of crystal reports
            Dim oReportDoc As New CReportBrokerageTransactions

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, dsTransactionData)

            ' set the parameters that appear on the report header
            With oReportDoc
                .SetParameterValue("REPORT_TITLE", TRANSACTION_TITLE)
                .SetParameterValue("BROKER", msBrokerage)
                .SetParameterValue("ACCOUNT_NAME", sAccountName)
                .SetParameterValue("BEGIN_DATE", dBeginDate)
                .SetParameterValue("END_DATE", dEndDate)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuPortfolioTransactionHistory, TRANSACTION_TITLE, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Generate scheduleD report
    ''' </summary>
    Public Sub GenerateScheduleD(ByVal dsPositionData As DataSet, ByVal sAccountName As String, ByVal dBeginDate As DateTime, ByVal dEndDate As DateTime, ByVal sType As String, ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            ' create instance of crystal reports
            Dim oReportDoc As New CReportBrokerageScheduleD

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, dsPositionData)

            ' set the parameters that appear on the report header
            With oReportDoc
                .SetParameterValue("REPORT_TITLE", SCHEDULE_D_TITLE)
                .SetParameterValue("BROKER", msBrokerage)
                .SetParameterValue("ACCOUNT_NAME", sAccountName)
                .SetParameterValue("BEGIN_DATE", dBeginDate)
                .SetParameterValue("END_DATE", dEndDate)
                ' sType is passed as text without validation, and the report itself decides how it
                ' is shown.
                .SetParameterValue("SCHEDULED_TYPE", sType)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuPortfolioScheduleD, SCHEDULE_D_TITLE, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

#Region "Properties"

    Public Property Brokerage() As String
        Get
            Dim sSource As String = String.Empty

            Try
                Return msBrokerage
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                     & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
            ' This is reached only when the filter catches an exception from the getter. Callers
            ' then see Nothing, the same as an unset brokerage.
            Return Nothing
        End Get
        Set(ByVal Value As String)

            ' There is no validation, so Nothing or empty text reaches every BROKER header as is.
            msBrokerage = Value

        End Set
    End Property

#End Region

End Class
