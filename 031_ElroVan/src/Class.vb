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
End Class
