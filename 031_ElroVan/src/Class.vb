''' <summary>
''' All fields are ReadOnly, so a fee rule cannot change after construction and one instance can
''' be shared.
''' </summary>
Public Class CFixFee
  Public ReadOnly SecurityType As String
  Public ReadOnly Name As String
  'Not implementing Reason
  Public ReadOnly IsCommission As Boolean
  Public ReadOnly IsFee As Boolean
  'Not implementing Basis
  'Not implementing Type
  Public ReadOnly PerShare As Double
  Public ReadOnly PerMillion As Double
  Public ReadOnly CapPerExecution As Double
  Public ReadOnly CapPerOrder As Double
  Public ReadOnly RoundUp As Boolean
  Public ReadOnly AssessedOnBuy As Boolean
  Public ReadOnly AssessedOnSell As Boolean
  Public ReadOnly Minimum As Double
  'Not implementing AccountBase

End Class

''' <summary>
''' One queued unit of work, with plain mutable public fields, unlike CFixFee.
''' </summary>
Public Class CFixWorkMsg
  Public Connection As CFixConnection
  Public Msg As CMessage
  Public DataBytes() As Byte
  Public Account As String
  Public UserID As String
  Public LogInMainAccountFile As Boolean


  Public IsOrderFlow As Boolean

  ''' <summary>A received message to process on its connection (CFixServer.ProcessMessage).</summary>
  Public Sub New(ByVal oConnection As CFixConnection, ByVal oMsg As CMessage)
    Connection = oConnection
    Msg = oMsg
  End Sub

  ''' <summary>A message framed for the socket (CFixConnection.SendMsg): its bytes and what its log lines need.</summary>
  Public Sub New(ByVal abDataBytes() As Byte, ByVal sAccount As String, ByVal sUserID As String, ByVal bLogInMainAccountFile As Boolean, ByVal bIsOrderFlow As Boolean, ByVal oMsg As CMessage)
    DataBytes = abDataBytes
    Account = sAccount
    UserID = sUserID
    LogInMainAccountFile = bLogInMainAccountFile
    IsOrderFlow = bIsOrderFlow
    Msg = oMsg
  End Sub
End Class
