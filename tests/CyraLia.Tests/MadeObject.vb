Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>
''' An object of interface T whose members answer from a table (member name to value) and
''' otherwise with their type's default: the broker manager of a program with no brokers, whose
''' chevrons the charts ask about.
''' </summary>
Friend Class MadeObject(Of T)
    Inherits RealProxy

    Private ReadOnly moAnswers As Dictionary(Of String, Object)

    Private Sub New(ByVal oAnswers As Dictionary(Of String, Object))
        MyBase.New(GetType(T))
        moAnswers = oAnswers
    End Sub

    Friend Shared Function Make(ByVal ParamArray aoAnswers() As Object) As T
        Dim oAnswers As New Dictionary(Of String, Object)
        For i As Integer = 0 To aoAnswers.Length - 1 Step 2
            oAnswers(CStr(aoAnswers(i))) = aoAnswers(i + 1)
        Next
        Return CType(New MadeObject(Of T)(oAnswers).GetTransparentProxy(), T)
    End Function

    Public Overrides Function Invoke(ByVal oMessage As IMessage) As IMessage
        Dim oCall As IMethodCallMessage = CType(oMessage, IMethodCallMessage)
        Dim oMethod As Reflection.MethodInfo = CType(oCall.MethodBase, Reflection.MethodInfo)
        Dim sName As String = oMethod.Name.Replace("get_", "")
        Dim oValue As Object = Nothing
        If Not moAnswers.TryGetValue(sName, oValue) AndAlso oMethod.ReturnType.IsValueType AndAlso oMethod.ReturnType IsNot GetType(Void) Then
            oValue = Activator.CreateInstance(oMethod.ReturnType)
        End If
        Return New ReturnMessage(oValue, Nothing, 0, oCall.LogicalCallContext, oCall)
    End Function
End Class
