' Keeps a growing, index-addressed record of stop definitions. Each AddStop call copies one stop's
' name, price unit, entry calculation option, close-price flag, parameter count and parameter
' values into parallel storage at the next index. The five arrays and the ArrayList stay aligned
' by that shared index, and the read-only indexed properties take it as nStop to return one field
' of one stop. Every member guards its body with modOTError.FilterNativeException and logs through
' modOTError.LogError. When the filter accepts a failure, it is logged and a getter returns its
' type's default value. Dispose releases the stored arrays and list.
Option Strict On
Option Explicit On 

Imports System.Collections
Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("777BCBDA-0168-4F57-86C6-69A942BA8365", _
"8A8312A1-38A4-46E2-88B6-005E5240DF6C")> _
Public Class CStopInfo
    Inherits ZenveLor.CStopInfoBase

#Region "Private Variables"
    ''' <summary>
    ''' Count of stops added so far. It is both the number of valid entries and the index that the
    ''' next AddStop writes to.
    ''' </summary>
    Private mnNumStops As Integer
    ''' <summary>
    ''' Parallel arrays holding one element per stop. They use the same index as mcolStopParams,
    ''' running from 0 to mnNumStops - 1.
    ''' </summary>
    Private masStopNames() As String
    Private manStopUnits() As ZenveLor.enuPriceUnit
    Private manEntryCalcOptions() As ZenveLor.INSStops.enuEntryCalcOptions
    Private mabStopClose() As Boolean
    Private manStopNumParams() As Integer
    ''' <summary>
    ''' Holds one Single() per stop in add order, or Nothing for a stop with no parameters, so its
    ''' item count tracks mnNumStops.
    ''' </summary>
    Private mcolStopParams As ArrayList
