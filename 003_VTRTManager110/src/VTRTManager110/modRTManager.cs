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
            // The program's COM class finder (the registry, else a class of the program with that
            // ProgID; Mono has no unmanaged activation) returns null when the ProgID is not
            // registered, so that case is reported by name.
            object oObject = VelnoMex.modTypeLibUtils.SafeCreateObject(sProgID);
            if (oObject != null)
                return oObject;
            else
                throw new ApplicationException("Can't create the COM object for " + sProgID);
        }

    }
}
