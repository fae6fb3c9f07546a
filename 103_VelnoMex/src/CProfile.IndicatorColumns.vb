' Stores and reads indicator column definitions in a [Columns] table held in two DAO databases,
' the profile database (gdbProfile) and the config database (gdbConfig), and stores each
' indicator's settings as an XML string in the Memo field. The add and remove methods write to the
' databases their flags select. The read methods pick one database from goProfile.GlobalScope,
' except LoadIndicatorColumnsVT, which always reads the profile database into a shared cache;
' GetIndicatorColumnsVT fills that cache lazily and hands out copies.
' BuildIndicatorColumnSettings, with AddIndicatorParameters, writes one XML shape,
' ReadIndicatorColumnSettings parses that shape back into arrays, and CreateIndicatorObject pushes
' those arrays into an indicator. The per-type visibility column is named by appending FL or
' FLEasy to msSymbolType. Every public member logs and swallows exceptions that
' FilterNativeException accepts, so a function then returns its type's default value.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports dao
Imports ZenveLor
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain

Partial Public Class CProfile
	Implements IDisposable
	Implements ZenveLor.IWorld

	''' <summary>
	'''   Removes a symbol from the world.
	''' </summary>
	''' <param name="sSymbol">
	'''   symbol text
	''' </param>
	''' <param name="sCountry">
	'''   country
	''' </param>
	''' <param name="sExchange">
	'''   exchange
	''' </param>
	''' <param name="nType">
	'''   symbol type
	''' </param>
	''' <param name="sGroup">
	'''   group
	''' </param>
	''' <remarks>
	'''   For compatibility with ProVT
	''' </remarks>
	''' <version>  VT 7.0.0  </version>

	Public Sub RemoveSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As Integer, ByVal sGroup As String, ByVal bUpdateWorld As Boolean) Implements IWorld.RemoveSymbol
		Const ksMODULE As String = gsMODULE & ":RemoveSymbol"

		Dim sErr As String = String.Empty

		' The body always throws, so every call ends either in the filtered handler below, where
		' the exception is logged and swallowed, or by propagating when the filter rejects it.
		Try
			'VT7.0 DOES NOT support deleting of standard data.
			'this is implmented on "edit" side
			Throw New NotImplementedException()

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			' Runs only when FilterNativeException returns True; the native detail it put in sErr
			' is appended to the managed stack trace under its own header before logging.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Sub


	''' <summary>
	'''   Adds a column to the config database
	''' </summary>
	''' <remarks>
	'''	   ASSUMES the calling function has already validate the datafield name
	''' </remarks>
	''' <version>  VT 6.2.03  </version>

	Public Function AddIndicatorColumnToConfigDatabase(ByVal sDatabaseField As String, ByVal sColumnName As String, _
											  ByVal sDescription As String, ByVal nPosition As Integer, _
											  ByVal sSettings As String, ByVal bProfile As Boolean, ByVal bGlobal As Boolean, ByVal bEasyView As Boolean) As Boolean Implements IWorld.AddIndicatorColumnToConfigDatabase
		Const ksMODULE As String = gsMODULE & ":AddIndicatorColumnToConfigDatabase"

		Dim sErr As String = String.Empty

		Try
			Dim sSQL As String = "SELECT * From [Columns] WHERE [Class]='I'"
			Dim oRS As Recordset = Nothing, oRSGlobal As Recordset = Nothing

			If bProfile Then
				oRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
			End If

			If bGlobal Then
				oRSGlobal = goGlobals.gdbConfig.OpenRecordset(sSQL)
			End If

			' One INSERT text serves both databases; for example, with msSymbolType equal to S and
			' bEasyView True, nPosition is written into [SFLEasy] and -1 into [S], with width 750
			' and single-precision data.
			Dim sAddColumn As String = "INSERT INTO [Columns] ([Class],[ProfileMode],[Period],[Field],[Description],[Column],[Memo],[Width],[DataType],[DataWidth],[" & _
			   msSymbolType & "],[" & msSymbolType & TIIf(bEasyView, "FLEasy", "FL") & "],[RequiredFL],[NirvSys]) VALUES('I','A','P','" & _
			   SQLFixup(sDatabaseField) & "','" & SQLFixup(sDescription) & "','" & SQLFixup(sColumnName) & "','" & _
			   SQLFixup(sSettings) & "',750," & VTDATA_TYPE.SINGLE & "," & LIMITBARSDAILYDEFAULT & ",-1," & nPosition & ",0,-1)"
			' An existing row keeps its position and visibility columns; only Description, Column,
			' Memo and DataWidth change, so nPosition and bEasyView have no effect on an update.
			Dim sUpdColumn As String = "UPDATE [Columns] SET [Description]='" & SQLFixup(sDescription) & _
				"',[Column]='" & SQLFixup(sColumnName) & "',[Memo]='" & SQLFixup(sSettings) & _
				"',[DataWidth]=" & LIMITBARSDAILYDEFAULT & " WHERE [Field]='" & SQLFixup(sDatabaseField) & "' AND [Class]='I'"

			If (bProfile) Then
				' FindFirst moves to the first row whose Field matches, and sets NoMatch when
				' there is none.
				Call oRS.FindFirst("[Field]='" & SQLFixup(sDatabaseField) & "'")
				If (oRS.NoMatch) Then
					goGlobals.gdbProfile.Execute(sAddColumn)
				Else
					goGlobals.gdbProfile.Execute(sUpdColumn)
				End If
			End If

			' The config database makes its own insert-or-update decision, so one call can insert
			' into one database and update the other.
			If (bGlobal) Then
				Call oRSGlobal.FindFirst("[Field]='" & SQLFixup(sDatabaseField) & "'")
				If (oRSGlobal.NoMatch) Then
					goGlobals.gdbConfig.Execute(sAddColumn)
				Else
					goGlobals.gdbConfig.Execute(sUpdColumn)
				End If

			End If
			' Recordsets are closed only on this success path; a logged failure returns the
			' default False.
			If oRS IsNot Nothing Then oRS.Close()
			If oRSGlobal IsNot Nothing Then oRSGlobal.Close()
			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function


	''' <summary>
	'''   Deletes the column from the database
	''' </summary>
	''' <version>  VT 6.2.03  </version>

	Public Function RemoveColumnFromConfigDatabase(ByVal sColumnName As String, ByVal bProfile As Boolean, _
													ByVal bGlobal As Boolean, ByVal bEasyView As Boolean) As Boolean Implements ZenveLor.IWorld.RemoveColumnFromConfigDatabase
		Const ksMODULE As String = gsMODULE & ":RemoveColumnFromConfigDatabase"

		Dim sErr As String = String.Empty

		Try

			' The delete-or-hide choice reads only one database, the profile database when
			' bProfile is set and otherwise the config database, and then applies to every
			' selected database.
			Dim oRS As Recordset, sSQL As String = "Select * from [Columns] WHERE [Column]='" & SQLFixup(sColumnName) & "'"

			If (bProfile) Then
				oRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
			Else
				oRS = goGlobals.gdbConfig.OpenRecordset(sSQL)
			End If

			' The comparison is case-insensitive, so i or e also match; a Null Class falls through
			' to the hide branch.
			If (Not IsDBNull(oRS("Class").Value())) AndAlso _
			   (StrComp((oRS("Class").Value()), "I", CompareMethod.Text) = 0 OrElse StrComp((oRS("Class").Value()), "E", CompareMethod.Text) = 0) Then
				sSQL = "DELETE FROM [Columns] WHERE [Column]='" & SQLFixup(sColumnName) & "'"

			Else

				' Other classes are kept and only hidden for the current symbol type by zeroing
				' the FL or FLEasy column that AddIndicatorColumnToConfigDatabase fills with the
				' position.
				sSQL = "UPDATE [Columns] SET [" & msSymbolType & TIIf(bEasyView, "FLEasy", "FL") & "] = 0 WHERE [Column]='" & SQLFixup(sColumnName) & "'"

			End If

			Call oRS.Close()

			' With neither flag set nothing changes, yet True is still returned.
			If bProfile Then
				goGlobals.gdbProfile.Execute(sSQL)
			End If

			If bGlobal Then
				goGlobals.gdbConfig.Execute(sSQL)
			End If
			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function

	''' <summary>
	'''   returns the list of indicator columns in the PROFILE db
	''' </summary>
	''' <version>    4.1    </version>

	Public Shared Function GetIndicatorColumnsVT(ByRef asFields() As String, ByRef asSettings() As String) As Integer
		Const ksMODULE As String = gsMODULE & ":GetIndicatorColumnsVT"

		Dim sErr As String = String.Empty

		Try
			' The shared cache is filled once; later calls reuse it without querying, so table
			' changes show up only after LoadIndicatorColumnsVT runs again.
			If masIndicatorColumns Is Nothing Then
				LoadIndicatorColumnsVT()
			End If

			' Clone gives the caller separate arrays, so editing them leaves the cache intact.
			asFields = masIndicatorColumns.Clone()
			asSettings = masIndicatorColumnsSettings.Clone()

			GetIndicatorColumnsVT = asFields.Length

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function

	' Just get the column names
	Friend Shared Function LoadIndicatorColumnsVT() As Integer
		' There is no handler here, so database errors propagate to the caller.
		Dim nColumns As Integer = 0

		' Resetting to empty arrays means a table with no indicator rows leaves empty arrays, not
		' Nothing, and GetIndicatorColumnsVT then does not reload.
		ReDim masIndicatorColumns(-1)
		ReDim masIndicatorColumnsSettings(-1)

		Dim sSQL As String = "SELECT * From [Columns] WHERE [Class]='I'"
		Dim oRS As Recordset = goGlobals.gdbProfile.OpenRecordset(sSQL)

		Do Until oRS.EOF

			' Capacity grows in chunks: ReDim to upper bound Length + 8 adds nine slots, so the
			' first row makes 9 slots and the tenth makes 18.
			If masIndicatorColumns.Length <= nColumns Then
				ReDim Preserve masIndicatorColumns(masIndicatorColumns.Length + 8)
				ReDim Preserve masIndicatorColumnsSettings(masIndicatorColumns.Length + 8)
			End If

			' Names come from ColName here, whereas GetIndicatorColumns reads Field.
			masIndicatorColumns(nColumns) = oRS("ColName").Value()
			masIndicatorColumnsSettings(nColumns) = oRS("Memo").Value()
			nColumns += 1
			oRS.MoveNext()
		Loop
		oRS.Close()

		' Trims the spare slots so that Length equals the count; for example, 3 rows leave 9 slots
		' and ReDim to upper bound 2 cuts them to 3. Zero rows skip the trim.
		If masIndicatorColumns.Length <> nColumns Then
			ReDim Preserve masIndicatorColumns(nColumns - 1)
			ReDim Preserve masIndicatorColumnsSettings(nColumns - 1)
		End If

		Return nColumns
	End Function


	''' <summary>
	'''   returns the list of indicator columns in the PROFILE db
	''' </summary>
	''' <version>  VT 7.0.3  </version>
	''' <remarks>
	'''   caller is reponsble to clear the width/height values
	''' </remarks>

	Public Function GetIndicatorColumns(ByRef asFields As String(), ByRef asSettings As String()) As Integer Implements ZenveLor.IWorld.GetIndicatorColumns
		Const ksMODULE As String = gsMODULE & ":GetIndicatorColumns"

		Dim sErr As String = String.Empty

		Try
			Dim nColumns As Integer = 0

			' The ByRef arrays are replaced, not appended to.
			ReDim asFields(-1), asSettings(-1)

			' Only indicator rows visible for the current symbol type qualify: FL or FLEasy must
			' be non-null and positive, so rows zeroed by RemoveColumnFromConfigDatabase drop out.
			Dim sSQL As String = "SELECT * From [Columns] WHERE [Class]='I' AND " & _
										  "(([" & msSymbolType & "FL] IS NOT NULL AND [" & msSymbolType & "FL] > 0) OR " & _
										     "([" & msSymbolType & "FLEasy] IS NOT NULL AND [" & msSymbolType & "FLEasy] > 0))"
			Dim oPRS As Recordset = Nothing

			If goProfile.GlobalScope Then
				oPRS = goGlobals.gdbConfig.OpenRecordset(sSQL)
			Else
				oPRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
			End If

			Do Until oPRS.EOF
				' Uses the same chunked growth and final trim as LoadIndicatorColumnsVT, with no
				' caching, so each call queries afresh.
				If asFields.Length <= nColumns Then
					ReDim Preserve asFields(asFields.Length + 8)
					ReDim Preserve asSettings(asFields.Length + 8)
				End If

				asFields(nColumns) = oPRS("Field").Value()
				asSettings(nColumns) = oPRS("Memo").Value()
				nColumns += 1
				oPRS.MoveNext()
			Loop
			oPRS.Close()

			If asFields.Length <> nColumns Then
				ReDim Preserve asFields(nColumns - 1)
				ReDim Preserve asSettings(nColumns - 1)
			End If

			GetIndicatorColumns = nColumns

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function


	''' <summary>
	'''   Returns the names of all the columns in the Config(s) DB
	''' </summary>
	''' <version>    3.1    </version>
	''' <remarks>
	'''   Essentially the same as GetColDefs except it includes all classes
	''' </remarks>

	Public Function GetAllConfigColumns(ByRef aoNames As SortedList) As Integer
		Const ksMODULE As String = gsMODULE & ":GetAllConfigColumns"

		Dim sErr As String = String.Empty

		Dim oRS As Recordset = Nothing

		Try
			Dim n As Integer = 0
			Dim nNumRows As Integer
			' There is no Class filter and only non-null is required, so rows hidden with 0 still
			' count here.
			Dim sSQL As String = "SELECT * From [Columns] WHERE [" & msSymbolType & "FL] IS NOT NULL OR [" & msSymbolType & _
					"FLEasy] IS NOT NULL"

			If goProfile.GlobalScope Then
				oRS = goGlobals.gdbConfig.OpenRecordset(sSQL)
			Else
				oRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
			End If

			' DAO counts only the rows visited so far, so moving to the last row makes RecordCount
			' cover the whole result; an empty set skips MoveLast.
			If Not oRS.EOF Then oRS.MoveLast(0)
			nNumRows = oRS.RecordCount

			If nNumRows > 0 Then
				If aoNames Is Nothing Then
					aoNames = New SortedList(nNumRows)
				Else
					' Setting Capacity below a list's existing Count throws, so a passed-in list
					' must not hold more entries than there are rows.
					aoNames.Capacity = nNumRows
				End If
			ElseIf aoNames Is Nothing Then
				aoNames = New SortedList()
			End If

			If nNumRows > 0 Then oRS.MoveFirst()

			Do Until oRS.EOF()
				' Keys run from 0, so the SortedList keeps table order, and a passed-in list that
				' already has those keys makes Add throw a duplicate-key error.
				aoNames.Add(n, CStr(oRS.Fields("Column").Value).ToUpper())
				n += 1
				oRS.MoveNext()
			Loop

			' Finally closes the recordset after both success and a logged failure.
			GetAllConfigColumns = nNumRows

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		Finally
			If oRS IsNot Nothing Then oRS.Close()
		End Try
	End Function


	''' <summary>
	'''   Returns the xml string suitable for verison 6.2 compliant indicator storage
	''' </summary>

	Public Shared Function BuildIndicatorColumnSettings(ByVal bStandardLibrary As Boolean, ByVal sProgId As String,
														ByVal sFormula As String, ByVal sBaseSymbol As String, ByVal nNumParameters As Integer,
														ByVal asParameterName() As String, ByVal anParameterType() As enuParamType,
														ByVal afParameterSingle() As Single, ByVal asParameterString() As String, ByVal bLower As Boolean) As String

		Const ksMODULE As String = gsMODULE & ":BuildIndicatorColumnSettings"

		Dim sErr As String = String.Empty

		Try

			Dim ostrm As New IO.MemoryStream
			Dim xmlOmniScript As New Xml.XmlTextWriter(ostrm, System.Text.Encoding.UTF8)
			With xmlOmniScript

				' No XML declaration is written, and the booleans go out as True or False, which
				' Boolean.Parse in ReadIndicatorColumnSettings accepts.
				.WriteStartElement("Settings")
				.WriteAttributeString("progid", sProgId)
				.WriteAttributeString("stdlib", bStandardLibrary.ToString())
				.WriteAttributeString("formula", sFormula)
				.WriteAttributeString("baseSymbol", sBaseSymbol)
				.WriteAttributeString("lower", bLower.ToString)

				AddIndicatorParameters(xmlOmniScript, nNumParameters, asParameterName, anParameterType, afParameterSingle, asParameterString)

				.WriteEndElement()
			End With

			' Flush moves the buffered output into the stream and Seek rewinds it; without both,
			' ReadToEnd returns empty or partial text.
			xmlOmniScript.Flush()

			Dim istrm As New IO.StreamReader(ostrm)
			ostrm.Seek(0, SeekOrigin.Begin)
			Dim sSettings As String = istrm.ReadToEnd
			xmlOmniScript.Close()
			istrm.Dispose()
			Return sSettings

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function

	''' <summary>
	'''   Reads the xml string suitable for verison 6.2 compliant indicator storage
	''' </summary>

	Public Shared Function ReadIndicatorColumnSettings(ByVal sSettings As String, ByRef bStandardLibrary As Boolean,
														ByRef sProgId As String, ByRef sFormula As String, ByRef sBaseSymbol As String,
														ByRef nNumParameters As Integer, ByRef asParameterName() As String, ByRef anParameterType() As enuParamType,
														ByRef afParameterSingle() As Single, ByRef asParameterString() As String, ByRef bLower As Boolean) As Boolean

		Const ksMODULE As String = gsMODULE & ":ReadIndicatorColumnSettings"

		Dim sErr As String = String.Empty

		Try
			Dim xmlOmniScript As New Xml.XmlDocument()
			Dim nIndex As Integer
			Dim nodes As XmlNodeList
			' Nothing or empty returns False before parsing, leaving every ByRef output untouched.
			If sSettings Is Nothing OrElse sSettings.Length = 0 Then
				Return False
			End If

			xmlOmniScript.LoadXml(sSettings)
			If xmlOmniScript.InnerXml.Length <= 0 Then
				Return False
			End If
			Dim xnRoot As XmlNode = xmlOmniScript.SelectSingleNode("/Settings")

			' progid is required: indexing an empty node list throws, which ends in the handler.
			sProgId = xnRoot.SelectNodes("@progid")(0).Value
			bStandardLibrary = Boolean.Parse(GetXMLValue(xnRoot, "@stdlib"))
			sFormula = GetXMLValue(xnRoot, "@formula")
			sBaseSymbol = GetXMLValue(xnRoot, "@baseSymbol")
			' lower is optional; when its value is empty, bLower keeps the caller's value.
			If GetXMLValue(xnRoot, "@lower").ToString.Length > 0 Then
				bLower = Boolean.Parse(GetXMLValue(xnRoot, "@lower"))
			End If

			' The path is absolute, so it is evaluated from the document root rather than from
			' xnRoot.
			nodes = xnRoot.SelectNodes("/Settings/Parameters/Parameter")
			nNumParameters = nodes.Count
			' With no parameters, ReDim to upper bound -1 yields empty arrays.
			ReDim asParameterName(nNumParameters - 1)
			ReDim anParameterType(nNumParameters - 1)
			ReDim afParameterSingle(nNumParameters - 1)
			ReDim asParameterString(nNumParameters - 1)

			For nIndex = 0 To nodes.Count - 1
				asParameterName(nIndex) = GetXMLValue(nodes(nIndex), "@name")
				' Each parameter fills only the array for its type, so the other array's slot
				' stays Nothing or 0; Single.Parse uses the current culture, as ToString did when
				' writing.
				anParameterType(nIndex) = CInt(GetXMLValue(nodes(nIndex), "@type"))
				If anParameterType(nIndex) = enuParamType.enuParamTypeString Then
					asParameterString(nIndex) = GetXMLValue(nodes(nIndex), "@value")
				Else
					afParameterSingle(nIndex) = Single.Parse(GetXMLValue(nodes(nIndex), "@value"))
				End If
			Next nIndex

			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function

	''' <summary>
	'''	  Initialized a CIndicator class with parameters.
	''' </summary>
	''' <remark>
	'''   Passes values by moving from the arrays to the PaInstance object.
	''' </remark>

	Public Shared Function CreateIndicatorObject(ByVal oIndicator As CIndicatorBase, ByVal nNumParameters As Integer, ByVal anParameterType() As enuParamType, ByVal afParameterSingle() As Single, ByVal asParameterString() As String) As CIndicatorBase
		Const ksMODULE As String = gsMODULE & ":CreateIndicatorObject"

		Dim sErr As String = String.Empty

		Try
			If oIndicator Is Nothing Then

				Return Nothing

			Else

				Dim nPIndex As Integer
				' The count comes from the indicator's own NumParameters rather than
				' nNumParameters, so each array needs at least that many entries.
				For nPIndex = 0 To oIndicator.NumParameters - 1
					If anParameterType(nPIndex) = enuParamType.enuParamTypeString Then
						oIndicator.ParameterValueString(nPIndex) = asParameterString(nPIndex)
					Else
						oIndicator.ParameterValue(nPIndex) = afParameterSingle(nPIndex)
					End If
				Next nPIndex
				' The same instance is returned; Nothing in gives Nothing out.
				Return oIndicator
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function

	Private Shared Sub AddIndicatorParameters(ByRef xmlOmniScript As XmlTextWriter, ByVal nNumParameters As Integer, ByVal asParameterName() As String, ByVal anParameterType() As enuParamType,
											ByVal afParameterSingle() As Single, ByVal asParameterString() As String)

		Const ksMODULE As String = gsMODULE & ":AddIndicatorParameters"

		Dim nPIndex As Integer
		With xmlOmniScript
			.WriteStartElement("Parameters")
			' Zero parameters produce an empty Parameters element; type holds the enum's integer
			' value, which the reader converts back with CInt.
			For nPIndex = 0 To nNumParameters - 1
				.WriteStartElement("Parameter")
				.WriteAttributeString("name", asParameterName(nPIndex))
				.WriteAttributeString("type", CInt(anParameterType(nPIndex)).ToString())
				If anParameterType(nPIndex) = enuParamType.enuParamTypeString Then
					.WriteAttributeString("value", asParameterString(nPIndex))
				Else
					' Single.ToString follows the current culture, so reading back expects the
					' same culture.
					.WriteAttributeString("value", afParameterSingle(nPIndex).ToString())
				End If

				.WriteEndElement()
			Next nPIndex

			.WriteEndElement()
		End With
	End Sub

	''' <summary>
	''' Get indicators names defined in config
	''' </summary>
	Public Function GetIndicatorNamesFromConfig(ByRef aoColIndicatorNames As SortedList) As Integer

		Const ksMODULE As String = gsMODULE & ":GetIndicatorNamesFromConfig"

		Dim sErr As String = String.Empty

		Try

			Dim nNumCols As Integer = 0


			' An existing list is appended to, not cleared, and its keys start at 0, so a list
			' that already holds key 0 makes Add throw.
			If aoColIndicatorNames Is Nothing Then aoColIndicatorNames = New SortedList

			' Uses the same visibility filter as GetIndicatorColumns, but returns the upper-cased
			' Column text rather than Field.
			Dim sSQL As String = "SELECT * From [Columns] WHERE [Class]='I' AND " & _
										  "(([" & msSymbolType & "FL] IS NOT NULL AND [" & msSymbolType & "FL] > 0) OR " & _
										   "([" & msSymbolType & "FLEasy] IS NOT NULL AND [" & msSymbolType & "FLEasy] > 0))"
			Dim oPRS As DAO.Recordset

			If goProfile.GlobalScope Then
				oPRS = goGlobals.gdbConfig.OpenRecordset(sSQL)
			Else
				oPRS = goGlobals.gdbProfile.OpenRecordset(sSQL)
			End If

			Do While Not oPRS.EOF

				aoColIndicatorNames.Add(nNumCols, CStr(oPRS.Fields("Column").Value).ToUpper)
				nNumCols += 1
				oPRS.MoveNext()
			Loop

			oPRS.Close()

			' A logged failure returns 0 and may leave the list partly filled.
			Return nNumCols
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try

	End Function

	''' <summary>
	'''   Returns TRUE if the global symbols list can be edited
	''' </summary>
	''' <remarks>  VT 7.0.0  </remarks>

	Public Function IsSymbolsListEditable() As Boolean Implements ZenveLor.IWorld.IsSymbolsListEditable
		Const ksMODULE As String = gsMODULE & ":IsSymbolsListEditable"

		Dim sErr As String = String.Empty

		Try
			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
		End Try
	End Function

End Class
