Option Strict On
Option Explicit On

''' <summary>
''' The exception the utility layer and its callers throw for the program's own errors.
''' </summary>
Public Class CException
    Inherits CExceptionBase

    Public Sub New(ByVal sMessage As String)
        MyBase.New(sMessage)
    End Sub

    Public Sub New(ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(sMessage, oInnerException)
    End Sub

    Public Sub New(ByVal nErrorCode As Integer, ByVal sMessage As String, ByVal oInnerException As Exception)
        MyBase.New(nErrorCode, sMessage, oInnerException)
    End Sub
End Class
