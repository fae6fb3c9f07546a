' Models one column of an easy setup: an ordinal, a timeframe and a priority-ordered list of
' colour rules, each tied to a boolean script. Load builds the rule list from a Column XML node,
' and Save writes it back in the same shape. AddRule, RemoveRule and ChangePriority keep
' priorities numbered 1 upward so they can serve as list keys. GetColor walks the rules in
' priority order, creating each rule's script object on first use through FunctionObj, and reports
' the first rule whose script is true for the record. Most members log any exception the When
' filter accepts and then fall through to their default result.
Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports System.Xml

''' <summary>
''' Columns compare by timeframe and rule content, never by ordinal, so two columns at different
''' ordinals can compare equal.
''' </summary>
Public Class CEasySetupColumn
    Implements IDisposable
    Implements IComparable
    Implements ZenveLor.IEasySetupColumn
    ''' <summary>
    ''' Setup name passed to GetFunctionName when rules load and to FunctionObj when a rule's script
    ''' object is first built.
    ''' </summary>
    Private msSetup As String
    Private mnOrdinal As Integer
    Private mnTimeframe As Integer
    ''' <summary>
    ''' Rules keyed by their Priority. AddRule and ChangePriority rely on the keys running 1 to
    ''' Count without gaps.
    ''' </summary>
    Private mcolRules As SortedList(Of Integer, CEasySetupColorRule)

    ''' <summary>
    ''' Disposes each owned rule before emptying the list. Clear only empties it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim strDetails As String = String.Empty

        Dim oRule As CEasySetupColorRule
        Try
            For Each oRule In Rules
                oRule.Dispose()
            Next
            mcolRules.Clear()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim strDetails As String = String.Empty

        Dim oOtherRule As CEasySetupColorRule = Nothing
        Try
            ' Any other type, including Nothing, sorts before this column.
            If Not TypeOf obj Is CEasySetupColumn Then Return -1

            Dim n As Integer
            Dim oColumn As CEasySetupColumn = DirectCast(obj, CEasySetupColumn)
            Dim oThisRule As CEasySetupColorRule
            n = Timeframe.CompareTo(oColumn.Timeframe)
            If n <> 0 Then Return n
            ' Only columns with the same timeframe and the same rule count go on to a rule-by-rule
            ' comparison.
            n = Rules.Count.CompareTo(oColumn.Rules.Count)
            If n <> 0 Then Return n
            For Each oThisRule In Me.Rules
                ' Equal counts do not mean equal keys. Priorities {1,2} against {1,3} reach
                ' priority 2, find no match and return -1.
                If Not oColumn.TryGetRule(oThisRule.Priority, oOtherRule) Then Return -1
                n = oThisRule.CompareTo(oOtherRule)
                If n <> 0 Then Return n
            Next
            Return 0
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Function

    Public Property Ordinal() As Integer Implements IEasySetupColumn.Ordinal
        Get
            Dim strDetails As String = String.Empty

            Try
                Ordinal = mnOrdinal
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnOrdinal = Value
        End Set
    End Property

    Public Property Timeframe() As Integer Implements IEasySetupColumn.Timeframe
        Get
            Dim strDetails As String = String.Empty

            Try
                Timeframe = mnTimeframe
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnTimeframe = Value
        End Set
    End Property

    ''' <summary>
    ''' SortedList.Values is a live view ordered by ascending key, so callers see rules in priority
    ''' order and see later changes.
    ''' </summary>
    Public ReadOnly Property Rules() As IList(Of CEasySetupColorRule)
        Get
            Dim strDetails As String = String.Empty

            Try
                Rules = mcolRules.Values
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' A missing priority throws KeyNotFoundException; if the filter logs it, the result is
    ''' Nothing. Use TryGetRule when absence is expected.
    ''' </summary>
    Default Public ReadOnly Property Rule(ByVal nPriority As Integer) As CEasySetupColorRule
        Get
            Dim strDetails As String = String.Empty

            Try
                Rule = mcolRules(nPriority)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
            End Try
        End Get
    End Property

    Public Function TryGetRule(ByVal nPriority As Integer, ByRef oRule As CEasySetupColorRule) As Boolean
        Dim strDetails As String = String.Empty

        Try
            ' When the key is absent, TryGetValue sets oRule to Nothing and returns False.
            TryGetRule = mcolRules.TryGetValue(nPriority, oRule)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' This is the only place that creates the rule list, so Load must run before any other member
    ''' touches rules.
    ''' </summary>
    Public Sub Load(ByVal xmlNode As XmlNode)
        Dim strDetails As String = String.Empty

        Dim oRule As CEasySetupColorRule
        Dim xmlRuleNodes As XmlNodeList
        Dim xmlRuleNode As XmlNode

        Try
            ' Ordinal must be read before the rules because each rule's function name is built
            ' from it.
            mnOrdinal = CInt(GetXMLValue(xmlNode, "@Ordinal"))
            mnTimeframe = CInt(GetXMLValue(xmlNode, "@Timeframe"))
            xmlRuleNodes = xmlNode.SelectNodes("Rules/Rule")
            mcolRules = New SortedList(Of Integer, CEasySetupColorRule)(xmlRuleNodes.Count)
            For Each xmlRuleNode In xmlRuleNodes
                oRule = New CEasySetupColorRule(xmlRuleNode)
                oRule.FunctionName = CEasySetup.GetFunctionName(msSetup, mnOrdinal, oRule.Priority)
                ' A priority repeated in the XML makes Add throw. The rules added before it stay,
                ' and the rest are not loaded.
                mcolRules.Add(oRule.Priority, oRule)
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a Column element holding a Rules element, the same nesting that Load selects with
    ''' "Rules/Rule". The numbers passed to XMLNewLine are indent levels.
    ''' </summary>
    Public Sub Save(ByVal xmlWriter As XmlTextWriter)
        Dim strDetails As String = String.Empty

        Try
            With xmlWriter
                .WriteStartElement("Column")
                .WriteAttributeString("Ordinal", mnOrdinal.ToString())
                .WriteAttributeString("Timeframe", mnTimeframe.ToString())
                XMLNewLine(xmlWriter, 3)
                .WriteStartElement("Rules")
                ' Rules are written in ascending priority, whatever order the source XML had.
                For Each oRule As CEasySetupColorRule In Rules
                    XMLNewLine(xmlWriter, 4)
                    oRule.Save(xmlWriter)
                Next oRule
                XMLNewLine(xmlWriter, 3)
                .WriteEndElement()
                XMLNewLine(xmlWriter, 2)
                .WriteEndElement()
            End With
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    Public Sub AddRule(ByVal oRule As CEasySetupColorRule)
        Dim strDetails As String = String.Empty

        Try
            ' The rule's incoming Priority is overwritten. With rules 1–3 present, the new rule
            ' becomes 4; a gap in the keys could make the new key collide.
            oRule.Priority = mcolRules.Count + 1
            mcolRules.Add(oRule.Priority, oRule)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    Public Sub RemoveRule(ByVal nPriority As Integer)
        Dim strDetails As String = String.Empty

        Try
            ' Unknown priorities are ignored.
            If Not mcolRules.ContainsKey(nPriority) Then Exit Sub

            mcolRules.Remove(nPriority)
            ' Removing the last rule leaves Count 0, so the bound is -1 and the array is empty.
            ' The loop below then does nothing.
            Dim oRules(mcolRules.Count - 1) As CEasySetupColorRule
            mcolRules.Values.CopyTo(oRules, 0)
            mcolRules.Clear()
            ' Renumbers the survivors in key order. Removing 2 from 1,2,3,4 leaves 1,3,4, which
            ' become 1,2,3.
            For n As Integer = 0 To oRules.Length - 1
                oRules(n).Priority = n + 1
                mcolRules.Add(oRules(n).Priority, oRules(n))
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    Public Sub Clear()
        Dim strDetails As String = String.Empty

        Try
            ' Rules are dropped without being disposed.
            mcolRules.Clear()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Swaps a rule with its neighbour, one key lower when bMoveUp is True, otherwise one higher.
    ''' </summary>
    Public Sub ChangePriority(ByVal nPriority As Integer, ByVal bMoveUp As Boolean)
        Dim strDetails As String = String.Empty

        Try
            Dim tmp As CEasySetupColorRule = mcolRules(nPriority)
            ' The offset is -1 for a move up and 1 for a move down.
            Dim nPriorityTmp As Integer = nPriority + TIIf(bMoveUp, -1, 1)

            ' The neighbour is read before anything is written. Moving priority 1 up, or the last
            ' rule down, throws here and leaves the list unchanged.
            mcolRules(nPriority) = mcolRules(nPriorityTmp)
            ' Each rule's Priority is reset to match its new key so later AddRule and RemoveRule
            ' calls stay consistent.
            mcolRules(nPriority).Priority = nPriority
            mcolRules(nPriorityTmp) = tmp
            mcolRules(nPriorityTmp).Priority = nPriorityTmp
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the timeframe and fresh copies of the rules into oColumn. Ordinal is not copied, and
    ''' oColumn's existing rules are kept.
    ''' </summary>
    Public Sub CopyTo(ByVal sSetup As String, ByVal oColumn As CEasySetupColumn)
        Dim strDetails As String = String.Empty

        Dim oRule As CEasySetupColorRule
        Dim oColorRule As CEasySetupColorRule
        Try
            oColumn.Timeframe = mnTimeframe
            For Each oColorRule In mcolRules.Values
                ' The new rule's function name is built from sSetup and this column's ordinal, not
                ' the target's.
                oRule = New CEasySetupColorRule( _
                    CEasySetup.GetFunctionName(sSetup, mnOrdinal, oColorRule.Priority), oColorRule.Formula, oColorRule.Symbol, oColorRule.ColorIndex)
                oRule.Priority = oColorRule.Priority
                ' AddRule replaces the Priority set above with the target's Count + 1. Into an
                ' empty target, rules 1,2,3 keep their numbers.
                oColumn.AddRule(oRule)
            Next
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for the first rule, in priority order, whose script is true at nRec. It fills
    ''' nColorIndex, and it fills nConditionIndex only for rules on the current symbol.
    ''' </summary>
    Public Function GetColor(ByVal oDP As COTDPBase, ByVal nRec As Integer, _
                                ByRef nConditionIndex As Integer, ByRef nColorIndex As Integer) As Boolean Implements IEasySetupColumn.GetColor
        Dim strDetails As String = String.Empty

        Dim oRule As CEasySetupColorRule
        Try
            For Each oRule In Rules
                ' Called so that the rule's FunctionInstance exists before the check below reads
                ' it.
                Dim oVBA As CVBAFuncBool = FunctionObj(msSetup, oRule)
                Dim oDPRule As COTDPBase
                Dim nRecRule As Integer
                Dim bIsCurrent As Boolean = (oRule.Symbol = "Current")
                If bIsCurrent = False Then
                    ' A rule on another symbol loads that symbol's data as an index, using the
                    ' current data's country, exchange, periodicity and compression.
                    oDPRule = DirectCast(oDP.GetDPEx(oRule.Symbol, oDP.Country, oDP.Exchange, enuSymbolType.enuSymbolTypeIndex, _
                                                        oDP.Periodicity, oDP.Compression), COTDPBase)
                    ' If that data cannot be loaded, the whole call returns False, and later rules
                    ' are not tried.
                    If oDPRule Is Nothing Then Return False
                    nRecRule = CStrategyBlockUtils.ConvertRecord(oDP, oDPRule, nRec, False, False)
                    ' A negative converted record is clamped to the first record.
                    If nRecRule < 0 Then nRecRule = 0
                Else
                    oDPRule = oDP
                    nRecRule = nRec
                End If
                Dim nRecCurrent As Integer
                Dim bResults() As Boolean
                ' Script results are computed from nRecRule to the last record. bResults is then
                ' read at nRecRule, so it is indexed by record number.
                If Not (oRule.FunctionInstance Is Nothing) AndAlso oRule.FunctionInstance.GetBooleanData( _
                        oDPRule, nRecRule, oDPRule.NumRec - 1, Nothing, Nothing, Nothing, bResults) Then
                    If bResults(nRecRule) Then
                        If bIsCurrent Then
                            ' Only this branch reports the rule's priority as the condition index.
                            nConditionIndex = oRule.Priority
                            nColorIndex = oRule.ColorIndex
                            Return True
                        End If
                        ' Maps the hit back onto the current data. A result of -1 means there is
                        ' no matching record, and the next rule is tried.
                        nRecCurrent = CStrategyBlockUtils.ConvertRecord(oDPRule, oDP, nRecRule, True, False)
                        If nRecCurrent <> -1 Then
                            nColorIndex = oRule.ColorIndex
                            Return True
                        End If
                    End If
                End If
            Next
            Return False
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the rule's script object once and caches it on the rule. Later calls return that
    ''' cached object even if sSetup differs.
    ''' </summary>
    Public ReadOnly Property FunctionObj(ByVal sSetup As String, ByVal oRule As CEasySetupColorRule) As CVBAFuncBool
        Get
            Dim strDetails As String = String.Empty

            Try
                If oRule.FunctionInstance Is Nothing Then
                    ' The script path is AppPath, then "\VBA", then the setup's script directory,
                    ' then the rule's function name.
                    Dim sBaseDir As String = AppPath & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuSetupFunc, sSetup)
                    oRule.FunctionInstance = New CVBAFuncBool(sBaseDir & "\" & oRule.FunctionName)
                End If
                FunctionObj = oRule.FunctionInstance
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strDetails, False)
            End Try
        End Get
    End Property

End Class
