Imports System.Diagnostics
Imports System.Runtime.InteropServices

Imports VTLanguage110
Imports ZenveLor
Imports VelnoMex

''' CVBATechnicalFormula (Class Module)
''' <summary>VTrader CVBATechnicalFormula class responsible for handling user defined technical formulas.</summary>
''' <remarks>
''' Each VBA technical formula is called through a vba interface.
''' </remarks>
Public Class CVBATechnicalFormula
    Inherits CTechnicalFormulaBase
    Implements ICompileNotification


    Private Delegate Function DelegateTechnicalFormula() As Boolean


    Private matParamType() As System.Type
    Private Shared ReadOnly moReturnType As System.Type = GetType(Boolean)

    ''' <summary>
    ''' The routine takes no arguments, so the parameter text is empty.
    ''' </summary>
    Private Const msPARAMID As String = ""
    Private Const msPROCSTOP As String = "Public Function _TechnicalFormula() As Boolean"

    Private mdelTechnicalFormula As DelegateTechnicalFormula
    Private msUniqueId As String

    Private Shared mnNumObjects As Integer = 0
    Private msCompileKey As String
    Private moStackTrace As System.Diagnostics.StackTrace


    Public Sub Dispose()
        Dim sNativeStack As String = String.Empty

        Try
            goIDE.RemoveCompileNotification(Me)
            msCompileKey = ""
        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' UpdateDelegate
    ''' <summary>Associate a technical formula routine with a delegate declaration.</summary>
    ''' <remarks>
    ''' For compile types that concern this technical formula, query the module
    ''' for a delegate to a routine called _TechnicalFormula.
    ''' </remarks>
    Private Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject) Implements ICompileNotification.UpdateDelegate
        ' Strategy and technical formula compiles rebind here, unlike in CVBASystem.
        Select Case nCompileType
            Case enuVBACompileProject.enuCompileQuickIndicators, _
                 enuVBACompileProject.enuCompileDSSSignalRanks, _
                 enuVBACompileProject.enuCompileDSSMarketFilters, _
                 enuVBACompileProject.enuCompileTradeScopes
            Case Else
                GetDelegate()
        End Select
    End Sub

    ''' Key
    Private Function Key() As String Implements ICompileNotification.Key
        Key = msCompileKey
    End Function

    ''' StackTrace
    Private Function StackTrace() As String Implements ICompileNotification.StackTrace
        If (moStackTrace IsNot Nothing) Then
            Return moStackTrace.ToString
        Else : Return "(only available in (#IF DEBUG And VBASTACKTRACE) build)"
        End If
    End Function


    ''' GetProcInfo
    ''' <summary>Supply _TechnicalFormula routine information.</summary>
    ''' <remarks>Called by the vba interface to obtain the procedure information for this technical formula.</remarks>
    Friend Shared Sub GetProcInfo(ByVal sFileName As String, ByRef sDelegateDeclaration As String, ByRef sParamID As String, ByRef oReturnType As System.Type)
        ' With sFileName "Breakout" the declaration becomes "Public Function Breakout() As
        ' Boolean".
        sDelegateDeclaration = msPROCSTOP.Replace("_TechnicalFormula", sFileName)
        sParamID = msPARAMID
        oReturnType = moReturnType
    End Sub

    ''' GetDelegate
    ''' <summary>Query module for _TechnicalFormula routine and assign to delegate.</summary>
    Private Sub GetDelegate()
        ' Both the module ("_mod" prefix) and the routine are named from msUniqueId, not from
        ' a file path.
        mdelTechnicalFormula = goIDE.GetDelegate("_mod" & msUniqueId, msUniqueId, GetType(DelegateTechnicalFormula), matParamType, moReturnType)
    End Sub

    ''' Evaluate
    ''' <summary>Run the technical formula code.</summary>
    ''' <remarks>Invoke delegate for the _TechnicalFormula routine.</remarks>
    Public Overrides Function Evaluate(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oIndicators As CIndicatorLibBase, ByRef bVBAErrors As Boolean) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' An unbound routine or missing data yields False, which the caller cannot tell
            ' apart from a formula that evaluated to False.
            If (mdelTechnicalFormula Is Nothing) Then Return False
            If (oDP Is Nothing) Then Return False

            ' The script runs against records nStartRec to nEndRec of oDP.
            _modMain._PushObjects(enumVBAScriptType.enuTechFormula, oDP, nStartRec, nEndRec, Nothing, Nothing, Nothing, -1, -1, 0, Nothing, Nothing)

            Dim bRVal As Boolean

            Try
                bRVal = mdelTechnicalFormula.Invoke()

                ' A VBA failure flagged during the run forces the result to False even when
                ' the routine returned True, and it is reported to the caller through
                ' bVBAErrors.
                bVBAErrors = _modMain._GetVBAFailure
                bRVal = bRVal And (Not bVBAErrors)
            Catch e As Exception
                ' A script exception is recorded against the symbol and msUniqueId, and False
                ' is returned. bVBAErrors is left as the caller passed it.
                goIDE.AddRuntimeError(oDP.Symbol, msUniqueId, e)
                Return False
            Finally
                ' Finally pops the pushed context before either Return takes effect.
                _modMain._PopObjects()
            End Try

            Return bRVal ' Return value of the _TechnicalFormula routine.

        Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' Compiled
    ''' <summary>Property specifying whether VBA technical formula is compiled or not.</summary>
    Public ReadOnly Property Compiled() As Boolean
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Return Not (mdelTechnicalFormula Is Nothing)
            Catch e As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & _
                                     "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

End Class
