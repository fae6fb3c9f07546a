Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports ZenveLor

''' <summary>
''' The program's world (goWorld) as a program with no chart open has it: the user's "My Symbols"
''' is empty (GetMySymbols answers 0), and every other member answers its type's default.
''' </summary>
Friend Class CMadeWorld
    Inherits RealProxy

    Private Sub New()
        MyBase.New(GetType(IWorld))
    End Sub

    Friend Shared Function Make() As IWorld
        Return CType(New CMadeWorld().GetTransparentProxy(), IWorld)
    End Function

    Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
        Dim oCall As IMethodCallMessage = CType(oMessage, IMethodCallMessage)
        Dim oMethod As Reflection.MethodInfo = CType(oCall.MethodBase, Reflection.MethodInfo)
        Dim oValue As Object = Nothing
        If oMethod.ReturnType.IsValueType AndAlso oMethod.ReturnType IsNot GetType(Void) Then oValue = Activator.CreateInstance(oMethod.ReturnType)
        Return New ReturnMessage(oValue, Nothing, 0, oCall.LogicalCallContext, oCall)
    End Function
End Class
