Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies

''' <summary>
''' An object of interface T whose members answer from a table (member name to value, or to a
''' function of the call's arguments, which may also set its ByRef arguments) and otherwise with
''' their type's default: the program's utility, analysis manager, trade periods and real-time
''' data that the brokerage engine is handed.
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
        Dim aoArgs() As Object = CType(oCall.Args.Clone(), Object())
        Dim oValue As Object = Nothing
        If moAnswers.TryGetValue(sName, oValue) Then
            If TypeOf oValue Is Func(Of Object(), Object) Then oValue = CType(oValue, Func(Of Object(), Object))(aoArgs)
            If oValue IsNot Nothing AndAlso TypeOf oValue Is IConvertible AndAlso oMethod.ReturnType IsNot GetType(Void) AndAlso
               Not oMethod.ReturnType.IsInstanceOfType(oValue) AndAlso Not oMethod.ReturnType.IsEnum Then
                oValue = Convert.ChangeType(oValue, oMethod.ReturnType)
            End If
        ElseIf oMethod.ReturnType.IsValueType AndAlso oMethod.ReturnType IsNot GetType(Void) Then
            oValue = Activator.CreateInstance(oMethod.ReturnType)
        End If
        If oMethod.ReturnType.IsEnum AndAlso oValue IsNot Nothing AndAlso Not oMethod.ReturnType.IsInstanceOfType(oValue) Then
            oValue = [Enum].ToObject(oMethod.ReturnType, oValue)
        End If
        Return New ReturnMessage(oValue, aoArgs, aoArgs.Length, oCall.LogicalCallContext, oCall)
    End Function
End Class
