Imports System.Math
Imports System.Globalization
Friend Module modConstants
	'Internal Constants for FIX:
	Friend Const FIXINTERNALVERSION As Integer = 4 'for both client and server - increment this when new features added...
	''' <summary>
	''' Separators 1 through 4 are distinct control characters, so a value split on one level
	''' never contains another level's delimiter by accident.
	''' </summary>
	Friend Const SOH As Char = Chr(1) 'divides name value pairs in a fix message
	Friend Const SOH2 As Char = Chr(2) 'divides name from value in a name-value pair sent to Cerebellum over the FIX pipeline
	Friend Const SOH3 As Char = Chr(3) 'divides name value pairs in an msg3 message
	Friend Const SOH4 As Char = Chr(4) 'divides name from value in a name-value pair sent to Cerebellum over the FIX pipeline
	Friend Const MLEGSYMBOLCHAR As Char = "|"c
	' The field end that the message builders write (the FIX field delimiter, SOH).
	Friend Const msFIELD_DELIMETER As String = SOH
	Friend Const cFIX_DELIMITER As String = SOH

	''' <summary>
	''' Custom tags sit in the FIX user-defined range 5000-9999, clear of standard tags, and are
	''' stored as text.
	''' </summary>
	Friend Const gnFIELD_SENDTOTYPE As String = "9751"
	Friend Const gnFIELD_SENDTO As String = "9752"
	Friend Const gnFIELD_USERID As String = "9753"
	Friend Const gnFIELD_PASSWD As String = "9754"
	Friend Const gnFIELD_COUNTRY As String = "9755"
	Friend Const gnFIELD_EXCHANGE As String = "9756"
	Friend Const gnFIELD_CUSTOMDATA As String = "9757"

	' Set CultureInfo to en-US for all ToString calls.
	Friend ReadOnly goUSCulture As New CultureInfo("en-US")
End Module
