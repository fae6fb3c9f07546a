// Built into every C# project (Directory.Build.targets), where it stands in front of the
// runtime's Marshal. The error handlers call GetExceptionPointers inside their exception
// filters; Mono does not implement it, and an exception thrown in a filter escapes in place of
// the one the handler is meant to log. Here such a runtime gives IntPtr.Zero, so the filter runs
// and FilterNativeException logs its placeholder text. The other members hand on to the
// runtime's Marshal.
namespace System.Runtime.InteropServices
{
    internal static class Marshal
    {
        private static readonly Type RealMarshal = typeof(GCHandle).Assembly.GetType("System.Runtime.InteropServices.Marshal");

        public static IntPtr GetExceptionPointers()
        {
            try
            {
                return (IntPtr)Invoke("GetExceptionPointers", Type.EmptyTypes);
            }
            catch (NotImplementedException)
            {
                return IntPtr.Zero;
            }
        }

        public static int ReleaseComObject(object o)
        {
            return (int)Invoke("ReleaseComObject", new[] { typeof(object) }, o);
        }

        // Native memory and structure marshalling (091's feed and the NeXX API stand-in).
        public static int SizeOf(Type t)
        {
            return (int)Invoke("SizeOf", new[] { typeof(Type) }, t);
        }

        public static IntPtr AllocHGlobal(int cb)
        {
            return (IntPtr)Invoke("AllocHGlobal", new[] { typeof(int) }, cb);
        }

        public static void FreeHGlobal(IntPtr hglobal)
        {
            Invoke("FreeHGlobal", new[] { typeof(IntPtr) }, hglobal);
        }

        public static void StructureToPtr(object structure, IntPtr ptr, bool fDeleteOld)
        {
            Invoke("StructureToPtr", new[] { typeof(object), typeof(IntPtr), typeof(bool) }, structure, ptr, fDeleteOld);
        }

        public static object PtrToStructure(IntPtr ptr, Type structureType)
        {
            return Invoke("PtrToStructure", new[] { typeof(IntPtr), typeof(Type) }, ptr, structureType);
        }

        public static void DestroyStructure(IntPtr ptr, Type structuretype)
        {
            Invoke("DestroyStructure", new[] { typeof(IntPtr), typeof(Type) }, ptr, structuretype);
        }

        private static object Invoke(string name, Type[] argTypes, params object[] args)
        {
            try
            {
                return RealMarshal.GetMethod(name, argTypes).Invoke(null, args);
            }
            catch (Reflection.TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }
    }
}
