Option Strict On
Option Explicit On

''' <summary>
''' The licence data the version checker puts in its log header: the customer number and name
''' from the licence keys. There is no licence on this machine, so both are empty, and the log
''' and the Send dialog ask for the customer number instead.
''' </summary>
Public Class CSecurityEx

    ''' <summary>The value of licence key nKey (1: customer number); "" without a licence.</summary>
    Public Function LoadLngKey(ByVal nKey As Integer) As String
        Return ""
    End Function

    ''' <summary>The customer name held with licence key nKey; "" without a licence.</summary>
    Public Function CustName(ByVal nKey As Integer) As String
        Return ""
    End Function
End Class
