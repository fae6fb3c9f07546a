' Holds plain per-rule result data and turns a DataTable into a form that BinaryFormatter can
' write and read. CAIProbe stores one rule's figures alongside a CAIResults list. CAIResults is a
' CollectionBase that accepts only items whose short type name is CAIResult. CBinaryDataTable
' writes a table as three index-matched lists (column names, column type names and row values) and
' rebuilds the table from them. Its Deserialize sets CDeserializationBinder on the formatter so
' type names resolve against loaded assemblies. Getters and most collection methods use a Try
' whose filter passes the native exception pointers to FilterNativeException; when the filter
' accepts, LogError runs and the member ends without a Return, yielding the type's default value.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports ZenveLor

''' <summary>
''' Carries one rule's figures as independent get/set properties. Nothing here computes HitRate,
''' Fitness, StdDev, APR, Hits or ProfitPerTrade, and setting one never changes another, so callers
''' must keep them consistent themselves.
''' </summary>
Public Class CAIProbe
	Private moAIResults As CAIResults
	Private mnRule As Integer
	Private mnRec As Integer
	''' <summary>
	''' The array is kept by reference through RuleReqBin, so the caller that set it and every
	''' reader share the same elements.
	''' </summary>
	Private manRuleReqBin() As Integer
	Private mfHitRate As Single
	Private mfFitness As Single
	Private mfStdDev As Single
	Private mbLongSig As Boolean

	Private mfAPR As Single
	Private mnHits As Integer
	Private mfProfitPerTrade As Single

	''' <summary>
	''' Dynamic, DynamicDate and DynamicStartDate are separate fields. Setting Dynamic touches
	''' neither date, and a date never assigned reads as Date's default value.
	''' </summary>
	Private mbDynamic As Boolean
	Private mdDynamicDate As Date
	Private mdDynamicStartDate As Date


	Public ReadOnly Property AIResults() As CAIResults
        Get
            ' sTmp goes to FilterNativeException together with the exception pointers and is then
            ' appended to the logged stack text. If the filter returns False, the exception is not
            ' caught here and reaches the caller unchanged.
            Dim sTmp As String = String.Empty
            Try
                Return moAIResults
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                ' After logging, control leaves the Try with no Return, so the getter hands back
                ' the field type's default instead of rethrowing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
	End Property

	Public Property Rule() As Integer
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mnRule
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
		Set(ByVal Value As Integer)
            ' Setters are bare assignments outside any Try, so any value, including zero or a
            ' negative number, is stored as given.
            mnRule = Value
        End Set
	End Property

	Public Property Rec() As Integer
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mnRec
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal Value As Integer)

            mnRec = Value
        End Set
    End Property

	Public Property RuleReqBin() As Integer()
        Get
            Dim sTmp As String = String.Empty
            Try
                Return manRuleReqBin
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
		Set(ByVal Value() As Integer)
			' Nothing is accepted here, so readers of RuleReqBin must check for it before
			' indexing.
			manRuleReqBin = Value
		End Set
	End Property

	Public Property HitRate() As Single
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mfHitRate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
		Set(ByVal Value As Single)
			mfHitRate = Value
		End Set
	End Property

    Public Property Fitness() As Single
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mfFitness
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal Value As Single)
          
            mfFitness = Value
        End Set
    End Property

    Public Property StdDev() As Single
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mfStdDev
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get

        Set(ByVal Value As Single)
            mfStdDev = Value
        End Set
    End Property

	Public Property APR() As Single
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mfAPR
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
		Set(ByVal Value As Single)
			mfAPR = Value
		End Set
	End Property

	Public Property Hits() As Integer
		Get
            Dim sTmp As String = String.Empty
            Try
                Return mnHits
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
		Set(ByVal Value As Integer)
			mnHits = Value
		End Set
	End Property

	Public Property ProfitPerTrade() As Single
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mfProfitPerTrade
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
		Set(ByVal Value As Single)
			mfProfitPerTrade = Value
		End Set
	End Property

	Public Property LongSig() As Boolean
		Get
            Dim sTmp As String = String.Empty
            Try
                Return mbLongSig
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
		Set(ByVal Value As Boolean)
			mbLongSig = Value
		End Set
	End Property

	Public Property Dynamic() As Boolean
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mbDynamic
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
			mbDynamic = Value
		End Set
	End Property

	Public Property DynamicDate() As Date
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mdDynamicDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
        Set(ByVal Value As Date)
			mdDynamicDate = Value
		End Set
	End Property

	Public Property DynamicStartDate() As Date
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mdDynamicStartDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
		End Get
        Set(ByVal Value As Date)
			mdDynamicStartDate = Value
		End Set
	End Property

End Class

''' <summary>
''' One result entry: a Single value with flags and optional bin data. The constructors set only the
''' system flag, the value and optionally the condition, so Bins stays Nothing, Bin stays 0 and
''' BoolOperator stays False until assigned.
''' </summary>
Public Class CAIResult
    Private mbSystem As Boolean
    Private mfValue As Single
    Private mbCondition As Boolean
    Private mafBins() As Single
    Private mnBin As Integer
    Private mbBoolOperator As Boolean

    Public Sub New(ByVal bSystem As Boolean, ByVal fValue As Single)
        mbSystem = bSystem
        mfValue = fValue
    End Sub

    Public Sub New(ByVal bSystem As Boolean, ByVal fValue As Single, ByVal bCondition As Boolean)
        ' Chains to the two-argument constructor so both paths set mbSystem and mfValue the same
        ' way before the condition is stored.
        Me.New(bSystem, fValue)
        mbCondition = bCondition
    End Sub


    Public Property SystemBased() As Boolean
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mbSystem
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal bSystem As Boolean)
            mbSystem = bSystem
        End Set
    End Property

    Public Property Value() As Single
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mfValue
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            mfValue = fValue
        End Set
    End Property

    Public Property ConditionResult() As Boolean
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mbCondition
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal bValue As Boolean)
            mbCondition = bValue
        End Set
    End Property

    Public Property Bins() As Single()
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mafBins
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal afValue() As Single)
            ' Stores the caller's array itself, so later writes to that array show through Bins.
            mafBins = afValue
        End Set
    End Property

    Public Property Bin() As Integer
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mnBin
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal nBin As Integer)
            mnBin = nBin
        End Set
    End Property

    Public Property BoolOperator() As Boolean
        Get
            Dim sTmp As String = String.Empty
            Try
                Return mbBoolOperator
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
        Set(ByVal bBoolOperator As Boolean)
            mbBoolOperator = bBoolOperator
        End Set
    End Property
