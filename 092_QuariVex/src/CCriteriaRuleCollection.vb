' Keeps an ordered list of CCriteriaRule objects on top of CollectionBase, with factory methods
' that build a rule of one kind, append it, and return it so the caller can go on configuring it.
' Every member except the indexer's setter runs its list call inside a Try whose Catch is guarded
' by FilterNativeException. When that filter accepts an exception, the details go to LogError and
' the member ends with its default result (Nothing, 0 or False) instead of throwing. The members
' share no state beyond the inherited list, so they can be called in any order.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError

''' <summary>
''' ComClass exposes the class to COM using the class, interface and event GUIDs given here, and COM
''' clients bind to those GUIDs.
''' </summary>
<ComClass("C37393B6-2376-4F9C-B78A-A52B64DC330B", "102B4976-F5E9-4AF7-A7F9-7BEEC088FC18", "5FD11072-340B-42B3-B7E7-8C245A59DEEF")> Public Class CCriteriaRuleCollection
	Inherits System.Collections.CollectionBase
	
	Default Public Property Item(ByVal index As Integer) As CCriteriaRule
		Get 
            ' sStackTrace is passed to FilterNativeException while the filter runs, before the
            ' stack unwinds, and its text is then appended under the native-exception heading of
            ' the logged message.
            Dim sStackTrace As String = String.Empty

            Try
                ' With Option Strict Off, the Object returned by List.Item is converted to
                ' CCriteriaRule implicitly. An index outside 0 to Count-1 raises
                ' ArgumentOutOfRangeException, and if the filter accepts it the getter returns
                ' Nothing.
                Item = List.Item(index)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try

		End Get
		
		Set
			' The setter has no handler, so a bad index or a rejected value reaches the caller
			' directly.
			List.Item(index) = Value
		End Set
	End Property
	
	
	Public Function Add(ByVal value As CCriteriaRule) As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            ' CollectionBase validates the value before storing it, so Nothing raises
            ' ArgumentNullException here. When that exception is logged, Add returns Nothing
            ' rather than the argument.
            List.Add(value)
            Add = value
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function AddRule_Blank() As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            Dim newCriteria As New CCriteriaRule("[New Criteria]")

            ' Blank rules are marked by their type and start with a SymbolCount of zero. The other
            ' factory methods leave SymbolCount as the constructor sets it.
            newCriteria.CriteriaRuleType = enuCriteriaRuleType.enuBlank
            newCriteria.SymbolCount = 0

            List.Add(newCriteria)
            AddRule_Blank = newCriteria
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function AddRule_FundamentalFormula(ByVal sRuleText As String) As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            Dim newCriteria As New CCriteriaRule(sRuleText)

            ' Fundamental and technical formula rules go through the same constructor with
            ' sRuleText and differ only in CriteriaRuleType.
            newCriteria.CriteriaRuleType = enuCriteriaRuleType.enuFundamentalFormula

            List.Add(newCriteria)
            AddRule_FundamentalFormula = newCriteria
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function AddRule_TechnicalFormula(ByVal sRuleText As String) As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            Dim newCriteria As New CCriteriaRule(sRuleText)
            newCriteria.CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
            List.Add(newCriteria)
            AddRule_TechnicalFormula = newCriteria
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function AddRule_UpperRange(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decUpperValue As Decimal) As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            Dim newCriteria As CCriteriaRule

            ' The trailing Boolean is the only difference from AddRule_LowerRange, which passes
            ' False with the same argument order.
            newCriteria = New QuariVex.CCriteriaRule(sFieldShortName, sFieldDisplayName, decUpperValue, True)
            List.Add(newCriteria)
            AddRule_UpperRange = newCriteria
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function AddRule_LowerRange(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decLowerValue As Decimal) As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            Dim newCriteria As CCriteriaRule

            newCriteria = New QuariVex.CCriteriaRule(sFieldShortName, sFieldDisplayName, decLowerValue, False)
            List.Add(newCriteria)
            AddRule_LowerRange = newCriteria
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function AddRule_Range(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decLowerValue As Decimal, ByVal decUpperValue As Decimal) As CCriteriaRule
        Dim sStackTrace As String = String.Empty

        Try
            Dim newCriteria As CCriteriaRule

            ' The constructor receives the upper value before the lower one, the reverse of this
            ' method's parameter order. For example, AddRule_Range("x", "X", 10, 50) passes 50 and
            ' then 10.
            newCriteria = New QuariVex.CCriteriaRule(sFieldShortName, sFieldDisplayName, decUpperValue, decLowerValue)
            List.Add(newCriteria)
            AddRule_Range = newCriteria
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function IndexOf(ByVal oCriteriaRule As CCriteriaRule) As Integer
        Dim sStackTrace As String = String.Empty

        Try
            ' A rule not in the list gives -1. After a logged failure the result is 0, the same
            ' value returned for a rule at the first position.
            IndexOf = List.IndexOf(oCriteriaRule)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Sub Insert(ByVal index As Integer, ByVal oCriteriaRule As CCriteriaRule)
        Dim sStackTrace As String = String.Empty

        Try
            ' Valid positions run from 0 to Count, and inserting at Count appends the rule.
            List.Insert(index, oCriteriaRule)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Sub
	
	Public Function Remove(ByVal oCriteriaRule As CCriteriaRule) As Boolean
        Dim sStackTrace As String = String.Empty

        Try
            Try
                ' CollectionBase raises ArgumentException when the rule is not in the list and
                ' ArgumentNullException for Nothing. The unguarded inner Catch turns any failure
                ' here into False, so callers get no exception and nothing is logged.
                List.Remove(oCriteriaRule)
                Remove = True
            Catch
                Remove = False
            End Try
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
	Public Function Contains(ByVal oCriteriaRule As CCriteriaRule) As Boolean
        Dim sStackTrace As String = String.Empty

        Try
            ' Contains returns False both for a missing rule and after a logged failure.
            Contains = List.Contains(oCriteriaRule)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try

	End Function
	
End Class
