' Exposes COM entry points that apply error-handling setup and status calls across the engine's
' modules. Each method forwards to the same-named routine in a fixed list of modules inside a Try.
' Its Catch runs only when FilterNativeException accepts the exception; the error is then logged
' with sAdvErrInfo appended to the stack trace, and otherwise the exception reaches the caller.
' Calls inside one Try stop at the first module that throws.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports VTTradePlanEngine110.modTradePlanEngine

''' <summary>
''' The two GUIDs fix the COM class and interface identities, so changing them gives the class a new
''' COM identity.
''' </summary>
<Microsoft.VisualBasic.ComClass("6FF37683-1196-4D27-B0EC-C40E7A5A0406", "1488386E-C4F3-4C4F-BDD3-53904C41BB20")> Public Class CBrokerEngineLib

    ''' <summary>
    ''' Initializes seven modules, including modBrokerageUI and modInteractiveBrokers.
    ''' AddFilterException, ErrorOccurred and ResetError do not touch those two, so the set of
    ''' modules InitError reaches differs from theirs.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sAdvErrInfo As String = String.Empty
        Try
            ZenveLor.modOTError.InitError(sPath, sLogFileName)

            VTBrokerageUI110.modBrokerageUI.InitError(sPath, sLogFileName)
            SyvaNo.modBrokerageUtility.InitError(sPath, sLogFileName)
            VTMBTrading110.modMBTrading.InitError(sPath, sLogFileName)
            VTInteractiveBrokers110.modInteractiveBrokers.InitError(sPath, sLogFileName)
            DorneNix.modDalviTia.InitError(sPath, sLogFileName)
            VTTradePlanEngine110.modTradePlanEngine.InitError(sPath, sLogFileName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sAdvErrInfo As String = String.Empty
        Try
            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
            SyvaNo.modBrokerageUtility.AddFilterException(sExceptionTypeName, nErrorNr)
            VTMBTrading110.modMBTrading.AddFilterException(sExceptionTypeName, nErrorNr)
            VTTradePlanEngine110.modTradePlanEngine.AddFilterException(sExceptionTypeName, nErrorNr)
            DorneNix.modDalviTia.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the type name with error number 0 through the two-argument overload.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sAdvErrInfo As String = String.Empty
        Try
            AddFilterException(sExceptionTypeName, 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reinitializes security first, then the broker manager's security; a global that is Nothing
    ''' is skipped, while the trade plan engine is always reinitialized.
    ''' </summary>
    Public Sub ReInitialize()
        Dim sAdvErrInfo As String = String.Empty
        Try
            If Not goSecurity Is Nothing Then
                goSecurity.Initialize()
            End If
            If Not goBrokerManager Is Nothing Then
                goBrokerManager.ReInitSecurity()
            End If
            VTTradePlanEngine110.modTradePlanEngine.ReInitSecurity()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Sub


    Public Function ErrorOccurred() As Boolean
        Dim sAdvErrInfo As String = String.Empty
        Try
            ' Or, unlike OrElse, evaluates every operand, so each module's ErrorOccurred is called
            ' even after one returns True. If the filter catches an exception here, the function
            ' returns False.
            ErrorOccurred = ZenveLor.modOTError.ErrorOccurred() Or SyvaNo.modBrokerageUtility.ErrorOccurred() Or VTMBTrading110.modMBTrading.ErrorOccurred() Or VTTradePlanEngine110.modTradePlanEngine.ErrorOccurred() Or DorneNix.modDalviTia.ErrorOccurred
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Clears the error state in the same five modules that ErrorOccurred queries.
    ''' </summary>
    Public Sub ResetError()
        Dim sAdvErrInfo As String = String.Empty
        Try
            ZenveLor.modOTError.ResetError()
            SyvaNo.modBrokerageUtility.ResetError()
            VTMBTrading110.modMBTrading.ResetError()
            VTTradePlanEngine110.modTradePlanEngine.ResetError()
            DorneNix.modDalviTia.ResetError()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Sub

    ' for testing errorhandling
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sAdvErrInfo As String = String.Empty
        Try
            ' Raises -1 when bErrorHasBeenSolved is True and -2 otherwise, so the filter and
            ' logging path can be exercised with either code.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CFOLIOfnLib.TestErrorHandling", "Testing error handling")
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sAdvErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAdvErrInfo, False)
        End Try
    End Sub

End Class
