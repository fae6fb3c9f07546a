/*
 * Library entry point for this system set. InitError passes the log path and file name through to
 * modOTError. LibraryID and Name return fixed values. Each member uses the same exception filter
 * as the system classes, which records the VB project error, collects native details, logs, and
 * then clears the error.
 */
using System;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;
using System.Diagnostics;

namespace VTRTM7110
{
	public class CSystemsLib : CLibraryBase
	{
		/// <summary>
		/// Filter helper: sets the VB project error and returns true, so the native-exception check
		/// still runs.
		/// </summary>
		private static bool SetProjectError(Exception exc)
		{
			ProjectData.SetProjectError(exc);
			return true;
		}

		/// <summary>
		/// Sets up error logging, which the LogError calls in every class rely on.
		/// </summary>
		public override void InitError(string sPath, string sLogFile)
		{
			string sNativeInfo = string.Empty;
			try {
				modOTError.InitError(sPath, sLogFile);
			} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
				modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
				ProjectData.ClearProjectError();
			}
		}

		public override int LibraryID
		{
			get {
				string sNativeInfo = string.Empty;
				try {
					return 242;
				} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
					modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
					ProjectData.ClearProjectError();
				}
				// Only reached after a logged exception, giving 0 instead of 242.
				return default;
			}
		}

		public override string Name
		{
			get {
				string sNativeInfo = string.Empty;
				try {
					return "RTM7";
				} catch (Exception _exc) when (SetProjectError(_exc) && modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), ref sNativeInfo)) {
					modOTError.LogError(_exc, Information.Err().Number, Information.Err().Description, _exc.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
					ProjectData.ClearProjectError();
				}
				// Only reached after a logged exception, giving null as the name.
				return default;
			}
		}
	}
}
