' Holds shared constants for file locations, registry lookup, product naming and INI section
' names, plus a line-style enumeration. Option Strict Off is what permits the constants declared
' without an As clause.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Module modConstants


    ''' <summary>
    ''' Relative path with a backslash separator, so it points into a Database subfolder of whatever
    ''' directory it is resolved against.
    ''' </summary>
    Public Const CLEAN_INI As String = "Database\vtcln.ini"
    Public Const CLEAN_LOG As String = "vtclnlog.txt"


    '----------------------------------------------------------------------------------------
    '-                               SECTIONS
    '----------------------------------------------------------------------------------------
    Public Const SECT_GENERAL = "GENERAL"

    '----------------------------------------------------------------------------------------
    '-                                   ERROR LOG SECTION
    '----------------------------------------------------------------------------------------

    Public Const ERROR_LOG As String = "Logs\VCheck.log"
    Public Const LIMITLOGSIZE As Integer = 30000

    '----------------------------------------------------------------------------------------
    'START GetCOMPath FUNCTION CONST
    '----------------------------------------------------------------------------------------
    Public Const REG_APP_PATH As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\"
    Public Const PRODUCT As String = "VelmeVik"
    Public Const PRODUCT_NAME_FULL_SHORT As String = "VCheck"

    '----------------------------------------------------------------------------------------
    'START GetReadAndVerifyDirPath FUNCTION CONST
    '----------------------------------------------------------------------------------------
    Public Const INI_SECT_PROD As String = "VTDIR"


    Public Const INI_SECT_PRODDLLS As String = "VTDIRDlls"

    ''' <summary>
    ''' With no As clause, the constant takes its type from the string literal, the same as
    ''' SECT_GENERAL.
    ''' </summary>
    Public Const INI_SECT_PLUGINS = "PLUGINS"

    '----------------------------------------------------------------------------------------
    'END GetReadAndVerifyDirPath FUNCTION CONST
    '----------------------------------------------------------------------------------------

    '----------------------------------------------------------------------------------------
    'START FunctionGetShortPathName CONST
    '----------------------------------------------------------------------------------------
    Public Const INI_SECT_SYS As String = "WINSYSDIR"
    ''' <summary>
    ''' Each section name is a distinct string, so lookups for different directories and components
    ''' do not collide in the INI file.
    ''' </summary>
    Public Const INI_SECT_ADO As String = "MSADO"
    Public Const INI_SECT_DAO As String = "MSDAO"
    Public Const INI_SECT_WIN As String = "WINDIR"
    Public Const INI_SECT_TEMP As String = "TEMPDIR"
    Public Const INI_SECT_ROOT As String = "ROOTDIR"
    Public Const INI_SECT_SYSADO As String = "SYSADO"
    Public Const INI_SECT_REG As String = "REG"
    Public Const INI_SECT_REGVER As String = "REGVER"

    ''' <summary>
    ''' GuidAttribute gives the enum a fixed identifier when it is exposed to COM.
    ''' </summary>
    <Guid("C44E3C6C-BEAE-4A40-9F16-296318A481D8")>
    Public Enum enuLineStyle
        ''' <summary>
        ''' The members have no explicit values, so they number from 0: Solid 0, Dash 1, Dot 2,
        ''' DashDot 3 and DashDotDot 4. Inserting or reordering members shifts every later value.
        ''' </summary>
        enuLineStyleSolid
        enuLineStyleDash
        enuLineStyleDot
        enuLineStyleDashDot
        enuLineStyleDashDotDot
    End Enum

End Module
