Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex

<ComClass("4C2D2B28-0B2F-4C1A-984D-CF47F9A335C2", "F09ADD57-1D0B-46B9-A1F4-6BF7AE892F12")>
Public Class CWebComm
    Implements IDisposable

    Private Const INI_SECTION_NOTIFICATIONS As String = "MessageCenterNotifications"
    Private Const INI_ITEM_NOTIFY_SUBSCRIPTIONS As String = "NotifyOfSubscriptions"
    Private Const INI_ITEM_NOTIFY_EDUCATION As String = "NotifyOfEducation"
    Private Const INI_ITEM_NOTIFY_OFFERS As String = "NotifyOfOffers"

    Private Const MESSAGE_TYPE_OFFERS As Integer = 1
    Private Const MESSAGE_TYPE_SUBSCRIPTIONS As Integer = 2
    Private Const MESSAGE_TYPE_ADMINISTRATIVE As Integer = 3
    Private Const MESSAGE_TYPE_EDUCATION As Integer = 4

    Private Const TIME_OUT As Integer = 5
    Private Const TIME_OUT_LONG As Integer = 10

    Private moOTWebService As OTWebService.OTWebService

    Private mbCheckedMessages As Boolean
    Private ReadOnly moCheckMessagesLock As New Object

    Const OT_SITE_KEY As String = "YOUR_SITE_KEY"

    'The service's address is a setting: [URLs] OTWebService= in Database\VTWeb.INI
    Private Const INI_SECTION_URLS As String = "URLs"
    Private Const INI_ITEM_WEB_SERVICE As String = "OTWebService"

    Public Sub New()
        ' Under Mono the web service client puts System.Web's configuration in place of the
        ' program's own (App.config: its appSettings and the broker endpoints); the program's stays.
        Dim oConfigSystem As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetField("configSystem", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Dim oProgramConfig As Object = If(oConfigSystem Is Nothing, Nothing, oConfigSystem.GetValue(Nothing))
        moOTWebService = New OTWebService.OTWebService
        If Not oProgramConfig Is Nothing Then oConfigSystem.SetValue(Nothing, oProgramConfig)
        moOTWebService.Url = CIni.LoadStringFromIni(modAppUtils.AppPath & "\Database\VTWeb.INI", INI_SECTION_URLS, INI_ITEM_WEB_SERVICE, moOTWebService.Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Const sPROC As String = "CWebComm.Dispose"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler
        Dim sNatErr As String = String.Empty

        Try

            If Not moOTWebService Is Nothing Then
                moOTWebService.Dispose()
            End If

            GC.SuppressFinalize(Me)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNatErr)
        End Try

    End Sub

#Region "Web Service"

    Public Function CheckRegCodes(ByRef asRegCodes() As String, ByVal lCustNum As Integer, ByVal lComputerID As Integer, ByRef abValid() As Boolean) As Boolean
        Const sPROC As String = "CheckRegCodes"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginCheckRegCodes(asRegCodes, lCustNum, lComputerID, abValid, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(60))

            If oRes.IsCompleted Then
                CheckRegCodes = moOTWebService.EndCheckRegCodes(oRes, abValid)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function CheckCDKeys(ByRef asCDKeys() As String, ByVal lComputerID As Integer, ByRef abValid() As Boolean) As Boolean
        Const sPROC As String = "CheckCDKeys"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginCheckCDKeys(asCDKeys, lComputerID, abValid, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT_LONG))

            If oRes.IsCompleted Then
                CheckCDKeys = moOTWebService.EndCheckRegCodes(oRes, abValid)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function DoSubscriptionCheck(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByVal sCDKey As String) As Boolean
        Const sPROC As String = "DoSubscriptionCheck"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginDoSubscriptionCheck(sDalrizaID, sDalrizaPW, sCDKey, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                DoSubscriptionCheck = moOTWebService.EndDoSubscriptionCheck(oRes)
            Else
                DoSubscriptionCheck = True
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
            DoSubscriptionCheck = True
        End Try

    End Function

    Public Function HasBrokerageAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String) As Boolean
        Const sPROC As String = "HasBrokerageAgreement"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginHasBrokerageAgreement(sDalrizaID, sDalrizaPW, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                HasBrokerageAgreement = moOTWebService.EndHasBrokerageAgreement(oRes)
            Else
                HasBrokerageAgreement = True
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
            HasBrokerageAgreement = True
        End Try

    End Function

    Public Function GetBrokerageKey(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef sBrokerageKey As String) As Boolean
        Const sPROC As String = "GetBrokerageKey"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginGetBrokerageKey(sDalrizaID, sDalrizaPW, sBrokerageKey, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                GetBrokerageKey = moOTWebService.EndGetBrokerageKey(oRes, sBrokerageKey)
            Else
                GetBrokerageKey = False
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
            GetBrokerageKey = False
        End Try

    End Function

    Public Function HasOmniPilotAgreement(ByVal sDalrizaID As String, ByVal sDalrizaPW As String) As Boolean
        Const sPROC As String = "HasOmniPilotAgreement"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginHasOmniPilotAgreement(sDalrizaID, sDalrizaPW, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                HasOmniPilotAgreement = moOTWebService.EndHasOmniPilotAgreement(oRes)
            Else
                HasOmniPilotAgreement = True
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
            HasOmniPilotAgreement = True
        End Try

    End Function

    Public Function SetDataFeed(ByVal nCustNum As Integer, ByVal sData1 As String, ByVal sData2 As String) As Boolean
        Const sPROC As String = "SetDataFeed"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginSetDataFeed(nCustNum, sData1, sData2, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                SetDataFeed = moOTWebService.EndSetDataFeed(oRes)
            Else
                SetDataFeed = False
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function LoginUser(ByVal sProvider As String, ByVal sUserId As String, ByVal sServiceType As String, ByVal sProduct As String, ByVal sProductVersion As String, ByVal sAPIVersion As String, ByVal sOSVersion As String, ByVal sComputerId As String, ByVal sStreamServer As String, ByVal sHistoryServer As String, ByVal sCompositeServer As String, ByVal sMisc As String) As Date
        Const sPROC As String = "LoginUser"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginLoginUser(sProvider, sUserId, sServiceType, sProduct, sProductVersion, sAPIVersion, sOSVersion, sComputerId, sStreamServer, sHistoryServer, sCompositeServer, sMisc, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                LoginUser = moOTWebService.EndLoginUser(oRes)
            Else
                LoginUser = Date.MinValue
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Sub LogoutUser(ByVal sProvider As String, ByVal sUserId As String, ByVal dLoginDate As Date, ByVal nNumSymbols As Integer, ByVal anSymbolTypes() As Short, ByVal anPeriodicities() As Short, ByVal anCompressions() As Short)
        Const sPROC As String = "LogoutUser"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginLogoutUser(sProvider, sUserId, dLoginDate, nNumSymbols, anSymbolTypes, anPeriodicities, anCompressions, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                moOTWebService.EndLogoutUser(oRes)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Sub

    Public Function GetOmniDataSettings() As System.Collections.Specialized.StringDictionary
        Const sPROC As String = "GetOmniDataSettings"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult
            Dim asOmniNames() As String, asOmniValues() As String
            Dim lCnt As Integer, lNumEntries As Integer

            asOmniNames = Nothing
            asOmniValues = Nothing

            oRes = moOTWebService.BeginGetOmniDataSettings(asOmniNames, asOmniValues, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                lNumEntries = moOTWebService.EndGetOmniDataSettings(oRes, asOmniNames, asOmniValues)

                GetOmniDataSettings = New System.Collections.Specialized.StringDictionary

                For lCnt = 0 To lNumEntries - 1
                    GetOmniDataSettings.Add(asOmniNames(lCnt), asOmniValues(lCnt))
                Next lCnt
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function GetOmniDataCorrections(ByVal dSinceDate As Date, ByRef dMostRecendPostedDate As Date) As List(Of CDataCorrection)
        Const sPROC As String = "GetOmniDataCorrections"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler
        Dim nOrigTimeout As Integer

        nOrigTimeout = moOTWebService.Timeout
        moOTWebService.Timeout = 10000

        Try
            Dim oRes As IAsyncResult
            Dim asSymbol() As String, asCountry() As String, anSymbolType() As Short, asExchange() As String, anPeriodicity() As Short, anFrequency() As Short
            Dim lCnt As Integer, lResults As Integer

            asSymbol = Nothing
            asCountry = Nothing
            anSymbolType = Nothing
            asExchange = Nothing
            anPeriodicity = Nothing
            anFrequency = Nothing

            oRes = moOTWebService.BeginGetOmniDataCorrections(dSinceDate, dMostRecendPostedDate, asSymbol, asCountry, anSymbolType, asExchange, anPeriodicity, anFrequency, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT_LONG))

            If oRes.IsCompleted Then
                lResults = moOTWebService.EndGetOmniDataCorrections(oRes, dMostRecendPostedDate, asSymbol, asCountry, anSymbolType, asExchange, anPeriodicity, anFrequency)

                GetOmniDataCorrections = New List(Of CDataCorrection)(lResults)

                For lCnt = 0 To lResults - 1
                    GetOmniDataCorrections.Add(New CDataCorrection(asSymbol(lCnt), asCountry(lCnt), CType(anSymbolType(lCnt), enuSymbolType), asExchange(lCnt), CType(anPeriodicity(lCnt), enuPeriodicity), anFrequency(lCnt)))
                Next
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        Finally
            moOTWebService.Timeout = nOrigTimeout
        End Try

    End Function

    Public Function SetTradeType(ByVal nCustNum As Integer, ByVal bAutomatic As Boolean) As Boolean
        Const sPROC As String = "SetTradeType"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginSetTradeType(nCustNum, bAutomatic, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                SetTradeType = moOTWebService.EndSetTradeType(oRes)
            Else
                SetTradeType = False
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function SetOrderExecution(ByVal dOrderDate As Date, ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccount As String) As Boolean
        Const sPROC As String = "SetOrderExecution"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginSetOrderExecutionByProductEx(dOrderDate, nCustNum, sBroker, modAppUtils.GetProductName, sAccount, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                SetOrderExecution = moOTWebService.EndSetOrderExecutionByProductEx(oRes)
            Else
                SetOrderExecution = False
            End If

        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function SavePosition(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dEntryDate As Date, ByVal dExitDate As Date, ByVal dEntryPrice As Double, ByVal dExitPrice As Double, ByVal dRealizedPL As Double) As Boolean
        Const sPROC As String = "SavePosition"

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginSavePosition(nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, CShort(nSymbolType), dEntryDate, dExitDate, dEntryPrice, dExitPrice, dRealizedPL, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                SavePosition = moOTWebService.EndSavePosition(oRes)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function SavePositionTransaction(ByVal nCustNum As Integer, ByVal sBroker As String, ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dEntryDate As Date, ByVal dTransDate As Date, ByVal nOrderAction As IOrder.enuOrderAction, ByVal nOrderType As IOrder.enuOrderType, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dTotalAmount As Double) As Boolean
        Const sPROC As String = "SavePositionTransaction"

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginSavePositionTransaction(nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, CShort(nSymbolType), dEntryDate, dTransDate, CShort(nOrderAction), CShort(nOrderType), fQuantity, dPrice, dCommission, dTotalAmount, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                SavePositionTransaction = moOTWebService.EndSavePositionTransaction(oRes)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function SendEMail(ByVal nCustNum As Integer, ByVal sFrom As String, ByVal sFromName As String, ByVal sTo As String, ByVal sToName As String, ByVal sSubject As String, ByVal sBody As String, ByVal bHighPriority As Boolean) As Boolean
        Const sPROC As String = "SendEMail"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginSendEmail(nCustNum, sFrom, sFromName, sTo, sToName, sSubject, sBody, bHighPriority, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                SendEMail = moOTWebService.EndSendEmail(oRes)
            Else
                SendEMail = False
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function GetCustInfo(ByVal sDalrizaID As String, ByVal sPassword As String, ByRef nCustNum As Integer, ByRef bGXTrader As Boolean, ByRef sDalrizaPW As String, ByRef sName As String, ByRef asCDKeys() As String, ByRef nNumKeys As Integer) As Boolean
        Const sPROC As String = "GetCustInfo"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult
            Dim bResult As Boolean
            nNumKeys = 0

            ReDim Preserve asCDKeys(-1)

            oRes = moOTWebService.BeginGetCustInfoEx(sDalrizaID, sPassword, nCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                bResult = moOTWebService.EndGetCustInfoEx(oRes, nCustNum, bGXTrader, sDalrizaPW, sName, asCDKeys)

                nNumKeys = asCDKeys.Length

                GetCustInfo = bResult
                Exit Function
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Function GetRegList(ByVal sDalrizaID As String, ByVal sDalrizaPW As String, ByRef anItemCodes() As Integer) As Integer
        Const sPROC As String = "GetRegList"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginGetRegList(sDalrizaID, sDalrizaPW, anItemCodes, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                GetRegList = moOTWebService.EndGetRegList(oRes, anItemCodes)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Public Sub CheckForNewMessages(ByVal oSignalWatch As IOTSignalWatch, ByVal sOTINIPath As String, ByVal sBaseURL As String, ByVal nCustNum As Integer)
        Const sPROC As String = "CheckForNewMessages"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler
        Dim bNotifyOfSubscription As Boolean, bNotifyOfOffers As Boolean, bNotifyOfEducation As Boolean
        Dim lSubscriptionMessages As Integer, lAdministrativeMessages As Integer, lEducationMessages As Integer
        Dim lOffers As Integer
        Dim lTotalMessages As Integer
        Dim oWinInfo As IWindowInfo = Nothing
        Dim oIni As CIni
        Dim oNotify As frmMessageNotify
        Dim sURL As String

        Try
            'Its possible we are checking on more than one thread at once at startup
            '  We only want to check once per instance
            SyncLock moCheckMessagesLock
                If mbCheckedMessages Then Exit Sub
                mbCheckedMessages = True
            End SyncLock

            oIni = New CIni(sOTINIPath, "INI")

            bNotifyOfSubscription = oIni.LoadData(INI_SECTION_NOTIFICATIONS, INI_ITEM_NOTIFY_SUBSCRIPTIONS, True)
            bNotifyOfOffers = oIni.LoadData(INI_SECTION_NOTIFICATIONS, INI_ITEM_NOTIFY_OFFERS, True)
            bNotifyOfEducation = oIni.LoadData(INI_SECTION_NOTIFICATIONS, INI_ITEM_NOTIFY_EDUCATION, True)

            oIni.Dispose()

            sURL = sBaseURL + CStr(nCustNum)

            If bNotifyOfSubscription Then lSubscriptionMessages = NewMessageCount(nCustNum, MESSAGE_TYPE_SUBSCRIPTIONS)

            If bNotifyOfOffers Then lOffers = NewMessageCount(nCustNum, MESSAGE_TYPE_OFFERS)
            If bNotifyOfEducation Then lEducationMessages = NewMessageCount(nCustNum, MESSAGE_TYPE_EDUCATION)

            lAdministrativeMessages = NewMessageCount(nCustNum, MESSAGE_TYPE_ADMINISTRATIVE)

            lTotalMessages = lSubscriptionMessages + lOffers + lEducationMessages + lAdministrativeMessages

            If lTotalMessages > 0 Then
                oSignalWatch.MainWindowDetails(oWinInfo)

                oNotify = New frmMessageNotify
                oNotify.ShowNotification(CInt(oWinInfo.Top + oWinInfo.Height), CInt(oWinInfo.Left + oWinInfo.Width), lSubscriptionMessages, lAdministrativeMessages, lEducationMessages, lOffers, sURL)
            End If

            mbCheckedMessages = True
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
            SyncLock moCheckMessagesLock
                mbCheckedMessages = False
            End SyncLock
        End Try

    End Sub

    Public Function GetEarningsCalendar(ByVal nCustNum As Integer, ByVal dSinceDate As Date, ByRef asSymbol() As String, ByRef adDatePosted() As Date, ByRef adExpectedReportDate() As Date, ByRef afConsensusEstimate() As Single, ByRef dLastPostDate As Date, ByRef sErrorMsg As String) As Boolean
        Const sPROC As String = "GetEarningsCalendar"

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginGetEarningsCalendar(nCustNum, OT_SITE_KEY, dSinceDate, asSymbol, adDatePosted, adExpectedReportDate, afConsensusEstimate, dLastPostDate, sErrorMsg, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                GetEarningsCalendar = moOTWebService.EndGetEarningsCalendar(oRes, asSymbol, adDatePosted, adExpectedReportDate, afConsensusEstimate, dLastPostDate, sErrorMsg)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

#End Region

    Private Function NewMessageCount(ByVal nCustNum As Integer, ByVal nMessageType As Integer) As Integer
        Const sPROC As String = "NewMessageCount"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler

        Try
            Dim oRes As IAsyncResult

            oRes = moOTWebService.BeginNewMessageCount(nCustNum, nMessageType, OT_SITE_KEY, Nothing, Nothing)

            WaitForResult(oRes, TimeSpan.FromSeconds(TIME_OUT))

            If oRes.IsCompleted Then
                NewMessageCount = moOTWebService.EndNewMessageCount(oRes)
            End If
        Catch ex As Exception
            'No reason to halt the app due to network errors
            modOTError.LogException(ex)
        End Try

    End Function

    Private Function WaitForResult(ByVal oResult As IAsyncResult, ByVal nTimeout As TimeSpan) As Boolean
        Const sPROC As String = "WaitForResult"
        'WARNING: vb has a bug that does not trap ByRef expressions
        '   LHS ByRef parms, when we are working with 
        '   RHS ByRef parms. THIS WILL CREATE INVALID DATA!
        '   Be sure to convert LHS, the calling parm to a local variable
        '   in the expression is a caller's ByRef parm
        '   Also, broken arrays are not detected by the compiler
        Dim dStart As Date

        Try
            dStart = Date.Now

            Do
                If oResult.IsCompleted Then
                    Return True
                End If

                If nTimeout < (Date.Now.Subtract(dStart)) Then
                    modOTError.Log(String.Format("Timed out waiting for web service response."))

                    Return False
                End If

                Threading.Thread.Sleep(TIME_OUT_LONG)

                If Not goProcess Is Nothing Then
                    goProcess.DoEvents(True)
                Else
                    System.Windows.Forms.Application.DoEvents()
                End If
            Loop
        Catch ex As Exception
            Throw
        End Try

    End Function

End Class
