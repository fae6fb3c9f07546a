/*
 * Describes this library to the host framework: it has a fixed numeric ID and the name XLS-19. It
 * also provides InitError, which hands the log path and file name to modOTError.InitError. Each
 * member uses the same filter-then-log catch as the system classes.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Runtime.InteropServices;
using ZenveLor;

namespace VTXLS19110
{
    public class CSystemsLib : CLibraryBase
    {

        /// <summary>
        /// Always returns true after recording the exception, so it can sit in a when clause for
        /// its side effect alone.
        /// </summary>
        private static bool SetProjectError(Exception ex)
        {
            ProjectData.SetProjectError(ex);
            return true;
        }

        public override void InitError(string sPath, string sLogFile)
        {
            string cannotfilter = string.Empty;
            try
            {

                // If the filter accepts an exception from here, it is logged through the same
                // error module that this call sets up.
                modOTError.InitError(sPath, sLogFile);
            }
            catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
            {
                modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                ProjectData.ClearProjectError();
            }
        }




        #region "Properties"

        public override int LibraryID
        {
            get
            {
                string cannotfilter = string.Empty;
                int LibraryIDRet = default;
                try {
                    // Constant ID returned on every call.
                    LibraryIDRet = 268;
                }
                catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
                {
                    modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                    ProjectData.ClearProjectError();
                }

                return LibraryIDRet;
            }
        }

        public override string Name
        {
            get
            {
                string cannotfilter = string.Empty;
                string NameRet = default;
                try {
                        // This is the same text as PROJECT_NAME in modMain, but it is written as a
                        // separate literal, so changing one leaves the other unchanged.
                        NameRet = "XLS-19";
                }
                catch (Exception ex) when (SetProjectError(ex) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref cannotfilter))
                {
                    modOTError.LogError(ex, Information.Err().Number, Information.Err().Description, ex.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + cannotfilter);
                    ProjectData.ClearProjectError();
                }

                return NameRet;
            }
        }

        #endregion


    }
}
