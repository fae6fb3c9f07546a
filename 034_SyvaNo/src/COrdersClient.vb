' Two helpers for order handling. COrderTranslation keeps a table that maps a broker name plus a
' simulator order type and time-in-force to the broker's own order type and time-in-force. COTWeb
' holds one VTWeb110.CWebComm and passes trade-type, execution, position, message and
' brokerage-agreement calls through to it. Every public method in both classes wraps its work in a
' Catch whose When clause runs FilterNativeException. Exceptions that pass that filter are logged
' with the native stack text appended and are not rethrown, so callers get no signal beyond
' default return or ByRef values.
Imports ZenveLor
Imports ZenveLor.CJournalEntries
Imports ZenveLor.modOTError
Imports ZenveLor.modConstants
Imports ZenveLor.enuOrderGlyph
Imports VTWeb110.CWebComm
Imports VTWeb110.CBrokerAccountsClient
Imports ZenveLor.CSymbols
Imports ZenveLor.CGlobals
Imports VelnoMex.modCalc
Imports ZenveLor.CVTWebXml
Imports ZenveLor.CFormatColumn
Imports ZenveLor.CLanguages
Imports ZenveLor.COrder
Imports ZenveLor.CMetaTraderOrders
Imports VTVendorUtils110.VendorDirectCOM
Imports VTVendorUtils110.CVendorDirect.enuMsgPort
Imports VTVendorUtils110.CVendorDirect.udtPortGroup
Imports VTVendorUtils110.CVendorDirect.udtPort
Imports VTVendorUtils110.CVendorDirect

