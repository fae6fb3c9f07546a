Option Strict Off
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' What the service clients share with the gateway: the frequencies of the administrator message
''' (006/092 CGatewayConn), and the TripleDES form in which the user name and password go to the
''' servers (006 gateway login, 035 analytics, 094, 098, 101, 034) and the brokerage credentials
''' are kept (088).
''' </summary>
Public Module modCommGlobal

    Public Enum enuMessageFrequency As Byte
        enuAlways = 0
        enuOnce
        enuDaily
        enuWeekly
    End Enum

    Public Function EncryptTripleDES(ByVal sText As String) As Byte()
        Dim abData() As Byte = Encoding.UTF8.GetBytes(sText)
        Using oDES As TripleDES = CreateTripleDES(), oTransform As ICryptoTransform = oDES.CreateEncryptor()
            Return oTransform.TransformFinalBlock(abData, 0, abData.Length)
        End Using
    End Function

    Public Function DecryptTripleDES(ByVal abData() As Byte) As String
        Using oDES As TripleDES = CreateTripleDES(), oTransform As ICryptoTransform = oDES.CreateDecryptor()
            Return Encoding.UTF8.GetString(oTransform.TransformFinalBlock(abData, 0, abData.Length))
        End Using
    End Function

    ''' <summary>
    ''' The key is the MD5 hash of the product's name (two-key TripleDES), the IV zero, so that what
    ''' one run encrypts the next decrypts.
    ''' </summary>
    Private Function CreateTripleDES() As TripleDES
        Dim oDES As TripleDES = TripleDES.Create()
        Using oMD5 As MD5 = MD5.Create()
            oDES.Key = oMD5.ComputeHash(Encoding.UTF8.GetBytes(modAppUtils.GetProductName()))
        End Using
        oDES.IV = New Byte(7) {}
        Return oDES
    End Function

End Module
