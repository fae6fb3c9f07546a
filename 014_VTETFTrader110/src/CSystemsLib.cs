/*
 * Describes the library to its host through a fixed ID, a display name and a menu category.
 * InitError passes the log folder and file name on to modOTError. Each member wraps its body in
 * the same exception filter: SetProjectError records the exception for the Visual Basic Err
 * object, and FilterNativeException decides whether the catch logs and clears it.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ZenveLor;

namespace VTETFTrader110;

public class CSystemsLib : CLibraryBase
{
    /// <summary>
    /// Always returns true, so the outcome of the filter rests on FilterNativeException alone.
    /// </summary>
    private static bool SetProjectError(Exception exceptionLocal)
    {
        ProjectData.SetProjectError(exceptionLocal);
        return true;
    }

    /// <summary>
    /// An exception thrown by the initializer itself is reported through the same LogError path
    /// that it sets up.
    /// </summary>
    public override void InitError(string sPath, string sLogFile)
    {
        string sNativeInfo = string.Empty;
        try
        {
            modOTError.InitError(sPath, sLogFile);
        }
        catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
        {
            modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
            ProjectData.ClearProjectError();
        }
    }

    /// <summary>
    /// Returns 266 from a local set inside the try. If the catch runs instead, the local keeps its
    /// default of 0.
    /// </summary>
    public override int LibraryID
    {
        get
        {
            string sNativeInfo = string.Empty;
            int LibraryID = default;
            try
            {
                LibraryID = 266;
            }
            catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
            {
                modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
                ProjectData.ClearProjectError();
            }
            return LibraryID;
        }
    }

    /// <summary>
    /// Returns the same text as MenuCategory.
    /// </summary>
    public override string Name
    {
        get
        {
            string sNativeInfo = string.Empty;
                string Name = default;
            try
            {
                Name = "ETF Trader";
            }
            catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
            {
                modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
                ProjectData.ClearProjectError();
            }
            return Name;
        }
    }

    public override string MenuCategory
    {
        get
        {
            string sNativeInfo = string.Empty;
                string MenuCategory = default;
            try
            {
                MenuCategory = "ETF Trader";
            }
            catch (Exception exceptionLocal) when (SetProjectError(exceptionLocal) && modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ref sNativeInfo))
            {
                modOTError.LogError(exceptionLocal, Information.Err().Number, Information.Err().Description, exceptionLocal.StackTrace + "\r\n\r\nNATIVE EXCEPTION INFO/STACK:\r\n" + sNativeInfo, false);
                ProjectData.ClearProjectError();
            }
            return MenuCategory;
        }
    }
}