#End Region

    ''' <summary>
    ''' Drops the references to all stored stop data and suppresses finalization for this instance.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim sSource As String = String.Empty

        Try

            Me.masStopNames = Nothing
            Me.manStopUnits = Nothing
            Me.manEntryCalcOptions = Nothing
            Me.mabStopClose = Nothing
            Me.manStopNumParams = Nothing
            Me.mcolStopParams = Nothing
            GC.SuppressFinalize(Me)

        Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
        End Try
    End Sub

    Public Overrides Sub AddStop(ByVal oStop As ZenveLor.CStopBase)
        Dim sSource As String = String.Empty

        Try

            Dim afNewParamValues() As Single

            ' ReDim Preserve to upper bound mnNumStops grows each array by one element and keeps
            ' the earlier entries. For example, with 3 stops already stored at indices 0 to 2, the
            ' arrays become length 4 and the new stop goes in index 3.
            ReDim Preserve Me.masStopNames(Me.mnNumStops)
            ReDim Preserve Me.manStopUnits(Me.mnNumStops)
            ReDim Preserve Me.manEntryCalcOptions(Me.mnNumStops)
            ReDim Preserve Me.mabStopClose(Me.mnNumStops)
            ReDim Preserve Me.manStopNumParams(Me.mnNumStops)

            Me.masStopNames(Me.mnNumStops) = oStop.Name
            Me.manStopUnits(Me.mnNumStops) = oStop.Unit
            Me.manEntryCalcOptions(Me.mnNumStops) = oStop.EntryCalcOption
            Me.mabStopClose(Me.mnNumStops) = oStop.UseClosePrice
            Me.manStopNumParams(Me.mnNumStops) = oStop.NumParameters
            ' Parameter values are read from oStop now and copied into a fresh array. A stop with
            ' NumParameters 2 gives an array with upper bound 1, holding ParameterValue(0) and
            ' ParameterValue(1).
            If oStop.NumParameters > 0 Then
                ReDim afNewParamValues(oStop.NumParameters - 1)
                For i As Integer = 0 To oStop.NumParameters - 1
                    afNewParamValues(i) = oStop.ParameterValue(i)
                Next
            Else
                ' A stop with zero or fewer parameters still adds an item (Nothing) to the list,
                ' which keeps the list index aligned with the arrays.
                afNewParamValues = Nothing
            End If

            Me.mcolStopParams.Add(afNewParamValues)

            ' The count rises only after every store has succeeded. If an earlier step throws,
            ' NumStops still excludes the partial entry, and the next AddStop writes to the same
            ' index again.
            Me.mnNumStops += 1

        Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the interface type and forwards it to AddStop after a cast.
    ''' </summary>
    Public Sub AddStopVB(ByVal oStop As ZenveLor.IZalviRo)
        Dim sSource As String = String.Empty

        Try
            ' The cast fails for any IZalviRo that is not a CStopBase. That failure is handled
            ' by this method's own catch, not by AddStop's.
            Call Me.AddStop(CType(oStop, ZenveLor.CStopBase))
        Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property NumStops() As Integer
        Get
            Dim sSource As String = String.Empty
            Dim TempNumStops As Integer = 0

            Try
                TempNumStops = Me.mnNumStops
            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempNumStops

        End Get
    End Property

    Public ReadOnly Property Name(ByVal nStop As Integer) As String
        Get
            Dim sSource As String = String.Empty
            ' Each indexed getter starts from a default value: Nothing here, 0 for the enum and
            ' numeric results, and False for UsesClose. It returns that default if the array read
            ' fails and is logged, for example when nStop lies outside 0 to NumStops - 1.
            Dim TempName As String = Nothing

            Try
                TempName = Me.masStopNames(nStop)
            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempName

        End Get
    End Property

    Public Overrides ReadOnly Property Unit(ByVal nStop As Integer) As ZenveLor.enuPriceUnit
        Get
            Dim sSource As String = String.Empty
            Dim TempUnit As ZenveLor.enuPriceUnit = Nothing

            Try
                TempUnit = Me.manStopUnits(nStop)
            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempUnit

        End Get
    End Property

    Public Overrides ReadOnly Property UsesClose(ByVal nStop As Integer) As Boolean
        Get
            Dim sSource As String = String.Empty
            Dim TempUseClose As Boolean = Nothing

            Try
                TempUseClose = Me.mabStopClose(nStop)
            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempUseClose

        End Get
    End Property

    Public Overrides ReadOnly Property EntryCalcOption(ByVal nStop As Integer) As ZenveLor.INSStops.enuEntryCalcOptions
        Get
            Dim sSource As String = String.Empty
            Dim TempEntryCalcOption As ZenveLor.INSStops.enuEntryCalcOptions = Nothing

            Try
                TempEntryCalcOption = Me.manEntryCalcOptions(nStop)
            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempEntryCalcOption

        End Get
    End Property

    Public Overrides ReadOnly Property NumParams(ByVal nStop As Integer) As Integer
        Get
            Dim sSource As String = String.Empty
            Dim TempNumParams As Integer = Nothing

            Try
                TempNumParams = Me.manStopNumParams(nStop)
            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempNumParams

        End Get
    End Property

    Public Overrides ReadOnly Property ParamValue(ByVal nStop As Integer, ByVal nParam As Integer) As Single
        Get
            Dim sSource As String = String.Empty
            Dim TempParamValue As Single = Nothing

            Try

                ' Each list item is the Single() that AddStop stored for that stop. For a stop
                ' added with no parameters the item is Nothing, so the indexing below raises an
                ' exception; the catch logs it if the filter accepts it, and the result stays 0.
                Dim afParamValues() As Single = CType(mcolStopParams.Item(nStop), Single())

                ' nParam must lie within 0 to NumParams(nStop) - 1, because the stored array has
                ' exactly that many elements.
                TempParamValue = afParamValues(nParam)

            Catch Exception As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
                modOTError.LogError(Exception, Err.Number, Err.Description, Exception.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sSource, False)
            End Try

            Return TempParamValue

        End Get
    End Property

End Class
