Imports ZenveLor
''' <summary>
''' Order notification exposed only through IOrderNotification. Every member is Private, so callers
''' must hold the interface type to read or set a field.
''' </summary>
Public Class COrderNotification
    Implements ZenveLor.IOrderNotification

    Private msAccountName As String = ""
    Private msSymbol As String = ""
    ''' <summary>
    ''' Symbol, Country and Exchange start as "" and their setters turn Nothing into "", so these
    ''' fields are never Nothing.
    ''' </summary>
    Private msCountry As String = ""
    Private msExchange As String = ""
    Private mnSymbolType As ZenveLor.enuSymbolType
    Private mnPeriodicity As ZenveLor.enuPeriodicity
    Private mnCompression As Short
    Private mdDate As Date
    Private mdProfitStopLevel As Double
    Private mdLossStopLevel As Double
    Private mbAcknowledged As Boolean

#Region "IComparable Implementation"

    '   WARNING: any changes to the compare function must be changed in all utilities!!

    '   The compare function checks in a specific order and depends on class level information
    '   The function returns the first detected non-equivalence

    ''' <summary>
    '''   Compares this order notification with another one, field by field.
    ''' </summary>
    ''' <param name="oObject">
    '''   An order notification against which to compare the current instance.
    ''' </param>
    ''' <returns>
    '''   0 if all compared fields are equal, otherwise the first non-zero comparison result;
    '''   -1 if the object is Nothing or not an order notification.
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sMessage As String = String.Empty
        ' If an exception is caught and logged, the function returns -1, the same as a
        ' non-matching object.
        Try
            '   If object passed is not of the same type as this object
            If oObject Is Nothing Then
                ' Nothing and any non-notification object both return -1, so this instance always
                ' orders after them.
                Return -1
            Else
                If TypeOf oObject Is ZenveLor.IOrderNotification = False Then
                    Return -1
                Else
                End If
            End If

            Dim nResult As Integer

            '   START Compare block - decision tree like functionality
            '
            Dim oOrderNotification As ZenveLor.IOrderNotification = DirectCast(oObject, ZenveLor.IOrderNotification)

            ' Each step compares the other object's value against this instance's, so a positive
            ' result means this instance's value is the smaller one. Example: "A".CompareTo("B")
            ' gives -1 when this holds "B".
            nResult = oOrderNotification.AccountName.CompareTo(msAccountName)
            If Not nResult = 0 Then Return nResult
            ' The order of the checks decides sorting: account, acknowledged flag, country, date,
            ' loss stop, profit stop, exchange, symbol, symbol type. Periodicity and Compression
            ' are never compared, so two notifications that differ only in them compare equal.
            nResult = oOrderNotification.Acknowledged.CompareTo(mbAcknowledged)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.Country.CompareTo(msCountry)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.Date.CompareTo(mdDate)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.LossStopLevel.CompareTo(mdLossStopLevel)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.ProfitStopLevel.CompareTo(mdProfitStopLevel)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.Exchange.CompareTo(msExchange)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.Symbol.CompareTo(msSymbol)
            If Not nResult = 0 Then Return nResult
            nResult = oOrderNotification.SymbolType.CompareTo(mnSymbolType)
            If Not nResult = 0 Then Return nResult
            '   If compare is successful on all variables, classes are equivalent

            Return nResult
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMessage, False)
            Return -1
        End Try
    End Function

#End Region

#Region "Implements IOrderNotification"
    Private Property AccountName() As String Implements ZenveLor.IOrderNotification.AccountName
        Get
            Return msAccountName
        End Get

        Set(ByVal sValue As String)
            If sValue Is Nothing Then
                msAccountName = ""
            Else
                msAccountName = sValue
            End If
        End Set
    End Property

    Private Property Symbol() As String Implements ZenveLor.IOrderNotification.Symbol
        Get
            Return msSymbol
        End Get

        Set(ByVal sValue As String)
            If sValue Is Nothing Then
                msSymbol = ""
            Else
                msSymbol = sValue
            End If
        End Set
    End Property

    Private Property Country() As String Implements ZenveLor.IOrderNotification.Country
        Get
            Return msCountry
        End Get

        Set(ByVal sValue As String)
            If sValue Is Nothing Then
                msCountry = ""
            Else
                msCountry = sValue
            End If
        End Set
    End Property

    Private Property Exchange() As String Implements ZenveLor.IOrderNotification.Exchange
        Get
            Return msExchange
        End Get

        Set(ByVal sValue As String)
            If sValue Is Nothing Then
                msExchange = ""
            Else
                msExchange = sValue
            End If
        End Set
    End Property

    Private Property SymbolType() As ZenveLor.enuSymbolType Implements ZenveLor.IOrderNotification.SymbolType
        Get
            Return mnSymbolType
        End Get

        Set(ByVal nValue As ZenveLor.enuSymbolType)
            mnSymbolType = nValue
        End Set
    End Property

    Private Property Periodicity() As ZenveLor.enuPeriodicity Implements ZenveLor.IOrderNotification.Periodicity
        Get
            Return mnPeriodicity
        End Get

        Set(ByVal nValue As ZenveLor.enuPeriodicity)
            mnPeriodicity = nValue
        End Set
    End Property

    Private Property Compression() As Short Implements ZenveLor.IOrderNotification.Compression
        Get
            Return mnCompression
        End Get

        Set(ByVal nValue As Short)
            mnCompression = nValue
        End Set
    End Property

    ''' <summary>
    ''' The property is named this way because Date is a keyword, while the interface member it
    ''' implements is still Date.
    ''' </summary>
    Private Property Date_Renamed() As Date Implements ZenveLor.IOrderNotification.Date
        Get
            Return mdDate
        End Get

        Set(ByVal dValue As Date)
            mdDate = dValue
        End Set
    End Property

    Private Property ProfitStopLevel() As Double Implements ZenveLor.IOrderNotification.ProfitStopLevel
        Get
            Return mdProfitStopLevel
        End Get

        Set(ByVal dValue As Double)
            mdProfitStopLevel = dValue
        End Set
    End Property

    Private Property LossStopLevel() As Double Implements ZenveLor.IOrderNotification.LossStopLevel
        Get
            Return mdLossStopLevel
        End Get

        Set(ByVal dValue As Double)
            mdLossStopLevel = dValue
        End Set
    End Property

    Private Property Acknowledged() As Boolean Implements ZenveLor.IOrderNotification.Acknowledged
        Get
            Return mbAcknowledged
        End Get

        Set(ByVal nValue As Boolean)
            mbAcknowledged = nValue
        End Set
    End Property

#End Region

End Class