End Class

''' <summary>
''' Typed list over CollectionBase. List is the base class's IList view, and its Add, Insert, Remove
''' and indexer call the On hooks below before touching the inner list, so every change path runs
''' the CAIResult type check.
''' </summary>
Public Class CAIResults
    Inherits CollectionBase

    Default Public Property Item(ByVal nIndex As Integer) As CAIResult
        Get
            Dim sTmp As String = String.Empty
            Try

                ' The cast cannot meet a foreign item because the hooks reject those. An index
                ' outside 0 to Count - 1 raises ArgumentOutOfRangeException inside the Try.
                Return CType(List(nIndex), CAIResult)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

            End Try
        End Get
        Set(ByVal Value As CAIResult)
            ' This setter is outside any Try, so a bad index or a rejected item throws straight to
            ' the caller. OnValidate and OnSet both run before the slot is replaced.
            List(nIndex) = Value
        End Set
    End Property

    Public Function Add(ByVal oValue As CAIResult) As Integer
        Dim sTmp As String = String.Empty
        Try

            ' Returns the new item's zero-based index, which equals Count before the call: with
            ' three items held, the new one gets index 3. Adding the same instance twice stores it
            ' twice.
            Return List.Add(oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Function

    Public Function Add(ByVal bSystem As Boolean, ByVal fValue As Single) As Integer
        Dim sTmp As String = String.Empty
        Try
            ' Wraps the values in a new CAIResult and reuses the single-item Add, so the type
            ' checks and the returned index behave the same way.
            Return Add(New CAIResult(bSystem, fValue))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Function

    Public Function Add(ByVal bSystem As Boolean, ByVal fValue As Single, ByVal bCondition As Boolean) As Integer
        Dim sTmp As String = String.Empty
        Try
            ' Same as the two-value overload, but through the three-argument constructor, so
            ' ConditionResult starts as bCondition instead of False.
            Return Add(New CAIResult(bSystem, fValue, bCondition))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Function

    Public Function IndexOf(ByVal oValue As CAIResult) As Integer
        Dim sTmp As String = String.Empty
        Try

            ' CAIResult does not override Equals, so only the very same instance is found. Gives
            ' -1 when absent.
            Return List.IndexOf(oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Function

    Public Sub Insert(ByVal nIndex As Integer, ByVal oValue As CAIResult)
        Dim sTmp As String = String.Empty
        Try


            ' nIndex may equal Count, which appends the item; a larger index throws from the inner
            ' list.
            List.Insert(nIndex, oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Sub

    Public Sub Remove(ByVal oValue As CAIResult)
        Dim sTmp As String = String.Empty
        Try


            ' Removes only the first occurrence of this instance. CollectionBase raises
            ' ArgumentException when the instance is not in the list.
            List.Remove(oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Sub

    Public Function Contains(ByVal oValue As CAIResult) As Boolean
        Dim sTmp As String = String.Empty
        Try

            ' Uses the same reference comparison as IndexOf, so an equal-looking but separate
            ' CAIResult is reported as absent.
            Return List.Contains(oValue)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
    End Function

    ''' <summary>
    ''' Checks only the short type name, ignoring case and namespace, so even a subclass of
    ''' CAIResult is rejected. A Nothing item never reaches this line, because OnValidate runs first
    ''' and its GetType call throws NullReferenceException.
    ''' </summary>
    Protected Overrides Sub  OnInsert(ByVal nIndex As Integer, ByVal oValue As Object)
        If ( _
         String.Compare(oValue.GetType().Name, "CAIResult", True) <> 0) Then
            Throw New ArgumentException("oValue must be of type CAIResult.", "oValue")
        End If
    End Sub

    ''' <summary>
    ''' Runs after OnValidate and after the base class has confirmed the item is in the list, so
    ''' this check repeats the earlier one on an already-present item.
    ''' </summary>
    Protected Overrides Sub OnRemove(ByVal nIndex As Integer, ByVal oValue As Object)
        If (String.Compare(oValue.GetType().Name, "CAIResult", True) <> 0) Then

            Throw New ArgumentException("oValue must be of type CAIResult.", "oValue")


        End If
    End Sub

    ''' <summary>
    ''' Only the incoming value is checked; the value being replaced is not inspected.
    ''' </summary>
    Protected Overrides Sub OnSet(ByVal nIndex As Integer, ByVal oOldValue As Object, ByVal oNewValue As Object)
        If ( _
         String.Compare(oNewValue.GetType().Name, "CAIResult", True) <> 0) Then
            Throw New ArgumentException("oNewValue must be of type CAIResult.", "oNewValue")
        End If
    End Sub

    ''' <summary>
    ''' CollectionBase calls this first on every add, insert, remove and indexer set, so it is the
    ''' one check shared by all of them.
    ''' </summary>
    Protected Overrides Sub OnValidate(ByVal oValue As Object)
        If (String.Compare(oValue.GetType().Name, "CAIResult", True) <> 0) Then
            Throw New ArgumentException("oValue must be of type CAIResult.")
        End If
    End Sub
End Class

''' <summary>
''' Wraps a DataTable and controls its binary form through ISerializable. GetObjectData writes three
''' named lists, and the protected constructor reads them back under the same names.
''' </summary>
<Serializable()> Public Class CBinaryDataTable
    Implements ISerializable
    Private moDataTable As System.Data.DataTable

    Public Sub New(ByVal oDataTable As DataTable)
        moDataTable = oDataTable
    End Sub

    ''' <summary>Rebuilds the table from what GetObjectData wrote.</summary>
    Protected Sub New(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext)
        ' The lists are matched by index: name i goes with type i, and each row array holds its
        ' values in that same column order.
        Dim oColNames As ArrayList = CType(oData.GetValue("ColNames", GetType(ArrayList)), ArrayList)
        Dim oColTypes As ArrayList = CType(oData.GetValue("ColTypes", GetType(ArrayList)), ArrayList)
        Dim oRows As ArrayList = CType(oData.GetValue("DataRows", GetType(ArrayList)), ArrayList)
        moDataTable = New DataTable
        For i As Integer = 0 To oColNames.Count - 1
            ' Type.GetType resolves the stored full name without an assembly part, which finds
            ' core types such as System.Int32 or System.String.
            moDataTable.Columns.Add(CStr(oColNames(i)), Type.GetType(CStr(oColTypes(i))))
        Next
        For Each aoItems As Object() In oRows
            ' Each row is added by position in Added state, so row states and original versions of
            ' the source table are not restored.
            moDataTable.Rows.Add(aoItems)
        Next
    End Sub

    Public ReadOnly Property DataTable() As DataTable
        Get
            Dim sTmp As String = String.Empty
            Try
                Return moDataTable
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes only column names, type names and current row values; the table name, keys,
    ''' constraints and relations are not part of the stream. Example: a table with columns Id of
    ''' Int32 and Name of String, holding one row 1 and "a", writes ColNames {Id, Name}, ColTypes
    ''' {System.Int32, System.String} and DataRows with one array {1, "a"}.
    ''' </summary>
    <Security.Permissions.SecurityPermissionAttribute(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> Protected Sub GetObjectData(ByVal oData As System.Runtime.Serialization.SerializationInfo, ByVal oContext As System.Runtime.Serialization.StreamingContext) Implements ISerializable.GetObjectData

        Dim oColumn As DataColumn
        Dim oColNames As New ArrayList
        Dim oColTypes As New ArrayList
        Dim oRows As New ArrayList
        For Each oColumn In moDataTable.Columns
            oColNames.Add(oColumn.ColumnName)
            ' FullName is stored without the assembly name; the reading constructor depends on
            ' Type.GetType resolving it from that alone.
            oColTypes.Add(oColumn.DataType.FullName)
        Next
        For Each oRow As DataRow In moDataTable.Rows
            ' ItemArray returns a fresh array per row, so later edits to the table do not alter
            ' what was collected here.
            oRows.Add(oRow.ItemArray)
        Next

        oData.AddValue("ColNames", oColNames)
        oData.AddValue("ColTypes", oColTypes)
        oData.AddValue("DataRows", oRows)
    End Sub

    ''' <summary>
    ''' Reads one object from the stream's current position. Returns Nothing when a failure is
    ''' caught by the filter and logged, so callers must check the result before using DataTable.
    ''' </summary>
    Public Shared Function Deserialize(ByRef oStream As IO.Stream) As CBinaryDataTable
        Dim sTmp As String = String.Empty
        Dim oResult As CBinaryDataTable = Nothing
        Try
            Dim oB As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

            ' The binder is set before Deserialize so that every type name in the stream, the root
            ' CBinaryDataTable and the ArrayList contents alike, goes through BindToType.
            oB.Binder = New CDeserializationBinder
            ' The cast throws InvalidCastException when the stream's root object is some other
            ' type.
            oResult = CType(oB.Deserialize(oStream), CBinaryDataTable)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)

        End Try
        Return oResult
    End Function