''' <summary>
''' Translation between paper and brokerage representations of order types and/or
''' time-in-force settings.
''' </summary>
Public Class COrderTranslation
  '' Paper-to-brokerage translations.
  Dim mcolOrderTranslations As SortedList '' SortedList<string, TypeBrokerOrder>
  ''' <summary>
  ''' One entry in the translation table. Because it is a structure, reading it back out of the
  ''' non-generic SortedList unboxes a separate copy.
  ''' </summary>
  Private Structure TypeBrokerOrder
    Friend nBrokerOrderType As IOrder.enuOrderType
    Friend nBrokerTIF As IOrder.enuTimeInForce
  End Structure

  '''----------------------------------------------------------------------------------
  ''' <summary>
  ''' Add a translation between paper and brokerage representations of order types
  ''' and time-in-force settings.
  ''' </summary>
  ''' <param name="nPaperOrderType">
  ''' order type used by trading simulator
  ''' </param>
  ''' <param name="nPaperTIF">
  ''' time-in-force used by trading simulator
  ''' </param>
  ''' <param name="nBrokerOrderType">
  ''' The brokerage order type.
  ''' </param>
  ''' <param name="nBrokerTIF">
  ''' The brokerage time-in-force.
  ''' </param>
  ''' <remarks></remarks>
  '''----------------------------------------------------------------------------------
  Public Sub AddTranslation(
    sBroker As String,
    nPaperOrderType As IOrder.enuOrderType,
    nPaperTIF As IOrder.enuTimeInForce,
    nBrokerOrderType As IOrder.enuOrderType,
    nBrokerTIF As IOrder.enuTimeInForce
  )
    Const sPROC As String = "AddTranslation"
    ' FilterNativeException fills this inside the When clause, before the Catch body runs, so the
    ' native stack text is ready to append to the logged trace. An exception the filter rejects is
    ' not caught here and propagates to the caller.
    Dim sNTVStack As String = String.Empty

    Try

      Dim sKey As String
      sKey = Key(sBroker, nPaperOrderType, nPaperTIF)
      ' The first translation stored for a key wins. A later call with the same broker, paper type
      ' and TIF is ignored rather than overwriting the entry, so call ResetTranslations before
      ' loading a changed mapping. The check also keeps SortedList.Add from throwing on a
      ' duplicate key.
      If Not mcolOrderTranslations.Contains(sKey) Then
        Dim oTranslate As TypeBrokerOrder

        oTranslate.nBrokerOrderType = nBrokerOrderType
        oTranslate.nBrokerTIF = nBrokerTIF
        mcolOrderTranslations.Add(sKey, oTranslate)
      End If

    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try

  End Sub

  '''----------------------------------------------------------------------------------
  ''' <summary>
  ''' Translate between paper and brokerage representations of order types and/or
  ''' </summary>
  ''' <param name="nPaperOrderType">
  ''' order type used by trading simulator
  ''' </param>
  ''' <param name="nPaperTIF">
  ''' time-in-force used by trading simulator
  ''' </param>
  ''' <param name="nBrokerOrderType">
  ''' On return, the brokerage order type.
  ''' </param>
  ''' <param name="nBrokerTIF">
  ''' On return, the brokerage time-in-force.
  ''' </param>
  ''' <remarks></remarks>
  '''----------------------------------------------------------------------------------
  Public Sub GetTranslation(
    sBroker As String,
    nPaperOrderType As IOrder.enuOrderType,
    nPaperTIF As IOrder.enuTimeInForce,
    ByRef nBrokerOrderType As IOrder.enuOrderType,
    ByRef nBrokerTIF As IOrder.enuTimeInForce
  )
    Const sPROC As String = "GetTranslation"
    Dim sNTVStack As String = String.Empty

    Try

      Dim sKey As String
      ' The lookup must use the same Key builder as AddTranslation, so the broker string has to
      ' match exactly, including case, for an entry to be found.
      sKey = Key(sBroker, nPaperOrderType, nPaperTIF)
      ' On a miss, both ByRef outputs keep whatever the caller passed in. A caller can therefore
      ' preload them with the paper values and treat "no translation" as "use unchanged".
      If mcolOrderTranslations.Contains(sKey) Then
        Dim oTranslate As TypeBrokerOrder

        ' SortedList stores the structure as Object, so CType unboxes it before its two fields are
        ' copied out.
        oTranslate = CType(mcolOrderTranslations(sKey), TypeBrokerOrder)
        nBrokerOrderType = oTranslate.nBrokerOrderType
        nBrokerTIF = oTranslate.nBrokerTIF
      End If

    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try

  End Sub

  '''----------------------------------------------------------------------------------
  ''' <summary>
  ''' Reset all translations.
  ''' </summary>
  ''' <remarks></remarks>
  '''----------------------------------------------------------------------------------
  Public Sub ResetTranslations()
    Const sPROC As String = "ResetTranslations"
    Dim sNTVStack As String = String.Empty

    Try

      ' After clearing, every GetTranslation call misses and leaves its outputs untouched until
      ' AddTranslation repopulates the table.
      mcolOrderTranslations.Clear()

    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try

  End Sub

  ''' <summary>
  ''' Create a key into the translation table.
  ''' </summary>
  ''' <param name="nPaperOrderType">
  ''' Type of paper trading order.
  ''' </param>
  ''' <param name="nPaperTIF">
  ''' Paper trading time-in-force.
  ''' </param>
  ''' <returns>
  ''' String containing the key.
  ''' </returns>
  ''' <remarks>
  ''' This must be internal (i.e. not private) because it is used by unit test code to
  ''' create entries in the translation table.
  ''' </remarks>
  Friend Function Key(
    sBroker As String,
    nPaperOrderType As IOrder.enuOrderType,
    nPaperTIF As IOrder.enuTimeInForce
  ) As String

    ' The key joins the broker name and the two enum names with dashes. For example, broker "BRK"
    ' with order type member X and TIF member Y gives "BRK-X-Y". Enum ToString yields the member
    ' name, or the number for a value with no named member.
    Return sBroker + "-" + nPaperOrderType.ToString() +
      "-" + nPaperTIF.ToString()

  End Function

End Class

''' <summary>
''' Thin pass-through over a single CWebComm created with the object. Each method forwards its
''' arguments unchanged and adds only the null check (where present) and the filtered logging catch.
''' Dispose releases the CWebComm; the field is not set to Nothing afterwards.
''' </summary>
Public Class COTWeb
  Implements IDisposable

  Private moOTWeb As New VTWeb110.CWebComm

  Public Sub Dispose() Implements IDisposable.Dispose
    Const sPROC As String = "Dispose"
    Dim sNTVStack As String = String.Empty

    Try
      ' The null check makes Dispose a no-op for the CWebComm if the field was never set.
      ' GC.SuppressFinalize still runs in that case.
      If moOTWeb IsNot Nothing Then moOTWeb.Dispose()
      GC.SuppressFinalize(Me)      'this class is being explicitly disposed, so tell the garbage collector not to run the destructor
    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Sub
