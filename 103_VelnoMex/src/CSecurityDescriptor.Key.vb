''' <summary>
''' The descriptor of one licence request is built from the random key that goes out with the
''' request (090 and 004 CSecurity); SetAuthorization checks the answer against it.
''' </summary>
Partial Public Class CSecurityDescriptor

    Public Sub New(ByVal abKey() As Byte)
        mabKey = abKey
    End Sub

End Class
