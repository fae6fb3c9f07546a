' Shuts the data server down. The provider is terminated only if a login succeeded, then its
' object is destroyed and its events unsubscribed before the references are dropped, and finally
' the web client is disposed.
Option Strict On
Option Explicit On

Imports dao
Imports ZenveLor
Imports QuariVex
Imports VTGraphs110
Imports VTStrategyRunnerAPI110
Imports VTExchangeMgr110
Imports VelnoMex
Imports VTVotingEngine110

Partial Public Class CDataServer

    Public Sub Terminate()
        Dim sProcess As String = String.Empty
        Try
            If RTInitialized Then moRTProvider.Terminate()
            moRTProvider.DestroyObject()
            moRTProvider.EventsUnsubscribe()

            mbConnected = False

            ' After these fields are set to Nothing the instance cannot be reused; members that
            ' touch these collections or the provider would throw NullReferenceException.
            mcolHandles = Nothing
            mcolRTData = Nothing
            moRTProvider = Nothing
            mcolTimeout = Nothing
            mcolKeep = Nothing

            mcolSymbolTypes = Nothing
            mnNumSymbols = 0

            moUI = Nothing

            If moOTWeb IsNot Nothing Then
                moOTWeb.Dispose()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub
End Class
