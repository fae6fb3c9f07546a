' Lets the user pick, add and delete playback bookmarks kept in a PlaybackBookmarks table of the
' current world's .vtp profile database, and passes the chosen bookmark's date, periodicity and
' compression back through ByRef parameters. ShowForm drives the sequence: InitForm fills the
' pickers and periodicity combo from the incoming values, then LoadData opens the Jet connection,
' creates the table if it is missing and binds it to the grid, and then the modal dialog runs. The
' add and delete handlers change the shared DataTable and write each change at once through the
' same open connection. After the dialog closes, ShowForm reads the selected row, saves the
' layout, and disposes the table and connection.
Imports System.Windows.Forms
Imports System.Data
Imports ZenveLor.modOTError
Imports System.Drawing
Imports ADODB
Imports ZenveLor.modDirectories
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.ctlCmbPC
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modAppUtils
Imports VelnoMex.CGrid
Imports VelnoMex.CADOConnection
Imports VTProcess110.modMain

<ComClass("A13722FD-1C25-48E2-90B2-DD184BF7A41B", "C1EF078C-86B0-41B8-88EE-5396D981EFA4")> _
Public Class frmPlaybackBookmarks
	Inherits ZenveLor.frmBase


	''' <summary>
	''' Bookmark rows loaded by LoadData; the add and delete handlers edit this table and save it
	''' through moConn, which stays open until ShowForm closes it.
	''' </summary>
	Private mdtBookmarks As DataTable
	Private moConn As VelnoMex.CADOConnection
	Private moGrid As VelnoMex.CGrid

	''' <summary>
	''' The ByRef arguments bring the starting values in, and they are overwritten only when the
	''' dialog ends with OK and exactly one row selected; otherwise they keep what was passed and
	''' the result is False.
	''' </summary>
	Public Function ShowForm(ByRef dDate As Date, ByRef nPeriodicity As ZenveLor.enuPeriodicity, ByRef nCompression As Short) As Boolean

		Dim sProcName As String = String.Empty
		Try
			InitForm(dDate, nPeriodicity, nCompression)

			LoadData()

			' OK alone is not enough, because the values below are read from a single selected
			' row, so none or several selected rows give False.
			Dim bResult As Boolean = (ShowDialog() = Windows.Forms.DialogResult.OK) AndAlso (tdbBookmarks.SelectedRows.Count = 1)

			' Position and grid layout are saved whether or not a bookmark was picked.
			goGlobals.goIni.SaveFormPosition(Me)

			SaveGrid(goGlobals.goIni, tdbBookmarks)

			If bResult Then
				With tdbBookmarks
					' The values are read from the grid's bound columns, including Periodicity and
					' Compression, which LoadData hides.
					dDate = CDate(.Columns("Date").CellValue(.SelectedRows.Item(0)))
					nPeriodicity = CInt(.Columns("Periodicity").CellValue(.SelectedRows.Item(0)))
					nCompression = CShort(.Columns("Compression").CellValue(.SelectedRows.Item(0)))
				End With
			End If

			' This cleanup runs only on the normal path, not when the exception handler below
			' takes over.
			mdtBookmarks.Dispose()
			moConn.Close()
			moConn.Dispose()

			ShowForm = bResult

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)

			' An exception is caught only when FilterNativeException accepts it; it is then
			' logged, and ShowForm returns False without disposing the table or the connection.
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & _
														   vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Function

	Private Sub InitForm(ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)

		goGlobals.goIni.RestoreFormPosition(Me, Location, Size)

		With dtPickerDate
			.MinDate = #1/1/1970#
			.MaxDate = Now.Date.AddDays(1) '--24hrs to make sure timezone offsets are covered
			.Format = DateTimePickerFormat.Short
		End With

		With dtPickerTime
			.MinDate = #1/1/1970#
			.MaxDate = Now.Date.AddDays(1) '--24hrs to make sure timezone offsets are covered
			.Format = DateTimePickerFormat.Custom
			.CustomFormat = "HH:mm"
			.ShowCheckBox = False
			.ShowUpDown = True
		End With

		' A date at or before 1/1/1970, such as an unset Date, leaves both pickers at their
		' current value, which keeps them inside MinDate.
		If dDate > #1/1/1970# Then
			dtPickerDate.Value = dDate
			dtPickerTime.Value = dDate
		End If

		' Each periodicity is added by walking the keys by index.
		Dim SortPeriods = goDataServer.Periodicities
		For i As Integer = 0 To SortPeriods.Count - 1
			CtlCmbPC1.Add(SortPeriods(SortPeriods.Keys(i)))
		Next

		CtlCmbPC1.ShowAll = True
		' Preselects the incoming periodicity and compression in the combo.
		CtlCmbPC1.PeriodicityCompression(nPeriodicity, nCompression)

	End Sub

	Private Sub LoadData()

		moGrid = New CGrid(tdbBookmarks, CGrid.enuMultiSelect.enuMultiSelectSimple, True)

		Dim sMasterPath As String = AppPath & "\PROFILES\" & goWorld.Name & ".vtp"
		moConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sMasterPath)
		moConn.Open()

		' Creating the table on first use means the SELECT below never meets a missing table.
		If Not moConn.TableExists("PlaybackBookmarks") Then
			CreateBookmarkTable(moConn)
		End If

		' Newest bookmarks come first.
		mdtBookmarks = moConn.GetDataTable("SELECT * FROM [PlaybackBookmarks] ORDER BY [Date] DESC", "PlaybackBookmarks")

		tdbBookmarks.DataSource = mdtBookmarks

		' The "g" format shows both date and short time, so the hour and minute of a bookmark are
		' visible.
		tdbBookmarks.Columns.Item("Date").NumberFormat = "g"

		' Every visible column is read-only; Periodicity and Compression are hidden because
		' TimeFrame holds the combo's description of them.
		EnableColumn(tdbBookmarks, "Date", False)
		tdbBookmarks.Splits(0).DisplayColumns("Date").Style.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Near
		tdbBookmarks.Splits(0).DisplayColumns("Periodicity").Visible = False
		tdbBookmarks.Splits(0).DisplayColumns("Compression").Visible = False
		EnableColumn(tdbBookmarks, "TimeFrame", False)
		EnableColumn(tdbBookmarks, "Comment", False)

		LoadGrid(goGlobals.goIni, tdbBookmarks, New Integer() {100})

	End Sub

	Private Sub CreateBookmarkTable(ByVal oConn As VelnoMex.CADOConnection)
		Dim sSQL As String
		' The primary key covers the same three values that ShowForm returns and cmdDelete matches
		' on, so two bookmarks cannot share them.
		sSQL = "CREATE TABLE [PlaybackBookmarks] ([Date]             DateTime NOT NULL, " & _
				"[Periodicity]       INT NOT NULL, " & _
				"[Compression]       INT NOT NULL, " & _
				"[TimeFrame]         TEXT(255) NOT NULL, " & _
				"[Comment]           TEXT(255) NOT NULL, " & _
				"Primary Key ([Date], [Periodicity], [Compression]))"
		oConn.ExecuteNonQuery(sSQL)
	End Sub

	Protected Overrides Sub TranslateForm()
		Text = TL("Playback Bookmarks")
		cmdAdd.Text = TL("&Add")
		cmdCancel.Text = TL("&Close")
		cmdDelete.Text = TL("&Delete")
		cmdGO.Text = TL("&GO")
		fraAddBookmark.Text = TL("Add Bookmark")
		lblComment.Text = TL("Comment:")
		lblDateTime.Text = TL("Date/Time:")
		lblTimeFrame.Text = TL("Timeframe:")
	End Sub

	Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

		Dim sProcName As String = String.Empty
		Try
			' The time picker contributes only its hour and minute, added to the date picker's
			' midnight, so a time of 14:37:52 is stored as 14:37 on the chosen day.
			Dim dtDate As Date = dtPickerDate.Value.Date.AddHours(dtPickerTime.Value.Hour).AddMinutes(dtPickerTime.Value.Minute)

			' Any failure in adding or saving, such as a repeat of the Date, Periodicity and
			' Compression key, is shown in a message and the unsaved row is discarded.
			Try
				mdtBookmarks.Rows.Add(dtDate, CtlCmbPC1.Periodicity, CtlCmbPC1.Compression, CtlCmbPC1.Description, txtComment.Text.Trim)
				' Update writes the pending new row to the database using the adapter built from
				' this SELECT.
				moConn.Update(mdtBookmarks, "SELECT * FROM PlaybackBookmarks")
			Catch ex As Exception
				mdtBookmarks.RejectChanges()
				MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
			End Try

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & _
														   vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

		Dim sProcName As String = String.Empty
		Try
			If tdbBookmarks.SelectedRows.Count = 1 Then

				Dim dtDate As Date
				Dim nCompression As Short
				Dim nPeriodicity As ZenveLor.enuPeriodicity

				With tdbBookmarks
					dtDate = CDate(.Columns("Date").CellValue(.SelectedRows.Item(0)))
					nPeriodicity = CInt(.Columns("Periodicity").CellValue(.SelectedRows.Item(0)))
					nCompression = CShort(.Columns("Compression").CellValue(.SelectedRows.Item(0)))
				End With

				' The selected grid row is matched back to a table row by the three key values;
				' the first match is deleted and saved at once, and nothing happens if none
				' matches.
				For i As Integer = 0 To mdtBookmarks.Rows.Count - 1
					If (CDate(mdtBookmarks.Rows(i)("Date")) = dtDate) AndAlso _
							(CInt(mdtBookmarks.Rows(i)("Periodicity")) = nPeriodicity) AndAlso _
							(CShort(mdtBookmarks.Rows(i)("Compression")) = nCompression) Then
						mdtBookmarks.Rows(i).Delete()
						moConn.Update(mdtBookmarks, "SELECT * FROM PlaybackBookmarks")
						Exit Sub
					End If
				Next

			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & _
														   vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub

	Private Sub tdbBookmarks_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbBookmarks.MouseDoubleClick

		Dim sProcName As String = String.Empty
		Try

			If tdbBookmarks.SelectedRows.Count = 1 Then
				' Setting DialogResult closes the modal dialog, so ShowForm goes on to read this
				' selection.
				DialogResult = Windows.Forms.DialogResult.OK
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)

			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & _
														   vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		End Try

	End Sub
End Class
