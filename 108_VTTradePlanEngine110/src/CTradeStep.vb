' Holds a trade plan step as an ordered list of conditions plus its started and completed state.
' ToBinary writes the state, the number of conditions and then each condition. FromBinary rebuilds
' the list from that count as new CTradeCondition objects. Clone builds a fresh step with cloned
' conditions, Clean resets the state of the step and of each condition, and the query methods scan
' the conditions for orders.
Imports System.IO
Imports System.Collections.Generic

''' <summary>A step of a trade plan: its conditions, of which the first met moves the plan on.</summary>
Public Class CTradeStep
    Implements ITradeStep

    ''' <summary>
    ''' The Conditions property hands out this same list, so callers that add or remove conditions
    ''' change the step itself. The field is ReadOnly, so the list object is never replaced.
    ''' </summary>
    Private ReadOnly mcolConditions As New List(Of ITradeCondition)

    Public Property Completed As Boolean Implements ITradeStep.Completed
    Public Property CompletedDate As Date Implements ITradeStep.CompletedDate
    Public Property Started As Boolean Implements ITradeStep.Started
    Public Property StartDate As Date Implements ITradeStep.StartDate
    Public Property UnderlyerClose As Single Implements ITradeStep.UnderlyerClose

    Public ReadOnly Property Conditions As List(Of ITradeCondition) Implements ITradeStep.Conditions
        Get
            Return mcolConditions
        End Get
    End Property

    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements ITradeStep.ToBinary
        oWriter.Write(Started)
        oWriter.Write(Completed)
        oWriter.Write(StartDate.ToOADate)
        oWriter.Write(CompletedDate.ToOADate)
        oWriter.Write(UnderlyerClose)
        oWriter.Write(mcolConditions.Count)
        For Each oCondition As ITradeCondition In mcolConditions
            oCondition.ToBinary(oWriter)
        Next
    End Sub

    Public Sub FromBinary(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) Implements ITradeStep.FromBinary
        Dim nCount As Integer
        Dim oCondition As ITradeCondition
        Started = oReader.ReadBoolean
        Completed = oReader.ReadBoolean
        StartDate = Date.FromOADate(oReader.ReadDouble)
        CompletedDate = Date.FromOADate(oReader.ReadDouble)
        UnderlyerClose = oReader.ReadSingle
        nCount = oReader.ReadInt32
        ' Clearing first makes a load into an existing step replace its conditions instead of
        ' appending to them. The count read just before tells how many conditions follow.
        mcolConditions.Clear()
        For nIndex As Integer = 0 To nCount - 1
            oCondition = New CTradeCondition
            oCondition.FromBinary(oReader, colStops, oOTUtility)
            mcolConditions.Add(oCondition)
        Next
    End Sub

    Public Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeStep Implements ITradeStep.Clone
        ' A new step is built rather than memberwise-copied, so the clone gets its own list,
        ' filled with clones of each condition.
        Dim oClone As New CTradeStep
        oClone.Started = Started
        oClone.Completed = Completed
        oClone.StartDate = StartDate
        oClone.CompletedDate = CompletedDate
        oClone.UnderlyerClose = UnderlyerClose
        For Each oCondition As ITradeCondition In mcolConditions
            oClone.Conditions.Add(oCondition.Clone(colStops, oOTUtility))
        Next
        Return oClone
    End Function

    Public Function CompareTo(ByVal oTradeStep As ITradeStep, ByVal bInvertVBAFormulae As Boolean) As Integer Implements ITradeStep.CompareTo
        Dim nResult As Integer
        If oTradeStep Is Nothing Then Return 1
        ' Steps with different condition counts differ without their content being compared; for
        ' example, 2 conditions against 3 gives -1. With equal counts, the first pair of
        ' conditions that differs decides. Started, Completed, the dates and UnderlyerClose are
        ' not compared.
        nResult = mcolConditions.Count.CompareTo(oTradeStep.Conditions.Count)
        For nIndex As Integer = 0 To mcolConditions.Count - 1
            If nResult <> 0 Then Exit For
            nResult = mcolConditions(nIndex).CompareTo(oTradeStep.Conditions(nIndex), bInvertVBAFormulae)
        Next
        Return nResult
    End Function

    Public Sub Clean() Implements ITradeStep.Clean
        Started = False
        Completed = False
        ' Assigning Nothing resets the dates to the default Date value.
        StartDate = Nothing
        CompletedDate = Nothing
        UnderlyerClose = 0
        For Each oCondition As ITradeCondition In mcolConditions
            oCondition.Clean()
        Next
    End Sub

    Public Function HasFilledOrder() As Boolean Implements ITradeStep.HasFilledOrder
        Return mcolConditions.Exists(Function(c) c.ExecutedOrders.Count > 0)
    End Function

    Public Function HasSubmittedOrder() As Boolean Implements ITradeStep.HasSubmittedOrder
        Return mcolConditions.Exists(Function(c) c.SubmittedOrders.Count > 0)
    End Function

    ''' <summary>True when exactly one condition of the step holds exactly one order.</summary>
    Public Function HasOneOrderCondition(ByRef nConditionIndex As Integer, ByRef nOrderIndex As Integer) As Boolean Implements ITradeStep.HasOneOrderCondition
        ' Counts the conditions that hold any order and remembers the last of them; nOrderIndex is
        ' always 0 when one is found. With order counts 0, 1, 0 it returns True with
        ' nConditionIndex 1. With counts 1, 1, or with a single condition holding 2 orders, it
        ' returns False.
        Dim nFound As Integer = 0
        For nIndex As Integer = 0 To mcolConditions.Count - 1
            If mcolConditions(nIndex).Orders.Count > 0 Then
                nFound += 1
                nConditionIndex = nIndex
                nOrderIndex = 0
            End If
        Next
        ' When no condition holds orders, nFound is 0 and AndAlso skips the indexing, so the ByRef
        ' indexes keep the caller's values.
        Return nFound = 1 AndAlso mcolConditions(nConditionIndex).Orders.Count = 1
    End Function

    Public Function Validate(ByVal nCurrentStep As Integer, ByVal nTotalSteps As Integer, ByVal bStarted As Boolean, ByVal bCustom As Boolean, ByVal bPaperBased As Boolean, ByVal sSymbol As String, ByVal sExchange As String, ByRef sError As String) As Boolean Implements ITradeStep.Validate
        ' An empty step fails first. Otherwise the conditions are validated in order with their
        ' index, and the first failure returns with that condition's sError.
        If mcolConditions.Count = 0 Then
            sError = TL("Step %1 has no conditions.", CStr(nCurrentStep + 1))
            Return False
        End If
        For nIndex As Integer = 0 To mcolConditions.Count - 1
            If Not mcolConditions(nIndex).ValidateCondition(nCurrentStep, nIndex, nTotalSteps, bCustom, sError) Then Return False
        Next
        Return True
    End Function

End Class
