' Exposes fundamental company figures and days-to-earnings as functions of the scripting language,
' each returning a Single array fetched through PluginData. The CProperty attribute on each
' function carries a short code, a plugin class name, the "Fundamentals" category and a display
' name, and COTLanguageFunctions marks it as a language function. Every fundamental function asks
' the "Fundamental" source for one numbered field. All of them share one error path: a filtered
' Catch that captures native exception details and logs them.
#Region "Imports"
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports Editor
Imports VTIndi110
Imports ZenveLor

#End Region

Partial Public Module _modIndicators
#Region "Public Structures"
    ''' <summary>
    ''' Describes one named, typed parameter with room for both a text value and a numeric value.
    ''' </summary>
    Public Structure ParameterInfo
        Public nType As enuParamType
        Public sName As String
        Public sValue As String
        ''' <summary>
        ''' Holds the numeric form of the value, while sValue holds the text form.
        ''' </summary>
        Public nValue As Single
        ''' <summary>
        ''' Sets only the name and type, so sValue starts as Nothing and nValue as 0 until the
        ''' caller assigns them. Being a structure, each copy carries its own values.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal nType As enuParamType)
            Me.sName = sName
            Me.nType = nType
        End Sub
    End Structure
#End Region
#Region "Public Function(s)"
#Region "Fundamentals"
    ' Fundamental calculations

    <CProperty( _
 "NETINC", "VTIndi110.CFundamental", "Fundamentals", "", "Net Income", "", _
 CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function NetIncome() As Single()
        ' Field number that identifies this figure to the fundamental source.
        Const nFieldID As Integer = 2

        ' Starts empty so that LogError always receives a string, even when nothing is written to
        ' it.
        Dim sNativeExceptionStack As String = String.Empty
        Try
            ' The third argument selects the field within the "Fundamental" source. Every function
            ' in this region passes its own distinct number, here 2 for net income.
            Return PluginData("Fundamental", True, 2)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            ' After logging, the function reaches End Function without a Return, so the caller
            ' gets Nothing rather than an array and has to allow for it.
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Follows the NetIncome pattern; operating income is field 3.
    ''' </summary>
    <CProperty( _
"OPINC", "VTIndi110.CFundamental", "Fundamentals", "", "Operating Income", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
   Public Function OperatingIncome() As Single()
        Const nFieldID As Integer = 3

        Dim sNativeExceptionStack As String = String.Empty
        Try
            ' A failure here is handled exactly as in NetIncome.
            Return PluginData("Fundamental", True, 3)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try

    End Function
    ''' <summary>
    ''' Cash and equivalents are read as field 4.
    ''' </summary>
    <CProperty( _
"CASHEQ", "VTIndi110.CFundamental", "Fundamentals", "", "Cash And Equivalents", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function CashAndEquivalents() As Single()
        Const nFieldID As Integer = 4

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 4)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Free cash flow is read as field 5.
    ''' </summary>
    <CProperty( _
"CASHFLW", "VTIndi110.CFundamental", "Fundamentals", "", "Free Cash Flow", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function FreeCashFlow() As Single()
        Const nFieldID As Integer = 5

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 5)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Operating cash flow is read as field 6.
    ''' </summary>
    <CProperty( _
"CASHOP", "VTIndi110.CFundamental", "Fundamentals", "", "Net Cash From Operating Activities", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function NetCashFromOperatingActivities() As Single()
        Const nFieldID As Integer = 6

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 6)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' The debt to equity ratio is read as field 7, and the value comes back already computed by
    ''' the source, not derived here.
    ''' </summary>
    <CProperty( _
"DEBTEQ", "VTIndi110.CFundamental", "Fundamentals", "", "Total Debt Equity Ratio", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function TotalDebtEquityRatio() As Single()
        Const nFieldID As Integer = 7

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 7)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Field 9 is used here; 8 belongs to OperatingProfit further down.
    ''' </summary>
    <CProperty( _
  "OPINCBD", "VTIndi110.CFundamental", "Fundamentals", "", "Operating Income Before Depreciation", "", _
 CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function OperatingIncomeBeforeDepreciation() As Single()
        Const nFieldID As Integer = 9

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 9)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Gross margin is read as field 10.
    ''' </summary>
    <CProperty( _
"GRMRG", "VTIndi110.CFundamental", "Fundamentals", "", "Gross Margin", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function GrossMargin() As Single()
        Const nFieldID As Integer = 10

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 10)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Profit margin is read as field 11.
    ''' </summary>
    <CProperty( _
"PRMRG", "VTIndi110.CFundamental", "Fundamentals", "", "Profit Margin", "", _
CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function ProfitMargin() As Single()
        Const nFieldID As Integer = 11

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 11)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' Uses field 8 although it sits after fields 9 to 11, so the field numbers follow the source's
    ''' numbering, not the order in this file.
    ''' </summary>
    <CProperty( _
  "OPERPR", "VTIndi110.CFundamental", "Fundamentals", "", "Operating Profit", "", _
 CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function OperatingProfit() As Single()
        Const nFieldID As Integer = 8

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 8)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
    ''' <summary>
    ''' The earnings estimate is read as field 13.
    ''' </summary>
    <CProperty( _
  "EPSEST", "VTIndi110.CFundamental", "Fundamentals", "", "Earnings Estimate", "", _
 CProperty.enuLongsShorts.NoLongOrShorts), COTLanguageFunctions()> _
    Public Function EarningsEstimate() As Single()
        Const nFieldID As Integer = 13

        Dim sNativeExceptionStack As String = String.Empty
        Try
            Return PluginData("Fundamental", True, 13)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function


#End Region
#Region "DaysToEarnings"
    ''' <summary>
    ''' Reads from a separate "DaysToEarnings" source with its own plugin class, CDaysToEarnings,
    ''' instead of a numbered fundamental field.
    ''' </summary>
    <COTLanguageFunctions(), CProperty( _
   "DTOE", "VTIndi110.CDaysToEarnings", "Fundamentals", "", "Days to Earnings Report Date", "", _
   CProperty.enuLongsShorts.NoLongOrShorts)> _
    Public Function DaysToEarnings() As Single()

        Dim sNativeExceptionStack As String = String.Empty
        Try
            ' Nothing is passed as the third argument because this source takes no field number.
            Return PluginData("DaysToEarnings", True, Nothing)
        Catch Ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionStack)
            ' Logs the same way as the fundamental functions, and on a caught exception returns
            ' Nothing.
            LogError(Ex, Err.Number, Err.Description, Ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionStack, False)
        End Try
    End Function
#End Region

#End Region
End Module

#Region "Declarations"
#End Region
