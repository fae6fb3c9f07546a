' Shadows the runtime's Marshal for code compiled with it. Being declared in the same namespace, a
' call written as Marshal.ReadInt32 or Marshal.Copy binds to this Friend class, and each member
' forwards to the runtime's class, which it finds by reflection. The Read and Write members bind a
' delegate once and keep it in a Static local. The rest go through Invoke, which looks the method
' up on every call and unwraps reflection's exception. GetExceptionPointers and ReleaseComObject
' first check mbMono, which is set once when the type initializes, and under Mono they return a
' fixed value without reaching the runtime.
Option Strict On
Option Explicit On

Namespace Global.System.Runtime.InteropServices

    ''' <summary>
    ''' Built into every VB project (Directory.Build.targets), where it stands in front of the
    ''' runtime's Marshal under every spelling of its name. The error handlers of the code base
    ''' call GetExceptionPointers inside their When filters; Mono does not implement it, and an
    ''' exception thrown in a filter escapes in place of the one the handler is meant to log. Under
    ''' Mono it gives IntPtr.Zero, so the filter runs and FilterNativeException logs its
    ''' placeholder text. The other members hand on to the runtime's Marshal.
    ''' </summary>
    Friend NotInheritable Class Marshal

        ''' <summary>
        ''' The runtime's Marshal is reached through GCHandle's assembly, where both types live,
        ''' because the name Marshal written in this namespace resolves to this class. Every
        ''' forwarding member below depends on this field.
        ''' </summary>
        Private Shared ReadOnly moMarshal As Type = GetType(GCHandle).Assembly.GetType("System.Runtime.InteropServices.Marshal")
        ''' <summary>
        ''' Mono, whose Marshal.GetExceptionPointers throws NotImplementedException.
        ''' </summary>
        Private Shared ReadOnly mbMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Binds a delegate of type T to the public shared method of that name whose parameter
        ''' types match atArgs exactly, so the overload is chosen by the types passed. For example,
        ''' ReadByte with IntPtr and Integer gets ReadByte(IntPtr, Int32) rather than the overload
        ''' taking Object, and an empty atArgs picks the parameterless method. TryCast only narrows
        ''' the Delegate that CreateDelegate returns to T.
        ''' </summary>
        Private Shared Function Real(Of T As Class)(ByVal sName As String, ByVal ParamArray atArgs() As Type) As T
            Return TryCast([Delegate].CreateDelegate(GetType(T), moMarshal.GetMethod(sName, atArgs)), T)
        End Function

        ''' <summary>
        ''' Answered without a Try: a Catch here would clear Err, which the handler whose filter
        ''' calls this reads next.
        ''' </summary>
        Public Shared Function GetExceptionPointers() As IntPtr
            If mbMono Then Return IntPtr.Zero
            ' Outside Mono the delegate is bound anew on every call, rather than kept in a Static
            ' local as the Read and Write members do.
            Return Real(Of Func(Of IntPtr))("GetExceptionPointers")()
        End Function

        Public Shared Function ReadByte(ByVal ptr As IntPtr, ByVal ofs As Integer) As Byte
            ' The Static local is initialized only on the first call, so the reflection lookup
            ' runs once per member and later calls go straight through the delegate. The same
            ' pattern holds for every Read and Write member below.
            Static del As Func(Of IntPtr, Integer, Byte) = Real(Of Func(Of IntPtr, Integer, Byte))("ReadByte", GetType(IntPtr), GetType(Integer))
            Return del(ptr, ofs)
        End Function
        Public Shared Function ReadInt16(ByVal ptr As IntPtr, ByVal ofs As Integer) As Short
            Static del As Func(Of IntPtr, Integer, Short) = Real(Of Func(Of IntPtr, Integer, Short))("ReadInt16", GetType(IntPtr), GetType(Integer))
            Return del(ptr, ofs)
        End Function
        Public Shared Function ReadInt32(ByVal ptr As IntPtr, ByVal ofs As Integer) As Integer
            Static del As Func(Of IntPtr, Integer, Integer) = Real(Of Func(Of IntPtr, Integer, Integer))("ReadInt32", GetType(IntPtr), GetType(Integer))
            Return del(ptr, ofs)
        End Function
        Public Shared Function ReadInt64(ByVal ptr As IntPtr, ByVal ofs As Integer) As Long
            Static del As Func(Of IntPtr, Integer, Long) = Real(Of Func(Of IntPtr, Integer, Long))("ReadInt64", GetType(IntPtr), GetType(Integer))
            Return del(ptr, ofs)
        End Function
        Public Shared Sub WriteByte(ByVal ptr As IntPtr, ByVal ofs As Integer, ByVal val As Byte)
            ' Writers bind an Action because the runtime's Write methods return nothing. The third
            ' type in the list picks the overload by the width of val, here one byte written at
            ' ptr plus ofs.
            Static del As Action(Of IntPtr, Integer, Byte) = Real(Of Action(Of IntPtr, Integer, Byte))("WriteByte", GetType(IntPtr), GetType(Integer), GetType(Byte))
            del(ptr, ofs, val)
        End Sub
        Public Shared Sub WriteInt16(ByVal ptr As IntPtr, ByVal ofs As Integer, ByVal val As Short)
            Static del As Action(Of IntPtr, Integer, Short) = Real(Of Action(Of IntPtr, Integer, Short))("WriteInt16", GetType(IntPtr), GetType(Integer), GetType(Short))
            del(ptr, ofs, val)
        End Sub
        Public Shared Sub WriteInt32(ByVal ptr As IntPtr, ByVal ofs As Integer, ByVal val As Integer)
            Static del As Action(Of IntPtr, Integer, Integer) = Real(Of Action(Of IntPtr, Integer, Integer))("WriteInt32", GetType(IntPtr), GetType(Integer), GetType(Integer))
            del(ptr, ofs, val)
        End Sub
        Public Shared Sub WriteInt64(ByVal ptr As IntPtr, ByVal ofs As Integer, ByVal val As Long)
            Static del As Action(Of IntPtr, Integer, Long) = Real(Of Action(Of IntPtr, Integer, Long))("WriteInt64", GetType(IntPtr), GetType(Integer), GetType(Long))
            del(ptr, ofs, val)
        End Sub

        ' Copy, both ways, for every element type the code copies.
        Public Shared Sub Copy(ByVal source As IntPtr, ByVal destination As Byte(), ByVal startIndex As Integer, ByVal length As Integer)
            ' Each Copy overload names its exact parameter types, so the runtime overload for the
            ' same element type is chosen. startIndex and length count elements, not bytes:
            ' copying 4 Doubles at index 2 reads 32 bytes from source into destination(2) through
            ' destination(5). The array travels as a reference, so the runtime's copy lands in the
            ' caller's array.
            Invoke("Copy", {GetType(IntPtr), GetType(Byte()), GetType(Integer), GetType(Integer)}, source, destination, startIndex, length)
        End Sub
        Public Shared Sub Copy(ByVal source As IntPtr, ByVal destination As Short(), ByVal startIndex As Integer, ByVal length As Integer)
            Invoke("Copy", {GetType(IntPtr), GetType(Short()), GetType(Integer), GetType(Integer)}, source, destination, startIndex, length)
        End Sub
        Public Shared Sub Copy(ByVal source As IntPtr, ByVal destination As Integer(), ByVal startIndex As Integer, ByVal length As Integer)
            Invoke("Copy", {GetType(IntPtr), GetType(Integer()), GetType(Integer), GetType(Integer)}, source, destination, startIndex, length)
        End Sub
        Public Shared Sub Copy(ByVal source As IntPtr, ByVal destination As Single(), ByVal startIndex As Integer, ByVal length As Integer)
            Invoke("Copy", {GetType(IntPtr), GetType(Single()), GetType(Integer), GetType(Integer)}, source, destination, startIndex, length)
        End Sub
        Public Shared Sub Copy(ByVal source As IntPtr, ByVal destination As Double(), ByVal startIndex As Integer, ByVal length As Integer)
            Invoke("Copy", {GetType(IntPtr), GetType(Double()), GetType(Integer), GetType(Integer)}, source, destination, startIndex, length)
        End Sub
        ''' <summary>
        ''' In copies to unmanaged memory, the array and startIndex come first and the pointer
        ''' third, matching the runtime's parameter order. The type list must follow that same
        ''' order, or GetMethod finds no method.
        ''' </summary>
        Public Shared Sub Copy(ByVal source As Byte(), ByVal startIndex As Integer, ByVal destination As IntPtr, ByVal length As Integer)
            Invoke("Copy", {GetType(Byte()), GetType(Integer), GetType(IntPtr), GetType(Integer)}, source, startIndex, destination, length)
        End Sub
        Public Shared Sub Copy(ByVal source As Short(), ByVal startIndex As Integer, ByVal destination As IntPtr, ByVal length As Integer)
            Invoke("Copy", {GetType(Short()), GetType(Integer), GetType(IntPtr), GetType(Integer)}, source, startIndex, destination, length)
        End Sub
        Public Shared Sub Copy(ByVal source As Integer(), ByVal startIndex As Integer, ByVal destination As IntPtr, ByVal length As Integer)
            Invoke("Copy", {GetType(Integer()), GetType(Integer), GetType(IntPtr), GetType(Integer)}, source, startIndex, destination, length)
        End Sub
        Public Shared Sub Copy(ByVal source As Single(), ByVal startIndex As Integer, ByVal destination As IntPtr, ByVal length As Integer)
            Invoke("Copy", {GetType(Single()), GetType(Integer), GetType(IntPtr), GetType(Integer)}, source, startIndex, destination, length)
        End Sub
        Public Shared Sub Copy(ByVal source As Double(), ByVal startIndex As Integer, ByVal destination As IntPtr, ByVal length As Integer)
            Invoke("Copy", {GetType(Double()), GetType(Integer), GetType(IntPtr), GetType(Integer)}, source, startIndex, destination, length)
        End Sub

        Public Shared Function AllocCoTaskMem(ByVal cb As Integer) As IntPtr
            ' Invoke hands back the result boxed as Object, so each function here converts it
            ' back, with CType or CInt, to the type the runtime's method returns.
            Return CType(Invoke("AllocCoTaskMem", {GetType(Integer)}, cb), IntPtr)
        End Function
        Public Shared Sub FreeCoTaskMem(ByVal ptr As IntPtr)
            Invoke("FreeCoTaskMem", {GetType(IntPtr)}, ptr)
        End Sub
        Public Shared Function SizeOf(ByVal [structure] As Object) As Integer
            ' GetType(Object) selects the overload that measures the unmanaged size of the
            ' instance's own type, not the one taking a Type.
            Return CInt(Invoke("SizeOf", {GetType(Object)}, [structure]))
        End Function
        Public Shared Function PtrToStructure(ByVal ptr As IntPtr, ByVal structureType As Type) As Object
            Return Invoke("PtrToStructure", {GetType(IntPtr), GetType(Type)}, ptr, structureType)
        End Function
        Public Shared Sub StructureToPtr(ByVal [structure] As Object, ByVal ptr As IntPtr, ByVal fDeleteOld As Boolean)
            Invoke("StructureToPtr", {GetType(Object), GetType(IntPtr), GetType(Boolean)}, [structure], ptr, fDeleteOld)
        End Sub
        Public Shared Sub DestroyStructure(ByVal ptr As IntPtr, ByVal structuretype As Type)
            Invoke("DestroyStructure", {GetType(IntPtr), GetType(Type)}, ptr, structuretype)
        End Sub
        ''' <summary>
        ''' Mono has no COM: every object is a managed one, with no COM reference to release, where
        ''' the runtime's ReleaseComObject throws.
        ''' </summary>
        Public Shared Function ReleaseComObject(ByVal o As Object) As Integer
            ' Release, GetObjectForIUnknown and GetITypeInfoForType carry no such check and reach
            ' the runtime on Mono as well.
            If mbMono Then Return 0
            Return CInt(Invoke("ReleaseComObject", {GetType(Object)}, o))
        End Function
        Public Shared Function GetObjectForIUnknown(ByVal pUnk As IntPtr) As Object
            Return Invoke("GetObjectForIUnknown", {GetType(IntPtr)}, pUnk)
        End Function
        Public Shared Function GetITypeInfoForType(ByVal t As Type) As IntPtr
            Return CType(Invoke("GetITypeInfoForType", {GetType(Type)}, t), IntPtr)
        End Function
        Public Shared Function Release(ByVal pUnk As IntPtr) As Integer
            Return CInt(Invoke("Release", {GetType(IntPtr)}, pUnk))
        End Function

        Private Shared Function Invoke(ByVal sName As String, ByVal atArgs() As Type, ByVal ParamArray aoArgs() As Object) As Object
            Try
                ' Reflection wraps whatever the called method throws in a
                ' TargetInvocationException. Throwing its InnerException gives callers the same
                ' exception type a direct call to the runtime's Marshal would raise, so their
                ' Catch and When clauses match as before. Exceptions from the lookup itself are
                ' not caught here.
                Return moMarshal.GetMethod(sName, atArgs).Invoke(Nothing, aoArgs)
            Catch ex As Reflection.TargetInvocationException
                Throw ex.InnerException
            End Try
        End Function

    End Class

End Namespace