#Region "Position Methods"
  Public Sub SetTradeType(nCustNum As Integer, bAutomatic As Boolean)
    Const sPROC As String = "SetTradeType"
    Dim sNTVStack As String = String.Empty

    Try
      ' When moOTWeb is Nothing, the call does nothing and reports nothing. The same null guard is
      ' used by each method up to SendEmail.
      If moOTWeb IsNot Nothing Then moOTWeb.SetTradeType(nCustNum, bAutomatic)
    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Sub
  Public Sub SetOrderExecution(dOrderDate As DateTime, nCustNum As Integer, sBroker As String, sAccount As String)
    Const sPROC As String = "SetOrderExecution"
    Dim sNTVStack As String = String.Empty

    Try
      ' Records which broker and account executed orders for the customer on the given date;
      ' nothing is validated here.
      If moOTWeb IsNot Nothing Then moOTWeb.SetOrderExecution(dOrderDate, nCustNum, sBroker, sAccount)
    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Sub
  ''' <summary>
  ''' Saves one closed position as a summary: entry and exit dates and prices plus realized profit
  ''' or loss. Per-fill detail goes through SavePositionTransaction instead.
  ''' </summary>
  Public Sub SavePosition(
    nCustNum As Integer, sBroker As String, sAccountName As String, sSymbol As String, sCountry As String,
    sExchange As String, nSymbolType As enuSymbolType, dEntryDate As Date, dExitDate As Date,
    dEntryPrice As Double, dExitPrice As Double, dRealizedPL As Double
  )
    Const sPROC As String = "SavePosition"
    Dim sNTVStack As String = String.Empty

    Try
      If moOTWeb IsNot Nothing Then
        moOTWeb.SavePosition(nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dExitDate, dEntryPrice, dExitPrice, dRealizedPL)
      End If
    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Sub
  ''' <summary>
  ''' Saves one transaction within a position. dEntryDate ties it to its position and dTransDate is
  ''' the fill time. Quantity is passed as Single, so very large or fractional quantities are
  ''' limited to single precision before they reach CWebComm.
  ''' </summary>
  Public Sub SavePositionTransaction(
    nCustNum As Integer, sBroker As String, sAccountName As String, sSymbol As String, sCountry As String,
    sExchange As String, nSymbolType As enuSymbolType, dEntryDate As Date, dTransDate As Date,
    nOrderAction As IOrder.enuOrderAction, nOrderType As IOrder.enuOrderType, fQuantity As Single, dPrice As Double,
    dCommission As Double, dTotalAmount As Double
  )
    Const sPROC As String = "SavePositionTransaction"
    Dim sNTVStack As String = String.Empty

    Try
      If moOTWeb IsNot Nothing Then
        moOTWeb.SavePositionTransaction(nCustNum, sBroker, sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dEntryDate, dTransDate, nOrderAction, nOrderType, fQuantity, dPrice, dCommission, dTotalAmount)
      End If
    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Sub

#End Region
#Region "Send Message"
    ''' <summary>
    ''' Only the customer number comes from the caller. The sender, recipient, names, subject, body
    ''' and final flag are all constants, so every call sends the same fixed message for that
    ''' customer.
    ''' </summary>
    Public Sub SendEmail(nCustNum As Integer)            'mdSOT-507 - Trade Confirmation
      '------------------------------------------------------
      '18 Dec 2015 - use this template to send email     
      '------------------------------------------------------
      Const sPROC As String = "SendEmail"
      Dim sNTVStack As String = String.Empty
  
      Try
        If moOTWeb IsNot Nothing Then
          '------------------------------------------------------
          moOTWeb.SendEMail(nCustNum, "user1@mail.example", "Test", "user2@mail.example", "TestUser", "Hello!", "This is a test message.", True)
        End If
  
      Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
        LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
      End Try
    End Sub
#End Region

  Public Function HasBrokerageAgreement(sDalrizaID As String, sDalrizaPW As String) As Boolean
    Const sPROC As String = "HasBrokerageAgreement"
    Dim sNTVStack As String = String.Empty

    Try
      ' The result comes straight from CWebComm. If a filtered exception is caught, the function
      ' falls through and returns False, the default for its Boolean result variable.
      HasBrokerageAgreement = moOTWeb.HasBrokerageAgreement(sDalrizaID, sDalrizaPW)

    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Function
    Public Function GetBrokerageKey(sDalrizaID As String, sDalrizaPW As String, ByRef sBrokerageKey As String) As Boolean
    Const sPROC As String = "GetBrokerageKey"
    Dim sNTVStack As String = String.Empty

    Try
      ' sBrokerageKey is passed ByRef through to CWebComm, which writes it directly. If a filtered
      ' exception is caught, the function returns False and sBrokerageKey holds whatever it
      ' contained when the exception occurred.
      GetBrokerageKey = moOTWeb.GetBrokerageKey(sDalrizaID, sDalrizaPW, sBrokerageKey)

    Catch oExcept As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNTVStack)
      LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace + ControlChars.CrLf + ControlChars.CrLf + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.CrLf + sNTVStack, False)
    End Try
  End Function


End Class
