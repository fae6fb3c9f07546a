' Holds process-wide shared state: path strings that stay empty until assigned, and objects
' created when the module is first used.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports dao
Imports VB = Microsoft.VisualBasic

Module modGlobals
	Public gsProductINI As String
	Public gsWinSysDir As String
	Public gsWinDir As String
	Public gsWinDrive As String
    Public gsTempDir As String
    Public gsProductDir As String
	Public goMouse As New CBusy
    Public gsAppPath As String
    Public goSecurity As New CSecurityEx
    ''' <summary>
    ''' Typed as the DBEngine interface but created from DBEngineClass.
    ''' </summary>
    Public goDBEngine As DBEngine = New DBEngineClass
    Public gsCommonDir As String

End Module
