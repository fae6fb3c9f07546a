' Declares what a trade plan class must provide: a list of trade steps whose conditions hold
' orders grouped into legs, with members to edit steps, find leg orders, validate, serialize,
' clone and compare plans. The nested structures make up a flat snapshot returned by GetStateInfo.
' In it, TypeTradePlanState holds growable arrays of virtual, order and fulcrum records, filled
' through its Add methods. Guid attributes fix the COM identity of the interface and of each
' nested type. MarshalAs attributes fix how Boolean and String fields are laid out when passed to
' COM. ToBinary and FromBinary pair up to store a plan on a BinaryWriter and restore it from a
' BinaryReader.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

<Guid("2AC0C2E6-5553-43E7-8C06-DDFDB06CDB5B")> _
Public Interface ITradePlan
    <Guid("D91B5FC4-4BAC-4D2E-8125-A7014A16534C")> _
    Structure TypeTradePlanState
        Dim tSymbolInfo As tSymbol
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
        ''' <summary>
        ''' VariantBool marshals the Boolean as a two-byte COM VARIANT_BOOL, where True is -1,
        ''' rather than the four-byte Win32 BOOL used by default for structure fields; the other
        ''' flags below carry the same attribute.
        ''' </summary>
        <MarshalAs(UnmanagedType.VariantBool)> Dim bLong As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bInPosition As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bOptionsOnly As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bFulcrum As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bPosition As Boolean
        Dim fUnderlyerLevel As Single
        <MarshalAs(UnmanagedType.VariantBool)> Dim bCompleted As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bActive As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bPending As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bEditMode As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bProfitCurve As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bLossCurve As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bHasSpreadPlan As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bCurveLabelsPercent As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bCurveLabelsPoints As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bCurveLabelsTotalGain As Boolean
        Dim fProfitCurve As Single
        Dim fLossCurve As Single
        Dim fCurveCommissions As Single
        Dim fEntryLevel As Single
        ''' <summary>
        ''' BStr makes these strings cross to COM as BSTRs.
        ''' </summary>
        <MarshalAs(UnmanagedType.BStr)> Dim sTPExchange As String
        <MarshalAs(UnmanagedType.BStr)> Dim sAccountName As String
        Dim nCurrentStep As Integer
        Dim nNumSteps As Integer
        Dim nNumVirtuals As Integer
        Dim nNumOrders As Integer
        Dim nNumFulcrums As Integer
        ''' <summary>
        ''' Like the other arrays, this field is Nothing in a new structure until its first Add
        ''' call, so readers should go by the count rather than by the array's length or presence.
        ''' </summary>
        Dim anStepRecs() As Integer
        ''' <summary>
        ''' This is a List reference, so every copy of the structure shares the same list object.
        ''' </summary>
        Dim colPositions As List(Of CPositionInfo)
        Dim atVirtuals() As TypeTradePlanStateVirtual
        Dim atOrders() As TypeTradePlanStateOrder
        Dim atFulcrums() As TypeTradePlanStateFulcrum
        Dim dMultiplierDate As Date
        Dim nOptionLabelJustify As IOptionFinderSettings.enuOptionLabelJustify
        ''' <summary>
        ''' Worked case: with nNumSteps 0, ReDim Preserve anStepRecs(0) creates a one-element array,
        ''' slot 0 receives nRec and the count becomes 1; the next call resizes to two elements and
        ''' writes slot 1. Each call copies the whole array, so adding n records costs on the order
        ''' of n squared element copies.
        ''' </summary>
        Public Sub AddStepRecord(ByVal nRec As Integer)
            ' ReDim Preserve also works on a Nothing array; if the count has been lowered by hand,
            ' it shrinks the array to count + 1 and drops the later entries.
            ReDim Preserve anStepRecs(nNumSteps)
            anStepRecs(nNumSteps) = nRec
            nNumSteps = nNumSteps + 1
        End Sub
        ''' <summary>
        ''' Because TypeTradePlanState is a Structure, calling this or any Add method on a copy,
        ''' such as a value read from a List element or a property, grows only that copy and leaves
        ''' the caller's snapshot unchanged.
        ''' </summary>
        Public Sub AddVirtual(ByVal tVirtual As TypeTradePlanStateVirtual)
            ReDim Preserve atVirtuals(nNumVirtuals)
            atVirtuals(nNumVirtuals) = tVirtual
            nNumVirtuals = nNumVirtuals + 1
        End Sub
        ''' <summary>
        ''' Same grow-by-one pattern, driven by nNumOrders.
        ''' </summary>
        Public Sub AddOrder(ByVal tOrder As TypeTradePlanStateOrder)
            ReDim Preserve atOrders(nNumOrders)
            atOrders(nNumOrders) = tOrder
            nNumOrders = nNumOrders + 1
        End Sub
        Public Sub AddFulcrum(ByVal tFulcrum As TypeTradePlanStateFulcrum)
            ReDim Preserve atFulcrums(nNumFulcrums)
            atFulcrums(nNumFulcrums) = tFulcrum
            nNumFulcrums = nNumFulcrums + 1
        End Sub
    End Structure

    <Guid("FB3885F8-2AF7-426F-838A-489A227AC7B5")> _
    Enum enuEntryType
        enuLongs = 1 'configure long plan
        enuShorts = 2 'configure short plan
        enuBoth = 3 'configure both
    End Enum

    <Guid("29D67995-7E19-4D9D-85A6-FABB41F31CE2")> _
    Structure TypeTradePlanStateVirtual
        Dim nStepIndex As Integer
        Dim nConditionIndex As Integer
        <MarshalAs(UnmanagedType.BStr)> Dim sAbbreviation As String
        Dim fCurrentLevel As Single
        Dim fNextLevel As Single
        Dim fCurrentThreshold As Single
        Dim fNextThreshold As Single
        <MarshalAs(UnmanagedType.VariantBool)> Dim bActive As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bLossType As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bPriceBased As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bHideFlag As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bHasOrderTie As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bSaved As Boolean
    End Structure

    <Guid("B1EAB5C6-38A6-4762-983C-DE140086A2C8")> _
    Enum enuValidationError
        enuNoError = 1
        enuConditionError = 2
        enuOrderError = 3
        enuNextStepError = 4
        enuNoStepsError = 5
        enuTradePlanError = 6
    End Enum

    <Guid("0B56CA6C-84F7-4AAC-A18A-78EC479FAA34")> _
    Structure TypeTradePlanStateFulcrum
        Dim nID As Integer
        <MarshalAs(UnmanagedType.VariantBool)> Dim bEditing As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bArmed As Boolean
        Dim nArmedCondition As IFulcrum.enuFulcrumTradeCondition
        Dim nTradeCondition As IFulcrum.enuFulcrumTradeCondition
        Dim fLevel As Single
        Dim fUpperTradingLevel As Single
        Dim fLowerTradingLevel As Single
        Dim nPeriodicity As enuPeriodicity
        Dim nCompression As Short
    End Structure

    <Guid("E45241BF-2BAB-46D6-8623-33B30EFAD38D")> _
        Structure TypeTradePlanStateOrder
        <MarshalAs(UnmanagedType.BStr)> Dim sAbbreviation As String
        Dim nOrderType As IOrder.enuOrderType
        Dim nStepIndex As Integer
        Dim nConditionIndex As Integer
        Dim nOrderIndex As Integer
        Dim fStopLevel As Single
        Dim fLimitLevel As Single
        <MarshalAs(UnmanagedType.VariantBool)> Dim bSubmitted As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bFilled As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bPriceBased As Boolean
        <MarshalAs(UnmanagedType.VariantBool)> Dim bEntry As Boolean
    End Structure

    ''' <summary>
    ''' ToBinary and FromBinary must stay mirror images: each value one writes, the other must read
    ''' in the same order and type. FromBinary receives account, symbol, country, exchange, symbol
    ''' type, periodicity, compression and trade-plan exchange as arguments alongside the reader.
    ''' </summary>
    Sub ToBinary(ByVal oWriter As BinaryWriter)
    Sub FromBinary( _
        ByVal sAccountName As String, ByVal sSymbol As String, _
        ByVal sCountry As String, ByVal sExchange As String, _
        ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, _
        ByVal nCompression As Short, ByVal sTPExchange As String, _
        ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility, _
        ByVal oReader As BinaryReader)

    Sub AddTradeStep(ByVal oTradeStep As ITradeStep)
    Sub InsertTradeStep(ByVal nIndex As Integer, ByVal oNewStep As ITradeStep)
    Sub RemoveTradeStep(ByVal nIndex As Integer)

    Function LegOrders(ByVal nLegID As Integer, ByVal bAll As Boolean, _
        ByVal bSubmitted As Boolean, ByVal bExecuted As Boolean) As List(Of ITradePlanOrder)
    ''' <summary>
    ''' Returns the leg's first order and hands back where it sits through the three ByRef indices.
    ''' </summary>
    Function FirstOrder(ByVal nLegID As Integer, ByRef nStepIndex As Integer, _
        ByRef nConditionIndex As Integer, ByRef nOrderIndex As Integer) As ITradePlanOrder
    Function FirstOrderInLeg(ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer) As Boolean

    Sub IdentifyLegs()

    Function GetLegID(ByVal oTPOrder As ITradePlanOrder) As Integer

    Sub UpdateNextStep(ByVal nStepIndex As Integer, ByVal nConditionIndex As Integer, ByVal nNextStep As Integer)

    Function GetReferenceCount(ByVal nNextStep As Integer) As Integer
    Function UnderlyerLegID() As Integer
    Function GetStepSummary(ByVal nStep As Integer) As String
    Function GetExpectedLegs(ByVal nStep As Integer, ByVal oDP As CNSDPBase, _
        ByVal nRec As Integer) As Dictionary(Of Integer, IOrderClassInfo)
    Function GetExpectedLegQuantity(ByVal nLegID As Integer, ByVal nStep As Integer) As Single
    Function GetOptionFromPriorLegOrder(ByVal nLegID As Integer) As IOption

    ''' <summary>
    ''' Clone, FromBinary and EnsureConditions all take the same stops list and IOTUtility object,
    ''' so a caller building or copying a plan needs both at hand.
    ''' </summary>
    Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradePlan
    '	function to compare the trade plan with the passed trade plan
    ' NOTE:  this comparison will result in a determination of IF the
    ' plans have the same values regardless of controls.  The comparison
    ' will result in identification of:
    ' configuration mismatch
    ' submitted order mismatch
    ' filled order mismatch
    Function CompareTo(ByVal oTradePlan As ITradePlan, ByVal bInvertVBAFormulae As Boolean) As Integer

    ''' <summary>
    ''' Returns the snapshot structure by value. Its array and List fields are references, so a copy
    ''' of the result shares them with the original until an Add method reallocates that copy's
    ''' array.
    ''' </summary>
    Function GetStateInfo( _
        ByVal oDP As CNSDPBase, _
        ByVal oIndicatorLib As CIndicatorLibBase, _
        ByVal colPositions As List(Of CPositionInfo), _
        ByVal bEditMode As Boolean, _
        ByVal fAdjusterValue As Single, _
        ByVal nCurrentStep As Integer, _
        ByVal nCurrentCondition As Integer, _
        ByVal nEndRec As Integer, _
        ByVal dEndDate As DateTime, _
        ByVal dLastClose As Double) As TypeTradePlanState

    Function LastExecutedOrder(ByVal nLegID As Integer) As ITradePlanOrder

    Function GetRecentOrderLevel( _
        ByVal nLegID As Integer, _
        ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Double

    Sub SetPlanDirection(ByVal nAction As IOrder.enuOrderAction)
    Sub SetLegDirection( _
        ByVal nAction As IOrder.enuOrderAction, _
        ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nOrder As Integer)

    Function EnsureConditions(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As Boolean

    ''' <summary>
    ''' Validate and ValidateCondition report through ByRef arguments as well as the Boolean result,
    ''' so the caller reads nError, sError and bOptionOrderWarning from its own variables after the
    ''' call.
    ''' </summary>
    Function Validate( _
        ByVal oOrderSupport As IOrderSupport, _
        ByRef bOptionOrderWarning As Boolean, _
        ByRef nError As enuValidationError, ByRef sError As String) As Boolean

    Function ValidateCondition( _
        ByVal nUnderlyerSymbolType As enuSymbolType, ByVal nStepIndex As Integer, _
        ByVal nConditionIndex As Integer, _
        ByVal oOrderSupport As IOrderSupport, _
        ByRef bOptionOrderWarning As Boolean, ByRef nError As enuValidationError, _
        ByRef sError As String) As Boolean

    Function ValidateForExecution(ByVal oOrderSupport As IOrderSupport, _
        ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, _
        ByVal nMode As enuMode, ByVal bValidateQuantity As Boolean, _
        ByRef nError As enuValidationError, ByRef sError As String) As Boolean

    ''' <summary>
    ''' Two overloads; the second adds an ITradeCondition argument.
    ''' </summary>
    Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility) As Boolean
    Function ValidateCurrentData(ByVal oDP As CNSDPBase, ByVal oOTUtility As IOTUtility, _
        ByVal oCondition As ITradeCondition) As Boolean

    Function IsBeingAdjusted() As Boolean

    Sub InvertVBA()

    Sub SetOptionContractForLeg(ByVal oOption As IOption, ByVal nLegID As Integer)
    Sub CopyLegInfo(ByVal oTPOrderSource As ITradePlanOrder)
    Sub ApplySpreadRatio(ByVal fRatio As Single)

    Sub ExtendPlan(ByVal oOrderSupport As IOrderSupport, ByVal oDP As CNSDPBase, _
        ByVal bPopulateOrder As Boolean, ByVal oOption As IOption)
    Sub Clean()

    Function DetermineInitialQuantity(ByVal fNewQuantity As Single) As Single

    Function HasOptionOrders() As Boolean
    Function HasOrdersToSubmit() As Boolean

    Property TemplateTarget() As ITradePlanTemplate.enuTemplateTarget
    Property OptionsClass() As ITradePlanTemplate.enuOptionsClass
    Property AccountName() As String
    Property Symbol() As String                '	GET/LET symbol
    Property Country() As String               '	GET/LET country
    Property Exchange() As String              '	GET/LET exchange
    Property SymbolType() As enuSymbolType     '   GET/LET symbol type
    Property Periodicity() As enuPeriodicity   '	GET/LET periodicity
    Property Compression() As Short            '	GET/LET compression
    Property TPExchange() As String            '	GET/LET exchange
    Property LongSide() As Boolean             '	GET/LET long side
    ReadOnly Property CustomPlan() As Boolean  '   GET is custom plan
    Property CloseAllOnComplete() As Boolean   '   GET/LET indicator that everything should be closed when the plan completes
    Property Started() As Boolean              '   GET/LET indicator that the first step is done...
    Property StartDate() As Date               '   GET/LET start date for the plan
    Property Completed() As Boolean
    Property CompletedDate() As Date           '   Get/Set date plan was completed (only set once as all step dates are set from CurrentStep.SetProcessDate() and CurrentStep.SetConditionProcessDate()
    Property ProcessedDate() As Date           '   GET/SET the date the trade plan additions were processed (updates to existing plans always update)
    Property InitialQuantity() As Single       '   GET/LET initial share quantity for the plan (necessary for position quantity changes)
    Property CurrentStep() As Integer          '   GET/LET current step being executed (0 = first step)
    Property PreviousStep() As Integer         '   GET/LET previous step to return to
    ReadOnly Property Steps() As List(Of ITradeStep)    '   GET a collection of trade steps in the trade plan
    ReadOnly Property LegCount() As Integer    '   GET the number of unique legs in the plan
    Property TradePlanBase() As String         '   GET/LET the trade plan base name
    Property UpdateInDB() As Boolean           '   GET/LET whether or not this plan is pending an update in the db
    Property ReProcess() As Boolean            '   GET/LET whether or not this plan must be re-processed (when plan custom steps with the same trade plan id are processed)
    Property OptionFinderSettings() As IOptionFinderSettings
    Property OptionSearchSettings() As IOptionSearchSettings
End Interface
