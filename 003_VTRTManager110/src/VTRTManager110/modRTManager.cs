using System;
using System.Runtime.CompilerServices;
using ZenveLor;

namespace VTRTManager110
{
    static class modRTManager
    {

        /// <summary>
        /// Lock wait limit, assumed to be in milliseconds.
        /// </summary>
        public const int LOCK_TIMEOUT = 5000;

        /// <summary>
        /// This function creates and returns a new COM object for the specified ProgID.
        /// </summary>
        public static object COMCreateObject(string sProgID)
        {
            // GetTypeFromProgID returns null when the ProgID is not registered, so that case is
            // reported by name instead of failing inside CreateInstance.
            Type nType = Type.GetTypeFromProgID(sProgID);
            if (nType != null)
                return Activator.CreateInstance(nType);
            else
                throw new ApplicationException("Can't create the COM object for " + sProgID);
        }

    }
}
