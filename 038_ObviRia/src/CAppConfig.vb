Imports System.Collections.Specialized
Imports System.Configuration
Imports ZenveLor

''' <summary>
''' Implements a simple extension to the work done by Microsoft in the reading of the .NET configuration
''' data. This should be used to muster multiple values or to return defaults in cases when reading personality
''' data. It's even better if DATA IS RE-BOXED during read. Just make sure and CACHE!
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CAppConfig
	''' <summary>
	''' Returns a single value.
	''' </summary>
	''' <param name="sSection">Section tht we want</param>
	''' <param name="sItem">the valu we want</param>
	''' <param name="sDefValue">What if not there</param>
	Public Shared Function GetString(ByVal sSection As String, ByVal sItem As String, ByVal sDefValue As String) As String

		Dim sNativeInfo As String = String.Empty

		Try

			' A section that exists but is built by a handler returning another type, such as a
			' Hashtable, fails this cast. The exception path then logs it and returns
			' sDefValue.
			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return sDefValue
			End If

			'//Maybe we got it
			Dim szRtn$ = nvData(sItem)
			' Only a missing key gets the default. A key present with an empty value returns an
			' empty string.
			If szRtn Is Nothing Then
				Return sDefValue
			Else
				Return szRtn
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
			' The Catch runs only when FilterNativeException returns True; otherwise the exception
			' propagates. After logging, the function returns
			' sDefValue.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
			Return sDefValue
		End Try

	End Function

	''' <summary>
	''' Returns a single value.
	''' </summary>
	''' <param name="sSection">Section tht we want</param>
	''' <param name="sItem">the valu we want</param>
	''' <param name="nDefValue">What if not there</param>
	Public Shared Function GetInt(ByVal sSection As String, ByVal sItem As String, ByVal nDefValue As Integer) As Integer

		Dim sStackInfo As String = String.Empty

		Try

			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return nDefValue
			End If

			'//Maybe we got it
			Dim szRtn$ = nvData(sItem)
			If szRtn Is Nothing Then
				Return nDefValue
			Else
				' VB conversion rules apply here: "2.5" gives 2, and "abc" or "" throws. A caught
				' failure returns nDefValue.
				Return CType(szRtn, Integer)
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
			Return nDefValue
		End Try

	End Function

	''' <summary>
	''' Returns a single value.
	''' </summary>
	''' <param name="sSection">Section tht we want</param>
	''' <param name="sItem">the valu we want</param>
	''' <param name="fDefValue">What if not there</param>
	Public Shared Function GetSingle(ByVal sSection As String, ByVal sItem As String, ByVal fDefValue As Single) As Single

		Dim sStackInfo As String = String.Empty

		Try

			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return fDefValue
			End If

			'//Maybe we got it
			Dim szRtn$ = nvData(sItem)
			If szRtn Is Nothing Then
				Return fDefValue
			Else
				' Single.Parse uses the invariant culture, so the decimal separator is a dot
				' on every machine. A caught failure returns fDefValue.
				Return Single.Parse(szRtn, System.Globalization.CultureInfo.InvariantCulture)
			End If

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
			Return fDefValue
		End Try

	End Function

	''' <summary>
	''' Returns a single value.
	''' </summary>
	''' <param name="sSection">Section tht we want</param>
	''' <param name="sItem">the valu we want</param>
	''' <param name="bDefValue">What if not there</param>
	Public Shared Function GetBoolean(ByVal sSection As String, ByVal sItem As String, ByVal bDefValue As Boolean) As Boolean

		Dim sStackInfo As String = String.Empty

		Try

			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return bDefValue
			End If

			'//Maybe we got it
			Dim szRtn$ = nvData(sItem)
			If szRtn Is Nothing Then
				Return bDefValue
			Else
				' VB string-to-Boolean accepts "True" or "False" in any case, and numeric text,
				' where any non-zero number is True. A caught failure returns
				' bDefValue.
				Return CType(szRtn, Boolean)
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
			Return bDefValue
		End Try

	End Function

	''' <summary>
	''' Reads the indexed values of an item and returns them as array
	''' </summary>
	''' <param name="sSection">The section we are after</param>
	''' <param name="sItemMask">The base item name.. we append 1...n to this ki to get the whole list</param>
	Public Shared Function GetStringArray(ByVal sSection As String, ByVal sItemMask As String) As String()

		Dim sStackInfo As String = String.Empty

		Try

			' sBuf(8) holds 9 slots, indexes 0 to 8.
			Dim sBuf(8) As String, nValue As Integer

			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return Nothing
			End If

			'//Loop through caching items until we run out
			nValue = 0
			' Keys are read as sItemMask1, sItemMask2 and so on. The list stops at the first
			' missing number, so with Item1, Item2 and Item4 only two entries come back.
			Do
				'//Maybe we got it
				Dim szRtn$ = nvData(sItemMask & (nValue + 1).ToString)
				If szRtn Is Nothing Then
					Exit Do
				End If

				'//need to extend the buffers
				If nValue >= sBuf.Length Then
					' On the tenth entry (nValue = 9) the upper bound becomes 17. Each growth adds
					' room for 9 more entries.
					ReDim Preserve sBuf(nValue + 8)
				End If

				'//Add data to array
				sBuf(nValue) = szRtn

				'//Next entry
				nValue = nValue + 1

			Loop

			'//ok, sBuf() contains the parts... merge
			ReDim Preserve sBuf(nValue - 1)
			' When no numbered entry exists, nValue is 0 and the trim above leaves an empty array.
			' A missing section returns Nothing instead.
			Return sBuf

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Specialized function that reads an indexed value. This is good for config data that is multiline
	''' but must be "merged" for use.
	''' </summary>
	Public Shared Function GetIntArray(ByVal sSection As String, ByVal sItemMask As String) As Integer()

		Dim sStackInfo As String = String.Empty

		Try

			Dim sBuf(8) As Integer, nValue As Integer

			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return Nothing
			End If

			'//Loop through caching items until we run out
			nValue = 0
			Do
				'//Maybe we got it
				Dim szRtn$ = nvData(sItemMask & (nValue + 1).ToString)
				If szRtn Is Nothing Then
					Exit Do
				End If

				'//need to extend the buffers
				If nValue >= sBuf.Length Then
					' Same growth rule as GetStringArray. Any entry that fails integer conversion
					' sends the whole call to the exception path, and partial results are dropped.
					ReDim Preserve sBuf(nValue + 8)
				End If

				'//Add data to array
				sBuf(nValue) = CType(szRtn, Integer)

				'//Next entry
				nValue = nValue + 1

			Loop

			'//ok, sBuf() contains the parts... merge
			ReDim Preserve sBuf(nValue - 1)
			Return sBuf

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Specialized function that reads an indexed value. This is good for config data that is multiline
	''' but must be "merged" for use.
	''' </summary>
	Public Shared Function GetByteArray(ByVal sSection As String, ByVal sItemMask As String) As Byte()

		Dim sStackInfo As String = String.Empty

		Try

			Dim sRtnVal() As Byte
			Dim nBuf() As Integer
			Dim nCnt As Integer

			'//Get array of integers from this source
			sRtnVal = Nothing
			nBuf = GetIntArray(sSection, sItemMask)
			' An empty list from GetIntArray also gives Nothing here, unlike GetIntArray itself,
			' which returns an empty array.
			If nBuf IsNot Nothing AndAlso nBuf.Length > 0 Then
				ReDim sRtnVal(nBuf.Length - 1)

				'//simple conversion loop
				For nCnt = 0 To nBuf.Length - 1
					' Under default overflow checking, a value outside 0 to 255 throws. The whole
					' call then returns Nothing after logging.
					sRtnVal(nCnt) = CType(nBuf(nCnt), Byte)
				Next

			End If

			'//Ok, return what we got
			Return sRtnVal

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Specialized function that reads an indexed value. This is good for config data that is multiline
	''' but must be "merged" for use.
	''' </summary>
	Public Shared Function GetShortArray(ByVal sSection As String, ByVal sItemMask As String) As Short()

		Dim sStackInfo As String = String.Empty

		Try

			Dim sRtnVal() As Short
			Dim nBuf() As Integer
			Dim nCnt As Integer

			'//Get array of integers from this source
			sRtnVal = Nothing
			nBuf = GetIntArray(sSection, sItemMask)
			If nBuf IsNot Nothing AndAlso nBuf.Length > 0 Then
				ReDim sRtnVal(nBuf.Length - 1)

				'//simple conversion loop
				For nCnt = 0 To nBuf.Length - 1
					' Values outside -32768 to 32767 fail the same way as in GetByteArray.
					sRtnVal(nCnt) = CType(nBuf(nCnt), Short)
				Next

			End If

			'//Ok, return what we got
			Return sRtnVal

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Specialized function that reads an indexed value. This is good for config data that is multiline
	''' but must be "merged" for use.
	''' </summary>
	Public Shared Function GetSingleArray(ByVal sSection As String, ByVal sItemMask As String) As Single()

		Dim sStackInfo As String = String.Empty

		Try

			Dim sBuf(8) As Single, nValue As Integer

			Dim nvData As NameValueCollection = CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)

			'//Test
			If nvData Is Nothing Then
				Return Nothing
			End If

			'//Loop through caching items until we run out
			nValue = 0
			Do
				'//Maybe we got it
				Dim szRtn$ = nvData(sItemMask & (nValue + 1).ToString)
				If szRtn Is Nothing Then
					Exit Do
				End If

				'//need to extend the buffers
				If nValue >= sBuf.Length Then
					ReDim Preserve sBuf(nValue + 8)
				End If

				'//Add data to array
				sBuf(nValue) = Single.Parse(szRtn, System.Globalization.CultureInfo.InvariantCulture)

				'//Next entry
				nValue = nValue + 1

			Loop

			'//ok, sBuf() contains the parts... merge
			ReDim Preserve sBuf(nValue - 1)
			Return sBuf

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Returns a string mapping (Key->Value pair)
	''' </summary>
	''' <param name="sSection">reference in web.config or app.config </param>
	Public Shared Function GetCollection(ByVal sSection As String) As NameValueCollection

		Dim sStackInfo As String = String.Empty

		Try

			' The type test comes first, so a section of another type yields Nothing rather than a
			' cast exception. GetConfig is called a second time for the result.
			If Not (TypeOf ConfigurationSettings.GetConfig(sSection) Is NameValueCollection) Then
				Return Nothing
			Else
				Return CType(ConfigurationSettings.GetConfig(sSection), NameValueCollection)
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Go through the processing step necessary to extract a string mapping (Key->Value pair) into a sorted list object
	''' for quick access
	''' </summary>
	''' <param name="sSection">Retrieve data from section of app.config or web.config file... returns a sorted list of name vaue pairs</param>
	Public Shared Function GetSortedList(ByVal sSection As String) As SortedList

		Dim sStackInfo As String = String.Empty

		Try

			Dim nCnt As Integer, col As NameValueCollection, ht As System.Collections.Hashtable, sl As SortedList
			Dim szKey As String

			'//start with nothing
			sl = Nothing

			'//get the collection
			col = GetCollection(sSection)
			' Both lookups run up front, but the NameValueCollection wins whenever both could
			' match. The Hashtable is used only when the first is Nothing.
			ht = GetHashtable(sSection)

			'//look for nothing
			If col IsNot Nothing Then

				'//Allocate space and init name collection as a sequenced list
				sl = New SortedList(col.Count)
				For nCnt = 0 To col.Count - 1
					' For a key listed more than once, col(nCnt) returns the values joined by
					' commas. A Nothing key makes SortedList.Add throw.
					sl.Add(col.GetKey(nCnt), col(nCnt))
				Next nCnt

			ElseIf ht IsNot Nothing Then

				'//Allocate space and init name collection as a sequenced list
				sl = New SortedList(ht.Count)

				'//Map each key
				For Each szKey In ht.Keys
					' Each key is cast to String by the loop variable, so a non-string key throws.
					' The SortedList orders keys with the default comparer.
					sl.Add(szKey, ht.Item(szKey))
				Next szKey

			End If

			'//trash any collections.. the work is done
			col = Nothing
			ht = Nothing

			'//Return what we computed
			Return sl

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

	''' <summary>
	''' Retrieve Hashtable object directly
	''' </summary>
	''' <param name="sSection">Rerieve data from section of app.config web.config file</param>
	Public Shared Function GetHashtable(ByVal sSection As String) As System.Collections.Hashtable

		Dim sStackInfo As String = String.Empty

		Try

			' A section of another type returns Nothing here, so GetSortedList can try this after
			' GetCollection without an exception.
			If Not (TypeOf ConfigurationSettings.GetConfig(sSection) Is System.Collections.Hashtable) Then
				Return Nothing
			Else
				Return CType(ConfigurationSettings.GetConfig(sSection), System.Collections.Hashtable)
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sStackInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackInfo, False)
		End Try

	End Function

End Class