End Class

''' <summary>
''' Lets BinaryFormatter read data written by another version of the program: a type is looked up
''' by its name among the loaded assemblies, whatever version the data names.
''' </summary>
Friend Class CDeserializationBinder
    Inherits System.Runtime.Serialization.SerializationBinder

    ''' <summary>
    ''' Lookup order: first Type.GetType on the bare name, which searches the calling assembly and
    ''' the core library. Then each loaded assembly in the order GetAssemblies lists them, taking
    ''' the first hit. Last, the name qualified with the assembly name recorded in the data.
    ''' </summary>
    Public Overrides Function BindToType(ByVal sAssemblyName As String, ByVal sTypeName As String) As Type
        Dim oType As Type = Type.GetType(sTypeName)
        If oType IsNot Nothing Then Return oType
        ' Only assemblies already loaded are searched here. If two of them define the same full
        ' type name, the one listed first wins; a type in an assembly not yet loaded can only be
        ' found by the final step.
        For Each oAssembly As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
            oType = oAssembly.GetType(sTypeName)
            If oType IsNot Nothing Then Return oType
        Next
        ' Type.GetType with one argument returns Nothing when the type cannot be found, so this
        ' method can hand Nothing back to the formatter.
        Return Type.GetType(sTypeName & ", " & sAssemblyName)
    End Function
End Class
