' Keeps a named template made of a long and a short trade plan, with flags that say whether the
' short plan mirrors the long one. ToBinary writes the template's own fields and then the long
' plan before the short plan. FromBinary reads them back in that order and hands the account and
' symbol context it is given to each plan's load. Clone, SetTradeInfo and Validate act on both
' plans, except that Validate skips the short plan when CopyLong is set.
Imports System.IO

''' <summary>
''' A named trade plan template: a long and a short plan that a new plan is made from.
''' </summary>
Public Class CTradePlanTemplate
    Implements ITradePlanTemplate

    Public Property TemplateName As String = "" Implements ITradePlanTemplate.TemplateName
    Public Property Target As ITradePlanTemplate.enuTemplateTarget Implements ITradePlanTemplate.Target
    Public Property OptionsClass As ITradePlanTemplate.enuOptionsClass Implements ITradePlanTemplate.OptionsClass
    ''' <summary>The short plan mirrors the long one.</summary>
    Public Property CopyLong As Boolean = True Implements ITradePlanTemplate.CopyLong
    Public Property StrategyBased As Boolean Implements ITradePlanTemplate.StrategyBased
    ''' <summary>
    ''' The defaults set LongSide on each plan. FromBinary replaces both plans with plain CTradePlan
    ''' objects and does not set LongSide itself.
    ''' </summary>
    Public Property LongPlan As ITradePlan = New CTradePlan With {.LongSide = True} Implements ITradePlanTemplate.LongPlan
    Public Property ShortPlan As ITradePlan = New CTradePlan With {.LongSide = False} Implements ITradePlanTemplate.ShortPlan

    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements ITradePlanTemplate.ToBinary
        ' Must stay in step with FromBinary, which reads these five values and then the long and
        ' short plans in the same order.
        oWriter.Write(If(TemplateName, ""))
        oWriter.Write(CShort(Target))
        oWriter.Write(CShort(OptionsClass))
        oWriter.Write(CopyLong)
        oWriter.Write(StrategyBased)
        LongPlan.ToBinary(oWriter)
        ShortPlan.ToBinary(oWriter)
    End Sub

    Public Sub FromBinary(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sTPExchange As String, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility, ByVal oReader As BinaryReader) Implements ITradePlanTemplate.FromBinary
        TemplateName = oReader.ReadString
        Target = CType(oReader.ReadInt16, ITradePlanTemplate.enuTemplateTarget)
        OptionsClass = CType(oReader.ReadInt16, ITradePlanTemplate.enuOptionsClass)
        CopyLong = oReader.ReadBoolean
        StrategyBased = oReader.ReadBoolean
        LongPlan = New CTradePlan
        LongPlan.FromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sTPExchange, colStops, oOTUtility, oReader)
        ShortPlan = New CTradePlan
        ShortPlan.FromBinary(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, sTPExchange, colStops, oOTUtility, oReader)
    End Sub

    Public Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlanTemplate Implements ITradePlanTemplate.Clone
        Dim oClone As CTradePlanTemplate = CType(Me.MemberwiseClone, CTradePlanTemplate)
        ' MemberwiseClone would leave the clone sharing both plans, so each plan is replaced by
        ' its own clone.
        oClone.LongPlan = LongPlan.Clone(colStops, oOTUtility)
        oClone.ShortPlan = ShortPlan.Clone(colStops, oOTUtility)
        Return oClone
    End Function

    Public Function CompareTo(ByVal oTemplate As ITradePlanTemplate) As Integer Implements ITradePlanTemplate.CompareTo
        Dim nResult As Integer
        If oTemplate Is Nothing Then Return 1
        ' The name is compared ordinally and ignoring case, then the target, CopyLong and both
        ' plans. OptionsClass and StrategyBased are not compared, and the short plan is compared
        ' even when CopyLong is set.
        nResult = String.Compare(TemplateName, oTemplate.TemplateName, StringComparison.OrdinalIgnoreCase)
        If nResult = 0 Then nResult = CInt(Target).CompareTo(CInt(oTemplate.Target))
        If nResult = 0 Then nResult = CopyLong.CompareTo(oTemplate.CopyLong)
        If nResult = 0 Then nResult = LongPlan.CompareTo(oTemplate.LongPlan, False)
        If nResult = 0 Then nResult = ShortPlan.CompareTo(oTemplate.ShortPlan, False)
        Return nResult
    End Function

    Public Sub SetTradeInfo(ByVal sAccountName As String, ByVal fInitialQuantity As Single, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sTPExchange As String) Implements ITradePlanTemplate.SetTradeInfo
        ' The same trade details go to both plans, and each plan's TradePlanBase is set to this
        ' template's name.
        For Each oPlan As ITradePlan In New ITradePlan() {LongPlan, ShortPlan}
            oPlan.AccountName = sAccountName
            oPlan.InitialQuantity = fInitialQuantity
            oPlan.Symbol = sSymbol
            oPlan.Country = sCountry
            oPlan.Exchange = sExchange
            oPlan.SymbolType = nSymbolType
            oPlan.Periodicity = nPeriodicity
            oPlan.Compression = nCompression
            oPlan.TPExchange = sTPExchange
            oPlan.TradePlanBase = TemplateName
        Next
    End Sub

    Public Function Validate(ByVal oOrderSupport As IOrderSupport, ByRef bOptionOrderTemplate As Boolean, ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlanTemplate.Validate
        If Not LongPlan.Validate(oOrderSupport, bOptionOrderTemplate, nError, sError) Then Return False
        ' With CopyLong, the short plan is not validated at all. Otherwise it is checked only
        ' after the long plan passes, so sError and nError describe the first plan that fails.
        If CopyLong Then Return True
        Return ShortPlan.Validate(oOrderSupport, bOptionOrderTemplate, nError, sError)
    End Function

    Public Function ValidateForStrategies(ByRef nError As ITradePlan.enuValidationError, ByRef sError As String) As Boolean Implements ITradePlanTemplate.ValidateForStrategies
        Dim bWarning As Boolean
        ' Validates with no order support and discards the option-template flag, so only the
        ' result and the error outputs reach the caller.
        Return Validate(Nothing, bWarning, nError, sError)
    End Function

End Class
