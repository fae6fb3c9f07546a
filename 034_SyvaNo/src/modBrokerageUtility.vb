Option Strict On
Option Explicit On

''' <summary>
''' The error log of this library, which the brokerage engine sets up, filters, queries and resets
''' beside those of the other brokerage libraries (088 CBrokerEngineLib).
''' </summary>
Public Module modBrokerageUtility

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ZenveLor.modOTError.InitError(sPath, sLogFileName)
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
    End Sub

    Public Function ErrorOccurred() As Boolean
        Return ZenveLor.modOTError.ErrorOccurred()
    End Function

    Public Sub ResetError()
        ZenveLor.modOTError.ResetError()
    End Sub

End Module
