' Holds a saved equity curve as three parallel arrays (dates, equity values and percent invested)
' and exposes them through the indexed array and parameter interface of CCalculationsBase so the
' platform can stream them. Data is pushed in through SetArrayDateData and SetArraySingleData and
' read back through DateData, SingleData, ArrayDateData and ArraySingleData, while Calculate does
' no work, so nothing is derived here. Array index 0 is the date array and indexes 1 and 2 are the
' two Single arrays, a split that ArrayName, ArrayType and each typed accessor follow. One record
' count, mnNumRec, is shared by all three arrays and comes from whichever of the date or equity
' arrays was loaded last. Unsupported requests raise one common COM-style error, which getters and
' methods log when the native-exception filter accepts it, leaving their default return value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
'''   Implements the calculation object for a user-saved equity curve. This
'''   calculation is an interface for streaming a saved equity curve into the
'''   platform for use with spreadsheets.
''' </summary>
<ComClass("16B28475-2931-4494-8633-50276D5CE84E", "9657AC0C-37A0-42B8-93C7-CA15C332C141")>
Public NotInheritable Class CCalc_EquityCurve : Inherits CCalculationsBase : _
        Implements IDisposable

    #Region "Declarations"

    ''' <summary>
    ''' Parallel arrays indexed by record number, each Nothing until its Set method is called; index
    ''' 0 of the array interface maps to the dates, 1 to equity and 2 to percent invested.
    ''' </summary>
    Private madDateRange() As Date
    Private mafEquity() As Single
    Private mafPercentInvested() As Single

    ''' <summary>
    ''' Method number, the only numeric parameter (index 0) and part of UniqueID; stored as an
    ''' Integer even though the parameter interface passes Single values.
    ''' </summary>
    Private mnMethod As Integer
    ''' <summary>
    ''' Shared by MethodName and StringValue(0), so a value set through one is read back through the
    ''' other.
    ''' </summary>
    Private msMethodName As String

    ''' <summary>
    ''' Stored and returned through BooleanValue(0) and BooleanValue(1) only; no other member of the
    ''' class reads these flags.
    ''' </summary>
    Private mbEnabled As Boolean
    Private mbConstraintsMet As Boolean

    ''' <summary>
    ''' Record count reported for every array by ArrayNumRec; only SetArrayDateData and
    ''' SetArraySingleData(1) change it.
    ''' </summary>
    Private mnNumRec As Integer

    Private mnTerm As enuTerm

    #End Region

    #Region "Properties"

    Public Overrides ReadOnly Property Name() As String
        Get
            ' Declared before the Try so that the exception filter and the handler both see it;
            ' its text is appended to the managed stack trace in the log entry.
            Dim sNativeStack As String = String.Empty

            Try

                Name = "EquityCurveData"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' Runs only when FilterNativeException returns True, otherwise the exception
                ' leaves the getter unhandled; the filter runs before the stack unwinds, which is
                ' why Marshal.GetExceptionPointers can be passed to it. After logging, the getter
                ' ends with its return value unset, that is Nothing here.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Appends the method number to the fixed name, so method 3 gives "EquityCurveData
                ' (3)"; the method name and the loaded data play no part, so two instances with
                ' the same mnMethod share a UniqueID.
                UniqueID = Name & " (" & CStr(mnMethod) & ")"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Returned as stored; Clone copies this value to the new instance through the Term
                ' setter.
                Term = mnTerm

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal nTerm As enuTerm)
            ' The setter has no Try, so nothing here is logged; any value of the enum is accepted.
            mnTerm = nTerm
        End Set
    End Property

    Public Property MethodName() As String
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Same field as StringValue(0); see msMethodName.
                MethodName = msMethodName

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal sMethodName As String)
            msMethodName = sMethodName
        End Set
    End Property

    #End Region

    #Region "Indexed Properties"

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Dim sNativeStack As String = String.Empty

            Try

                'One parameter: a method
                NumParameters = 1

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Default property, so instance(0) yields the parameter name directly.
    ''' </summary>
    Default Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Dim sNativeStack As String = String.Empty

            Try

                Select Case nIndex
                Case 0
                    ParameterName = "Simulation Method"
                Case Else
                    ' The ArgumentException goes through the same filter as other errors; if it is
                    ' logged, the getter returns Nothing instead of a name.
                    Throw New ArgumentException("Parameter " & CStr(nIndex) & " does not exist!")
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                'Return the parameter value at the specified index

                Select Case nIndex
                Case 0
                    ' The Integer field widens to Single on return, so a stored 3 is read back as
                    ' 3.0.
                    ParameterValue = mnMethod
                Case Else
                    Throw New ArgumentException("Parameter " & CStr(nIndex) & " does not exist!")
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            ' Unlike the getter, the setter has no Try, so an ArgumentException for a bad index
            ' reaches the caller directly.
            Select Case nIndex
            Case 0
                ' CInt rounds to the nearest integer with halves going to the even neighbour: 2.6
                ' becomes 3, 2.5 becomes 2 and 3.5 becomes 4, so the getter can return a value
                ' different from the one set.
                mnMethod = CInt(fValue)
            Case Else
                Throw New ArgumentException("Parameter " & CStr(nIndex) & " does not exist!")
            End Select

        End Set
    End Property

    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                Select Case nIndex
                Case 0
                    ' Zero is the default for the method number, the same value a new instance
                    ' holds before any set.
                    ParameterValueDefault = 0     'No specified defaults
                Case Else
                    Throw New ArgumentException("Parameter " & CStr(nIndex) & " does not exist!")
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Dim sNativeStack As String = String.Empty

            Try

                'Three arrays: date, equity, percent invested
                NumArrays = 3

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Dim sNativeStack As String = String.Empty

            Try

                Select Case nArrayIndex
                    Case 0
                        ArrayName = "Date Range"
                    Case 1
                        ArrayName = "Equity Curve"
                    Case 2
                        ArrayName = "Percent Invested"
                    Case Else
                        ' Any index outside 0 to 2 raises the class's common unsupported error,
                        ' which is logged like the other exceptions in this getter.
                        Err.Raise(&H80004001)
                        ArrayName = Nothing
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' The array index is ignored: all three arrays report the same count. Loading 250
                ' dates and then 249 equity values leaves 249 for every index, including the date
                ' array, because the equity load ran last.
                ArrayNumRec = mnNumRec

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    #End Region

    #Region "Methods"

    Public Overrides Function Clone() As CCalculationsBase
        Dim sNativeStack As String = String.Empty

        Try

            Dim nIDX As Integer

            ' The clone is built fresh, so only what is copied below carries over; the method
            ' name, the Boolean flags and all three arrays start empty, and the clone holds no
            ' data until its Set methods are called.
            Clone = New CCalc_EquityCurve
            ' Clone is typed as CCalculationsBase, so this and the parameter copy below go through
            ' the overridden members of the new instance.
            Clone.Term = mnTerm

            ' Looping over NumParameters through the indexed property copies each declared
            ' parameter without naming fields, which with one parameter copies only mnMethod. If
            ' an error is logged midway, the partly set clone is returned.
            For nIDX = 0 To Me.NumParameters - 1
                Clone.ParameterValue(nIDX) = Me.ParameterValue(nIDX)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    #End Region

    #Region "Inherited Methods"

    ''' <summary>
    ''' No values are computed: the arrays change only through the Set methods and the indexed
    ''' setters, so oDP and nStartRec are ignored.
    ''' </summary>
    Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal nStartRec As Integer)
        Dim sNativeStack As String = String.Empty

        Try

            '------------------------------------------------------------
            'Inherited interface: Does nothing for this calculation
            '------------------------------------------------------------

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        Dim sNativeStack As String = String.Empty

        Try

            ' Point-and-figure output is not supported; the error is logged and the ByRef
            ' arguments keep whatever the caller passed.
            Err.Raise(&H80004001)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Dim sNativeStack As String = String.Empty

        Try

            ' Wilder pivots are not supported; once the error is logged the function returns
            ' False, the default Boolean, and the ByRef arguments stay as passed.
            Err.Raise(&H80004001)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function


    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' A fixed value that does not depend on the instance or its data.
                UpdateOrder = 8

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal nRec As Integer) As Date
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Only index 0 is a date array; nRec must lie between 0 and the array length minus
                ' 1, or an IndexOutOfRangeException is raised, and a NullReferenceException if no
                ' dates were loaded.
                Select Case nArrayIndex
                Case 0
                    DateData = madDateRange(nRec)
                Case Else
                    Err.Raise(&H80004001)
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal dDate As Date)
            ' The setter has no Try, so a bad index, a record out of range or an unloaded array
            ' raises straight to the caller. It overwrites one element in place and never changes
            ' the array length or mnNumRec.
            Select Case nArrayIndex
            Case 0
                madDateRange(nRec) = dDate
            Case Else
                Err.Raise(&H80004001)
            End Select

        End Set
    End Property

    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Dim sNativeStack As String = String.Empty

        Try

            Select Case nArrayIndex
            Case 0
                ' A Nothing input becomes a zero-length array through ReDim with upper bound -1,
                ' so Length below gives 0 records instead of failing on Nothing.
                If adData Is Nothing Then
                    ReDim madDateRange(-1)
                Else
                    ' The stored array is replaced with CopyArray's result; whatever was loaded
                    ' before is dropped.
                    madDateRange = CopyArray(adData)
                End If
                ' Resets the shared count to the number of dates, so 250 dates give 250 records
                ' for all three arrays until the equity array is loaded.
                mnNumRec = madDateRange.Length
            Case Else
                Err.Raise(&H80004001)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Dim sNativeStack As String = String.Empty

        Try

            Select Case nArrayIndex
            Case 0
                ' Array.Clone returns a new array holding the same Date values, so changes to the
                ' returned array do not reach the stored one. Before any load, or after Dispose,
                ' the field is Nothing and the call raises a NullReferenceException, which is
                ' logged, and the function returns Nothing.
                ArrayDateData = CType(madDateRange.Clone, Date())
            Case Else
                Err.Raise(&H80004001)
                ArrayDateData = Nothing
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Index 0 is the method name, the same field MethodName uses; any other index
                ' raises the common error.
                Select Case nParam
                Case 0
                    StringValue = msMethodName
                Case Else
                    Err.Raise(&H80004001)
                    StringValue = Nothing
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal sValue As String)
            ' No Try here, so a bad index raises to the caller.
            Select Case nParam
            Case 0
                msMethodName = sValue
            Case Else
                Err.Raise(&H80004001)
            End Select

        End Set
    End Property

    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Index 0 is the enabled flag and index 1 the constraints-met flag; both are only
                ' stored and returned.
                Select Case nParam
                Case 0
                    BooleanValue = mbEnabled
                Case 1
                    BooleanValue = mbConstraintsMet
                Case Else
                    Err.Raise(&H80004001)
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal bValue As Boolean)
            ' A bad index raises straight to the caller, as in the other indexed setters.
            Select Case nParam
            Case 0
                mbEnabled = bValue
            Case 1
                mbConstraintsMet = bValue
            Case Else
                Err.Raise(&H80004001)
            End Select

        End Set
    End Property

    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' There are no date parameters: the getter logs the error and returns the default
                ' Date, while the setter raises to the caller.
                Err.Raise(&H80004001)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal Value As Date)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' There are no Double parameters; the getter logs and returns 0, and the setter
                ' raises to the caller.
                Err.Raise(&H80004001)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal Value As Double)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType
        Dim sNativeStack As String = String.Empty

        Try

            ' Matches the accessors: index 0 is served only by the Date members and indexes 1 and
            ' 2 only by the Single members.
            Select Case nArrayIndex
            Case 0
                ArrayType = enumCalculationArrayType.enuDate
            Case 1
                ArrayType = enumCalculationArrayType.enuSingle
            Case 2
                ArrayType = enumCalculationArrayType.enuSingle
            Case Else
                ' Unlike most members here, a bad index gives an ArgumentOutOfRangeException; if
                ' it is logged, the function returns the enum's default value.
                Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Dim sNativeStack As String = String.Empty

        Try

            ' Index 0 is not served here because the date array holds Date values; see ArrayType.
            Select Case nArrayIndex
            Case 1
                ' A clone as in ArrayDateData, so callers get their own Single array. If the array
                ' was never loaded, a NullReferenceException is logged and Nothing is returned.
                ArraySingleData = CType(mafEquity.Clone, Single())
            Case 2
                ArraySingleData = CType(mafPercentInvested.Clone, Single())
            Case Else
                Err.Raise(&H80004001)
                ArraySingleData = Nothing
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Dim sNativeStack As String = String.Empty

        Try

            Select Case nArrayIndex
            Case 1
                ' Nothing becomes a zero-length array, so the count below is set to 0.
                If afData Is Nothing Then
                    ReDim mafEquity(-1)
                Else
                    mafEquity = CopyArray(afData)
                End If
                ' Only the equity load resets the shared count; loading the date array afterwards
                ' would replace it with the number of dates.
                mnNumRec = mafEquity.Length
            Case 2
                ' Percent invested leaves mnNumRec as it is, so loading 100 values here while 250
                ' dates are loaded still reports 250 records.
                If afData Is Nothing Then
                    ReDim mafPercentInvested(-1)
                Else
                    mafPercentInvested = CopyArray(afData)
                End If
            Case Else
                Err.Raise(&H80004001)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal nRec As Integer) As Single
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Index 1 reads equity and index 2 reads percent invested at record nRec, counted
                ' from 0; out-of-range records and unloaded arrays raise errors that are logged
                ' here.
                Select Case nArrayIndex
                Case 1
                    SingleData = mafEquity(nRec)
                Case 2
                    SingleData = mafPercentInvested(nRec)
                Case Else
                    Err.Raise(&H80004001)
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            ' Writes one element in place without changing the length or mnNumRec; errors reach
            ' the caller, since the setter has no Try.
            Select Case nArrayIndex
            Case 1
                mafEquity(nRec) = fValue
            Case 2
                mafPercentInvested(nRec) = fValue
            Case Else
                Err.Raise(&H80004001)
            End Select

        End Set
    End Property

    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Dim sNativeStack As String = String.Empty

        Try

            ' There is no Integer array, so this and the other Integer members below raise the
            ' common error; the getters and methods log it, and the IntegerData setter raises to
            ' the caller.
            Err.Raise(&H80004001)
            ArrayIntegerData = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Dim sNativeStack As String = String.Empty

        Try

            Err.Raise(&H80004001)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try

                Err.Raise(&H80004001)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Set(ByVal Value As Integer)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        Dim sNativeStack As String = String.Empty

        Try

            ' Trend lines are not supported; after logging, the default tTrendLine is returned.
            Err.Raise(&H80004001)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        Dim sNativeStack As String = String.Empty

        Try

            ' The incoming nData is left unchanged and nothing is stored.
            Err.Raise(&H80004001)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            Dim sNativeStack As String = String.Empty

            Try

                ' Same unsupported path as TrendLineData, with the record-based lookup also
                ' returning the default value after logging.
                Err.Raise(&H80004001)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    #End Region

    #Region "IDisposable Implementation"

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeStack As String = String.Empty

        Try

            ' Only the three arrays are released; mnNumRec, the method, the name, the term and the
            ' flags keep their values. Afterwards, array accessors raise NullReferenceException
            ' until the Set methods load new arrays, and a second call just sets Nothing again.
            madDateRange = Nothing
            mafEquity = Nothing
            mafPercentInvested = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    #End Region


End Class
