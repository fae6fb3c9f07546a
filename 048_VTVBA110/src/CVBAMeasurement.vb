' Wraps a compiled user VB script as a measurement that yields one value per record and,
' optionally, a "ghost" value for SetupOptimizer. The script function is fetched from goIDE as a
' delegate named after the file in msPath, and UpdateDelegate fetches it again after most compile
' kinds. Transform and TransformAll each bracket the script call with _PushObjects and _PopObjects
' and treat _GetVBAFailure as failure. Plot draws the array that TransformAll returns. Dispose
' unregisters from compile notifications before clearing the delegate and path.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports VTLanguage110._modMain
Imports ZenveLor.modOTError

Public NotInheritable Class CVBAMeasurement
	Inherits ZenveLor.CMeasurementBase
	Implements ICompileNotification

	'*********************************************************************************************
	' Class to represent a Measurement (MEA file)
	'
	' Note: This class supports 'Ghost' values for SetupOptimizer
	'*********************************************************************************************

    Private Shared mnNumObjects As Integer ' Number of COTDB objects

    ''' <summary>
    ''' Number of records dropped from the end of the data when the ghost value is computed in
    ''' Transform. It stays 0 unless Set_BARSBACK reads a numeric "ghost" argument.
    ''' </summary>
    Private BARS_BACK As Integer

    ''' <summary>
    ''' Reads the "ghost" command-line argument into BARS_BACK. If parsing fails, the argument is
    ''' absent, or its value is blank or not numeric, BARS_BACK keeps its current value.
    ''' </summary>
    Private Sub Set_BARSBACK()
        Dim objCmd As New VelnoMex.CCommandLineArguments
        Dim sValue As String = ""

        objCmd.AddArgument("ghost", True)
        Dim sError As String
        If objCmd.Parse(False, sError) Then

            If objCmd.Match("ghost", sValue) Then
                ' IsNumeric also accepts decimals, and CType then rounds them with banker's
                ' rounding: "3.7" becomes 4 and "2.5" becomes 2.
                If sValue.Trim.Length > 0 AndAlso IsNumeric(sValue) Then
                    BARS_BACK = CType(sValue, Integer)
                End If
            End If
        End If
    End Sub

    ' ******************************************************************************************************
    ' ICompileNotification methods
    ' ******************************************************************************************************
    Private Sub UpdateDelegate(ByVal nCompileType As ZenveLor.enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
        ' The four listed compile types are deliberately ignored. Any other compile type refetches
        ' the delegate so the measurement runs the newly compiled script.
        Select Case nCompileType
            Case ZenveLor.enuVBACompileProject.enuCompileTradeScopes, _
                 ZenveLor.enuVBACompileProject.enuCompileSetups, _
                 ZenveLor.enuVBACompileProject.enuCompileColorCharts, _
                 ZenveLor.enuVBACompileProject.enuCompileAlerts

            Case Else
                GetDelegate()
        End Select
    End Sub

    ''' <summary>
    ''' Identifies this object to the compile notification list. Dispose clears it to an empty
    ''' string.
    ''' </summary>
    Private Function Key() As String Implements ICompileNotification.Key
        Return msCompileKey
    End Function

    ''' <summary>
    ''' Falls back to a fixed message when no stack trace object is held.
    ''' </summary>
    Private Function StackTrace() As String Implements ICompileNotification.StackTrace
        If moStackTrace IsNot Nothing Then
            Return moStackTrace.ToString
        Else
            Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
        End If
    End Function

    Private msCompileKey As String
    Private moStackTrace As System.Diagnostics.StackTrace

    ' ******************************************************************************************************
    ' VBScript information for adding to .VB file before compile:
    '
    ' *** DO NOT CHANGE WITHOUT CHANGING THE CORRESPONDING ENTRY IN VBllc110.msPROCS() ***
    ' ******************************************************************************************************
    Private Const msPARAMID As String = "ByVal _StartRec As Integer"
    ''' <summary>
    ''' Template for the script function's signature. GetProcInfo replaces "_Measurement" with the
    ''' file name, so "Trend" gives "Public Function Trend(ByVal _StartRec As Integer) As Single()".
    ''' The parameter name does not contain "_Measurement", so it survives the Replace.
    ''' </summary>
    Private Const msPROCMEASUREMENT As String = ("Public Function _Measurement(" & msPARAMID & ") As Single()")

    ''' <summary>
    ''' Parameter and return types that GetDelegate passes to goIDE. They must match
    ''' DelegateMeasurement and msPROCMEASUREMENT, or the delegate lookup will not fit the compiled
    ''' function.
    ''' </summary>
    Private Shared matParamType() As Type = New Type() {GetType(Integer)}
    Private Shared ReadOnly moReturnType As Type = GetType(Single())

    Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, ByRef sParamID As String, ByRef oReturnType As Type)
        sDelegateDeclaration = msPROCMEASUREMENT.Replace("_Measurement", sFileName)
        sParamID = msPARAMID
        oReturnType = moReturnType
    End Sub

#Region " VBA Delegates "
    ' *******************************************************************************
    ' The following must track with above VBScript information
    ' *******************************************************************************
    Private Delegate Function DelegateMeasurement(ByVal nStartRec As Integer) As Single()
#End Region

    Private mdelMeasurement As DelegateMeasurement
    Private msPath As String

    ''' <summary>
    ''' Looks up the compiled function by module "_mod" plus the file name without extension, and by
    ''' function name equal to that file name. For "Trend.vba" this is module "_modTrend" and
    ''' function "Trend". A Nothing result leaves Compiled False.
    ''' </summary>
    Private Sub GetDelegate()
        Dim sClass As String = System.IO.Path.GetFileNameWithoutExtension(msPath)
        mdelMeasurement = CType(goIDE.GetDelegate("_mod" & sClass, sClass, GetType(DelegateMeasurement), matParamType, moReturnType), DelegateMeasurement)
    End Sub
    ''' <summary>
    ''' Reports only whether a delegate is currently held. Nothing is compiled here.
    ''' </summary>
    Public Overrides ReadOnly Property Compiled() As Boolean
        Get
            Dim sNativeErrorDump As String = String.Empty
            ' Each member uses the same guard: the Catch runs only when FilterNativeException
            ' accepts the exception, and then logs it with the native dump. A getter that catches
            ' ends without Return and so yields its type's default value.
            Try
                Return mdelMeasurement IsNot Nothing
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Path() As String
        Get
            Dim sNativeErrorDump As String = String.Empty
            Try
                Return msPath
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sNativeErrorDump As String = String.Empty
            Try
                Return msShortName
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Both thresholds are fixed at 0.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim sNativeErrorDump As String = String.Empty
            Try
                Return 0
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim sNativeErrorDump As String = String.Empty
            Try
                Return 0
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The getter returns the default 0 for every index because its Try body is empty, and the
    ''' setter ignores its value.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeErrorDump As String = String.Empty
            Try
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            'NOOP
        End Set
    End Property
    ''' <summary>
    ''' Unregistering comes first, so no UpdateDelegate call can refetch the delegate after msPath
    ''' has been cleared.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim sNativeErrorDump As String = String.Empty
        Try
            goIDE.RemoveCompileNotification(Me)

            msCompileKey = ""
            msPath = ""
            mdelMeasurement = Nothing
            MyBase.Dispose()
        Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
            LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
        End Try

    End Sub
    ''' <summary>
    ''' Computes the script value for record lRec into fValue and, when bCalculateMaxValue is set, a
    ''' ghost value into fGhostValue. Both outputs are zeroed first, so every early False return
    ''' leaves them at 0.
    ''' </summary>
    Public Overrides Function Transform( _
               ByVal oDP As ZenveLor.CNSDPBase, _
               ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
               ByVal lRec As Integer, _
               ByVal bCalculateMaxValue As Boolean, _
               ByVal dLastTick As Date, _
        ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim sNativeErrorDump As String = String.Empty
        Try
            '*****************************************************************************************************
            ' Get Value of measurement for the given record
            '*****************************************************************************************************
            fValue = 0
            fGhostValue = 0
            If mdelMeasurement Is Nothing Then
                Return False
            End If

            ' Requires a delegate, at least 3 records, and lRec of at least 2.
            If Object.ReferenceEquals(oDP, Nothing) OrElse oDP.NumRec <= 2 Then
                Return False
            End If
            If lRec < 2 Then
                Return False
            End If

            Dim oCopyDP As ZenveLor.COTDPBase
            oCopyDP = CType(oDP, ZenveLor.COTDPBase)
            ' A copy is taken only when lRec is not the last record. For example, NumRec 100 and
            ' lRec 50 gives Copy(51), while lRec 99 uses the original data.
            If lRec < (oCopyDP.NumRec - 1) Then
                oCopyDP = CType(oCopyDP.Copy(lRec + 1), ZenveLor.COTDPBase)
            End If

            ' Objects are pushed before the script call and popped in Finally, so the push and pop
            ' stay paired even when the script throws.
            _PushObjects(ZenveLor.enumVBAScriptType.enuMeasurement, oCopyDP)
            Dim bReturn As Boolean
            ' The delegate receives lRec as its start record and returns an array, and only
            ' element lRec of that array is kept. Because an exception in the script call is
            ' thrown before the assignment, fValue stays 0 in that case.
            Try
                ' From VB script
                fValue = mdelMeasurement(lRec)(lRec)
                bReturn = Not _GetVBAFailure()
            Catch ex As Exception
                ' The script's exception is reported to the IDE under the data's symbol and the
                ' script path, and the method returns False rather than rethrowing.
                goIDE.AddRuntimeError(oDP.Symbol, msPath, ex)
                Return False
            Finally
                _PopObjects()
            End Try
            '*****************************************************************************************************
            ' Get Ghost Value of measurement for the last record
            '*****************************************************************************************************
            If bCalculateMaxValue Then
                ' The ghost value runs the script on a copy built from NumRec - BARS_BACK of the
                ' already cut data and reads its last index. For example, NumRec 51 with BARS_BACK
                ' 5 gives Copy(46) and index 45, and with BARS_BACK 0 it gives Copy(51) and index
                ' 50.
                Dim oCopyDP1 As ZenveLor.COTDPBase = CType(oCopyDP.Copy(oCopyDP.NumRec - BARS_BACK), ZenveLor.COTDPBase)

                _PushObjects(ZenveLor.enumVBAScriptType.enuMeasurement, oCopyDP1)
                Try
                    ' From VB script
                    fGhostValue = mdelMeasurement(oCopyDP1.NumRec - 1)(oCopyDP1.NumRec - 1)

                    ' The result is True only if neither script call flagged a failure.
                    bReturn = bReturn AndAlso (Not _GetVBAFailure())
                Catch ex As Exception
                    goIDE.AddRuntimeError(oDP.Symbol, msPath, ex)
                    Return False
                Finally
                    _PopObjects()

                End Try
            End If
            Return bReturn
        Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
            LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
        End Try

    End Function

    ''' <summary>
    ''' Runs the script once over the full data with start record 0 and returns the whole array it
    ''' produces. Unlike Transform, no per-record copy is made.
    ''' </summary>
    Public Overrides Function TransformAll( _
               ByVal oDP As ZenveLor.CNSDPBase, _
               ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
        ByRef afValues() As Single) As Boolean

        '*****************************************************************************************************
        ' Get Value of measurement for the data
        '*****************************************************************************************************
        Dim sNativeErrorDump As String = String.Empty
        Try

            If mdelMeasurement Is Nothing Then
                Return False
            End If

            If Object.ReferenceEquals(oDP, Nothing) OrElse oDP.NumRec <= 2 Then
                Return False
            End If

            Dim oCopyDP As ZenveLor.COTDPBase = DirectCast(oDP, ZenveLor.COTDPBase)


            _PushObjects(ZenveLor.enumVBAScriptType.enuMeasurement, oCopyDP)
            Dim bReturn As Boolean
            Try
                With oCopyDP
                    ' From VB script
                    afValues = mdelMeasurement(0)
                    bReturn = Not _GetVBAFailure()
                End With
            Catch ex As Exception
                goIDE.AddRuntimeError(oDP.Symbol, msPath, ex)
                Return False
            Finally
                _PopObjects()
            End Try
            Return bReturn
        Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
            LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
        End Try

    End Function

    ''' <summary>
    ''' Draws the TransformAll array from record 0 to NumRec - 1 using line style 0, and auto-scales
    ''' with the same array. Nothing is drawn when TransformAll returns False.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                              ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                              ByVal oPlot As ZenveLor.CSystemPlotExBase)

        Dim sNativeErrorDump As String = String.Empty
        Try
            Dim afValues() As Single
            If TransformAll(oDP, oIndicators, afValues) Then
                oPlot.PlotFullIndicator(0, (oDP.NumRec - 1), afValues, _
                        ColorTranslator.ToWin32(LineColor(0)), _
                        LineStyle(0), LineWidth(0), afValues, afValues)
                oPlot.PlotFullScaleAuto(afValues, afValues)
            End If
        Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
            LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
        End Try

    End Sub

    ''' <summary>
    ''' The ProgID is built from the script file name, so "Trend.vba" gives "VBAMeasurement.Trend".
    ''' </summary>
    Public Overrides ReadOnly Property ProgID As String
        Get
            Dim sNativeErrorDump As String = String.Empty
            Try
                Return "VBAMeasurement." & System.IO.Path.GetFileNameWithoutExtension(msPath)
            Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeErrorDump)
                LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorDump, False)
            End Try
        End Get
    End Property
End Class
