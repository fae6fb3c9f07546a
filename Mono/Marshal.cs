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
