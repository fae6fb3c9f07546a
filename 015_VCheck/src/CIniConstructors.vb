Option Explicit On

''' <summary>
''' The constructors of CIni that its callers use. Without a path the settings are kept in memory
''' only; with a path they are the rows of a table (by default "Ini") of that database, which is
''' created when it does not exist.
''' </summary>
Partial Public Class CIni

	Public Sub New()
		mcolData = New SortedList(Of String, SortedList)(StringComparer.CurrentCultureIgnoreCase)
	End Sub

	Public Sub New(ByVal sPath As String)
		Me.New(sPath, "Ini")
	End Sub

	Public Sub New(ByVal sPath As String, ByVal sTable As String)
		Initialize(sPath, sTable)
	End Sub

	Public Sub New(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String)
		Initialize(sPath, sTable, sPassword)
	End Sub

	<CLSCompliant(False)>
	Public Sub New(ByVal sPath As String, ByVal sTable As String, ByVal oDBEngine As DAO.DBEngine)
		Initialize(sPath, sTable, vbNullString, Nothing, oDBEngine)
	End Sub

	''' <summary>oDB: a database the caller has open and keeps; Nothing opens sPath.</summary>
	<CLSCompliant(False)>
	Public Sub New(ByVal sPath As String, ByVal sTable As String, ByVal sPassword As String, ByVal oDB As DAO.Database)
		Initialize(sPath, sTable, sPassword, oDB, goDBEngine)
	End Sub
End Class
