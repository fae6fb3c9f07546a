' Shared helpers for market-data storage: they convert between symbol types, list names, folder
' paths, display names, file types and default price types, and they read and write short
' length-prefixed strings through BinaryReader/BinaryWriter. They also reshape bar data between
' TypeBar arrays and parallel column arrays, binary-search bar dates, and merge history from two
' CFileDatabase sources. The module keeps no mutable state, only constants, enums and delegate
' types. Every routine wraps its body in the same Try whose Catch runs only when
' FilterNativeException accepts the exception; it then logs through LogError, and a function
' returns its type's default value.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

Public Module modPrilaVikStorage

	''' <summary>
	''' File-format version markers: some are Short numbers and others are year-style strings, so a
	''' comparison must use the matching type.
	''' </summary>
	Public Const QUOTES_FILE_VERSION As Short = 2
	Public Const CORR_FILE_VERSION As Short = 3
	Public Const SPLITS_FILE_VERSION As Short = 2
	Public Const CA_FILE_VERSION As String = "2005.1"
	Public Const FUN_FILE_VERSION As String = "2005.1"
	Public Const GENERIC_FILE_VERSION As String = "2010.1"
	Public Const HIST_FILE_VERSION As Short = 2

	''' <summary>
	''' Custom .NET format string with zero-padded month first, then day, then a four-digit year;
	''' the slashes are literal in the pattern.
	''' </summary>
	Public Const DATE_FORMAT As String = "MM/dd/yyyy"

	' Invalidate date
	Public Const INVALID_DATE As Date = #1/1/1900#
	''' <summary>
	''' MIN_DATE holds the same value as INVALID_DATE, so a date compared against either one matches
	''' both.
	''' </summary>
	Public Const MIN_DATE As Date = #1/1/1900#

	' **************************************************************************
	' SymbolTypeToList
	'
	' 1. The list name is based on the file type (which is what the symbol
	'	 references
	' **************************************************************************
	Public Function SymbolTypeToList(nType As enuSymbolType) As String
		Dim sErrDesc As String = String.Empty

		Try
			' Names the list that holds a symbol's data. Several types share one list: index,
			' group and custom basket all go to "Stocks", and commodity goes to "Futures".
			Select Case nType

				Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeGroup, enuSymbolType.enuSymbolTypeGroup, _
					enuSymbolType.enuCustomBasket

					Return "Stocks"

				Case enuSymbolType.enuSymbolTypeFund
					Return "Funds"

				Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeCommodity
					Return "Futures"
				Case enuSymbolType.enuSymbolTypeForex
					Return "FOREX"
				Case enuSymbolType.enuSymbolTypeOption
					Return "Options"
				Case enuSymbolType.enuSymbolTypeOptionableEquity
					Return "Optionables"
				Case enuSymbolType.enuSymbolTypeOptionableEquityV2
					Return "OptionablesV2"

				Case Else
					Throw New Exception("Invalid symbol type.")

			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			' Reached only when FilterNativeException accepts the exception, and sErrDesc holds
			' whatever the filter left for the log. Execution then leaves the Try and the function
			' returns Nothing, so the "Invalid symbol type." throw reaches the caller only when
			' the filter declines it.
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolTypeToListEx
	'
	' 1. The list name is based on the stock list
	' **************************************************************************
	Public Function SymbolTypeToListEx(nType As enuSymbolType) As String
		Dim sErrDesc As String = String.Empty

		Try
			' Unlike SymbolTypeToList, each stock-like type gets its own list name here. For
			' example, an index gives "Indexes" and a custom basket gives "CustomGroups".
			' enuSymbolTypeCommodity has no case and falls to the throw.
			Select Case nType

				Case enuSymbolType.enuSymbolTypeStock
					Return "Stocks"

				Case enuSymbolType.enuSymbolTypeIndex
					Return "Indexes"

				Case enuSymbolType.enuSymbolTypeFund
					Return "Funds"

				Case enuSymbolType.enuSymbolTypeFuture
					Return "Futures"

				Case enuSymbolType.enuSymbolTypeGroup
					Return "Groups"

				Case enuSymbolType.enuCustomBasket
					Return "CustomGroups"

				Case enuSymbolType.enuSymbolTypeForex
					Return "FOREX"
				Case enuSymbolType.enuSymbolTypeOption
					Return "Options"
				Case enuSymbolType.enuSymbolTypeOptionableEquity
					Return "Optionables"
				Case enuSymbolType.enuSymbolTypeOptionableEquityV2
					Return "OptionablesV2"

				Case Else
					Throw New Exception("Invalid symbol type.")

			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolListToType
	'
	' 1. The list name is based on the file type (which is what the symbol
	'	 references
	' **************************************************************************
	Public Function SymbolListToType(sList As String) As enuSymbolType
		Dim sErrDesc As String = String.Empty

		Try
			' The match is case-insensitive through ToUpper. INDEXES and GROUPS both collapse to
			' the stock type, so SymbolTypeToListEx(index) = "Indexes" comes back as
			' enuSymbolTypeStock. Names such as "CustomGroups" or "Commodities" hit the throw.
			Select Case sList.ToUpper

				Case "STOCKS", "INDEXES", "GROUPS"
					Return enuSymbolType.enuSymbolTypeStock

				Case "FUNDS"
					Return enuSymbolType.enuSymbolTypeFund

				Case "FUTURES"
					Return enuSymbolType.enuSymbolTypeFuture

				Case "OPTIONS"
					Return enuSymbolType.enuSymbolTypeOption

				Case "OPTIONABLES"
					Return enuSymbolType.enuSymbolTypeOptionableEquity

				Case "OPTIONABLESV2"
					Return enuSymbolType.enuSymbolTypeOptionableEquityV2

				Case "FOREX"
					Return enuSymbolType.enuSymbolTypeForex

				Case Else
					Throw New Exception("Invalid symbol type.")

			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolListToTypeEx
	'
	' 1. The list name is based on the stock list
	' **************************************************************************
	Public Function SymbolListToTypeEx(sList As String) As enuSymbolType
		Dim sErrDesc As String = String.Empty

		Try
			' Accepts more aliases than SymbolListToType, including backslash folder forms.
			' SymbolTypeToPath(option) gives "Options\Contracts", which upper-cases to
			' "OPTIONS\CONTRACTS" and maps back to enuSymbolTypeOption.
			Select Case sList.ToUpper
				Case "STOCKS", "ETFS"
					Return enuSymbolType.enuSymbolTypeStock

				Case "INDEXES"
					Return enuSymbolType.enuSymbolTypeIndex

				Case "FUNDS A-L", "FUNDS M-Z"
					Return enuSymbolType.enuSymbolTypeFund

				Case "FUTURES", "CONTRACTS", "CONTINUOUS CONTRACTS"
					Return enuSymbolType.enuSymbolTypeFuture

				Case "OPTIONS", "OPTIONS\CONTRACTS"
					Return enuSymbolType.enuSymbolTypeOption

				Case "OPTIONABLES", "OPTIONS\OPTIONABLES"
					Return enuSymbolType.enuSymbolTypeOptionableEquity

				Case "OPTIONABLESV2", "OPTIONS\OPTIONABLESV2"
					Return enuSymbolType.enuSymbolTypeOptionableEquityV2

				Case "COMMODITIES"
					Return enuSymbolType.enuSymbolTypeCommodity

				Case "GROUPS", "SECTORS"
					Return enuSymbolType.enuSymbolTypeGroup

				Case "CUSTOMGROUPS"
					Return enuSymbolType.enuCustomBasket

				Case "FOREX"
					Return enuSymbolType.enuSymbolTypeForex

				Case Else
					' Only reached after every explicit case has failed, so "CUSTOMGROUPS" still
					' maps to the custom basket. Any other name containing "group" in any case,
					' such as "My Groups", becomes enuSymbolTypeGroup.
					If InStr(sList, "GROUP", CompareMethod.Text) > 0 Then
						Return enuSymbolType.enuSymbolTypeGroup
					End If
					Throw New Exception("Invalid symbol type.")

			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' Utility function that converts a symbol type into a file root path
	Public Function SymbolTypeToRootPath(nType As enuSymbolType) As String
		Dim sErrDesc As String = String.Empty

		Try
			' Chooses the top-level folder only. The three option-related types share "Options",
			' and SymbolTypeToPath adds the subfolder that separates them.
			Select Case nType
				Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeGroup, enuSymbolType.enuSymbolTypeGroup, _
					enuSymbolType.enuCustomBasket
					Return "Stocks"

				Case enuSymbolType.enuSymbolTypeFund
					Return "Funds"

				Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeCommodity
					Return "Futures"

				Case enuSymbolType.enuSymbolTypeForex
					Return "FOREX"

				Case enuSymbolType.enuSymbolTypeOption, enuSymbolType.enuSymbolTypeOptionableEquity, enuSymbolType.enuSymbolTypeOptionableEquityV2
					Return "Options"

				Case Else
					Throw New Exception("Invalid symbol type.")

			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolTypeToPath
	'
	' Purpose: returns the symbol type as a path specifier.
	' **************************************************************************
	Public Function SymbolTypeToPath(nType As enuSymbolType) As String
		Dim sErrDesc As String = String.Empty
		Dim sRootPath As String
		Dim sPath As String

		Try

			' An unsupported type throws inside SymbolTypeToRootPath, and the root path's own
			' filtered Catch handles it there.
			sRootPath = SymbolTypeToRootPath(nType)

			sPath = sRootPath

			' Only option-related types get a subfolder. For example, enuSymbolTypeOption gives
			' "Options" & "\Contracts" = "Options\Contracts", and V2 optionables give
			' "Options\OptionablesV2". Every other type returns the bare root.
			If nType = enuSymbolType.enuSymbolTypeOptionableEquity Then
				sPath = sPath & "\Optionables"
			ElseIf nType = enuSymbolType.enuSymbolTypeOptionableEquityV2 Then
				sPath = sPath & "\OptionablesV2"
			ElseIf nType = enuSymbolType.enuSymbolTypeOption Then
				sPath = sPath & "\Contracts"
			End If

			Return sPath

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolTypeDisplayName
	'
	' Purpose: returns the display name (the one that users see) for symbol type.
	' **************************************************************************
	Public Function SymbolTypeDisplayName(nType As enuSymbolType) As String
		Dim sErrDesc As String = String.Empty
		Try
			' These strings are shown to users and differ from the list names for the optionable
			' types, so they cannot be fed back into SymbolListToType.
			Select Case nType
				Case enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeGroup, enuSymbolType.enuSymbolTypeGroup, _
					enuSymbolType.enuCustomBasket

					Return "Stocks"

				Case enuSymbolType.enuSymbolTypeFund
					Return "Funds"

				Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeCommodity
					Return "Futures"

				Case enuSymbolType.enuSymbolTypeForex
					Return "FOREX"

				Case enuSymbolType.enuSymbolTypeOption
					Return "Options"
				Case enuSymbolType.enuSymbolTypeOptionableEquity
					Return "Options Modeling Data"
				Case enuSymbolType.enuSymbolTypeOptionableEquityV2
					Return "Options 2 Modeling Data "

				Case Else
					Throw New Exception("Invalid symbol type.")
			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolTypeToFileType
	'
	' Purpose: given a symbol type, the function returns the file type that is
	'		used to store the symbol's data
	' **************************************************************************
	Public Function SymbolTypeToFileType(nType As enuSymbolType) As enuSymbolType
		Dim sErrDesc As String = String.Empty

		Try

			' Only index and group are folded into stock storage; every other value is returned
			' unchanged. Unlike SymbolTypeToRootPath, this keeps custom baskets and commodities as
			' their own types, and it never throws for an unknown value.
			Select Case nType

				Case enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeGroup
					SymbolTypeToFileType = enuSymbolType.enuSymbolTypeStock

				Case Else
					SymbolTypeToFileType = nType

			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	Public Function FileTypeToString(nFileType As modPrilaVikStorage.enuFileType) As String
		Dim sErrDesc As String = String.Empty

		Try

			' Names for enuFileType values. enuDatabaseUpdate, enuSubscriptions and
			' enuGenericUpdate have no case here and raise the ApplicationException, whose message
			' includes the numeric value.
			Select Case nFileType
				Case enuFileType.enuQuote
					Return "Quotes"

				Case enuFileType.enuCorrections
					Return "Corrections"

				Case enuFileType.enuCacheCorrections
					Return "Cache Corrections"

				Case enuFileType.enuGroupTrader
					Return "Group Trader"

				Case enuFileType.enuSplits
					Return "Splits"

				Case enuFileType.enuDividends
					Return "Dividends"

				Case enuFileType.enuSymbolInfo
					Return "Symbol Updates"

				Case enuFileType.enuSymbolInfoV2
					Return "Symbol Updates (V2)"

				Case enuFileType.enuFundamental
					Return "Fundamentals"

				Case enuFileType.enuFunCriteria
					Return "Fundamental Criteria"

				Case enuFileType.enuFunIndustryGroup
					Return "Fundamental IndustryGroup"

				Case enuFileType.enuFunFolders
					Return "Fundamental Folders"

				Case enuFileType.enuFunLists
					Return "Fundamental Lists"

				Case enuFileType.enuHistory
					Return "History"

				Case enuFileType.enuFundamentalsHistory
					Return "Fundamentals History"

				Case enuFileType.enuSQLCommands
					Return "SQL Commands"

				Case enuFileType.enuFileCommands
					Return "File Commands"

				Case Else
					Throw New ApplicationException("Invalid file type: " & CInt(nFileType))

			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	Public Function StringToFileType(sFileType As String) As enuFileType
		Dim sErrDesc As String = String.Empty

		Try

			' Case-insensitive reverse of FileTypeToString; unmatched text is echoed in the
			' exception message. A Nothing argument fails at ToUpper and goes through the same
			' filtered Catch.
			Select Case sFileType.ToUpper
				Case "QUOTES"
					Return enuFileType.enuQuote

				Case "CORRECTIONS"
					Return enuFileType.enuCorrections

				Case "CACHE CORRECTIONS"
					Return enuFileType.enuCacheCorrections

				Case "GROUP TRADER"
					Return enuFileType.enuGroupTrader

				Case "SPLITS"
					Return enuFileType.enuSplits

				Case "DIVIDENDS"
					Return enuFileType.enuDividends

				Case "FUNDAMENTALS"
					Return enuFileType.enuFundamental

				Case "FUNDAMENTAL CRITERIA"
					Return enuFileType.enuFunCriteria

				Case "FUNDAMENTAL INDUSTRYGROUP"
					Return enuFileType.enuFunIndustryGroup

				Case "FUNDAMENTAL FOLDERS"
					Return enuFileType.enuFunFolders

				Case "FUNDAMENTAL LISTS"
					Return enuFileType.enuFunLists

				Case "SYMBOL UPDATES"
					Return enuFileType.enuSymbolInfo

				Case "SYMBOL UPDATES V2"
					Return enuFileType.enuSymbolInfoV2

				Case "HISTORY"
					Return enuFileType.enuHistory

				Case "FUNDAMENTALS HISTORY"
					Return enuFileType.enuFundamentalsHistory

				Case "SQL COMMANDS"
					Return enuFileType.enuSQLCommands

				Case "FILE COMMANDS"
					Return enuFileType.enuFileCommands

				Case Else
					Throw New ApplicationException("Invalid file type: " & sFileType)

			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' StringToBinary
	'
	' Purpose: helper function that writes strings in a variable fashion so that
	' 		   the string isn't prepad with spaces
	' **************************************************************************
	Public Sub StringToBinary(sString As String, oBin As BinaryWriter)
		Dim sErrDesc As String = String.Empty

		Try
			' Layout is one length byte followed by the characters, encoded by the writer's
			' encoding. CByte throws OverflowException above 255, so strings written this way must
			' be at most 255 characters long.
			oBin.Write(CByte(sString.Length))
			oBin.Write(sString.ToCharArray)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Sub

	' **************************************************************************
	' StringFromBinary
	'
	' Purpose: helper function that reads a string written by stringToBinary
	' **************************************************************************
	Public Function StringFromBinary(oBin As BinaryReader) As String
		Dim sErrDesc As String = String.Empty

		Try
			Dim nLen As Byte

			' Read string len
			nLen = oBin.ReadByte

			' The prefix counts characters rather than bytes, so ReadChars must decode with the
			' same encoding the writer used. A prefix of 0 yields an empty string.
			Return New String(oBin.ReadChars(CInt(nLen)))

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' SymbolTypeToPriceType
	'
	' Purpose: returns the default pricing type.
	' **************************************************************************
	Public Function SymbolTypeToPriceType(nType As enuSymbolType) As enuPriceType
		Dim sErrDesc As String = String.Empty

		Try
			' Only funds default to close-only prices. Stocks and every unlisted type, including
			' index, future and forex, fall back to OHLC without throwing.
			Select Case nType
				Case enuSymbolType.enuSymbolTypeFund
					Return enuPriceType.enuClose

				Case enuSymbolType.enuSymbolTypeStock
					Return enuPriceType.enuOHLC

				Case enuSymbolType.enuSymbolTypeOption
					Return enuPriceType.enuOptionQuote

				Case enuSymbolType.enuSymbolTypeOptionableEquity
					Return enuPriceType.enuOptionableStats
				Case enuSymbolType.enuSymbolTypeOptionableEquityV2
					Return enuPriceType.enuOptionableStatsV2
				Case Else
					Return enuPriceType.enuOHLC

			End Select

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	' **************************************************************************
	' ConvertBarsToArrays
	'
	' Purpose: converts an array of TypeBar elements into individual arrays
	'		   ready for insertion into the database or for processing.
	' **************************************************************************
	Public Sub ConvertBarsToArrays(atBars As TypeBar(), nNumBars As Integer, _
		ByRef adDate As Date(), ByRef afOpen As Single(), ByRef afHigh As Single(), ByRef afLow As Single(), _
		ByRef afClose As Single(), ByRef afVolume As Single(), ByRef afOpenInt As Single())

		Dim sErrDesc As String = String.Empty

		Try
			' Each output array is reused when it already holds exactly nNumBars elements.
			' Otherwise it is replaced by a new zeroed array without Preserve, so callers can pass
			' Nothing or a reused buffer. With nNumBars = 0, ReDim (-1) gives empty arrays.
			If adDate Is Nothing OrElse adDate.Length <> nNumBars Then ReDim adDate(nNumBars - 1)
			If afOpen Is Nothing OrElse afOpen.Length <> nNumBars Then ReDim afOpen(nNumBars - 1)
			If afHigh Is Nothing OrElse afHigh.Length <> nNumBars Then ReDim afHigh(nNumBars - 1)
			If afLow Is Nothing OrElse afLow.Length <> nNumBars Then ReDim afLow(nNumBars - 1)
			If afClose Is Nothing OrElse afClose.Length <> nNumBars Then ReDim afClose(nNumBars - 1)
			If afVolume Is Nothing OrElse afVolume.Length <> nNumBars Then ReDim afVolume(nNumBars - 1)
			If afOpenInt Is Nothing OrElse afOpenInt.Length <> nNumBars Then ReDim afOpenInt(nNumBars - 1)

			Dim nIndex As Integer

			' atBars must hold at least nNumBars elements; only that prefix is copied.
			For nIndex = 0 To nNumBars - 1
				With atBars(nIndex)
					adDate(nIndex) = .dDate
					afOpen(nIndex) = .tQuote.fOpen
					afHigh(nIndex) = .tQuote.fHigh
					afLow(nIndex) = .tQuote.fLow
					afClose(nIndex) = .tQuote.fClose
					afVolume(nIndex) = .tQuote.fVolume
					' TypeBar's quote carries no open-interest value here, so the column is always
					' filled with zeros.
					afOpenInt(nIndex) = 0
				End With
			Next nIndex

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Sub

	' **************************************************************************
	' ConvertArraysToBars
	'
	' Purpose: converts a bunch of quotes arrays into a single TypeBar array.
	' **************************************************************************
	Public Sub ConvertArraysToBars(ByRef adDate As Date(), ByRef afOpen As Single(), ByRef afHigh As Single(), ByRef afLow As Single(), _
		ByRef afClose As Single(), ByRef afVolume As Single(), ByRef afOpenInt As Single(), nNumBars As Integer, ByRef atBars As TypeBar())

		Dim sErrDesc As String = String.Empty

		Try
			' The target array is reused only when its length already equals nNumBars. Each input
			' column must have at least nNumBars entries, or the loop raises
			' IndexOutOfRangeException into the filtered Catch.
			If atBars Is Nothing OrElse atBars.Length <> nNumBars Then ReDim atBars(nNumBars - 1)

			Dim nIndex As Integer

			For nIndex = 0 To nNumBars - 1
				atBars(nIndex).dDate = adDate(nIndex)
				atBars(nIndex).tQuote.fOpen = afOpen(nIndex)
				atBars(nIndex).tQuote.fHigh = afHigh(nIndex)
				atBars(nIndex).tQuote.fLow = afLow(nIndex)
				atBars(nIndex).tQuote.fClose = afClose(nIndex)
				atBars(nIndex).tQuote.fVolume = afVolume(nIndex)
			Next nIndex

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Sub

	Public Sub LogMsg(sSource As String, sFormat As String, ParamArray aoArg() As Object)
		Dim sErrDesc As String = String.Empty

		Try
			' Prefixes the source and ": " to the format and passes the arguments through
			' unchanged. For example, LogMsg("Loader", "{0} bars", 5) sends "Loader: {0} bars"
			' with the argument 5.
			Log(sSource & ": " & sFormat, aoArg)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Sub NSLogException(e As Exception)
		Dim sErrDesc As String = String.Empty

		Try
			' Forwards to LogException with its second argument set to True.
			LogException(e, True)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Sub NSTraceInfo(sSource As String, sFormat As String, ParamArray aoArg() As Object)
		Dim sErrDesc As String = String.Empty

		Try
			' Same source-prefix pattern as LogMsg, routed to the info trace level; the warning
			' and verbose versions below differ only in the target call.
			TraceInfo(sSource & ": " & sFormat, aoArg)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Sub NSTraceWarning(sSource As String, sFormat As String, ParamArray aoArg() As Object)
		Dim sErrDesc As String = String.Empty

		Try
			TraceWarning(sSource & ": " & sFormat, aoArg)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Sub NSTraceVerbose(sSource As String, sFormat As String, ParamArray aoArg() As Object)
		Dim sErrDesc As String = String.Empty

		Try
			TraceVerbose(sSource & ": " & sFormat, aoArg)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Function FindBar(atBars As TypeBar(), nNumBars As Integer, dDate As DateTime, bExactMatch As Boolean) As Integer
		'
		' Returns the index of a date in a bar array.
		' Returns -1 if no match is found and bExactMatch is true;
		' Returns the closest date if bExactMatch is false.
		'
		Dim sErrDesc As String = String.Empty

		Try
			' Searches the whole array, not only the first nNumBars, using the default comparer
			' between TypeBar elements and the date. The array must be sorted in that order for
			' the result to mean anything.
			Dim nIndex As Integer = Array.BinarySearch(atBars, dDate)
			If nIndex < 0 AndAlso bExactMatch = False Then
				' A miss returns the bitwise complement of the insertion point, and Not recovers
				' it: the first later element, clamped to the last bar. With exact matching
				' requested, the negative value is returned unchanged.
				nIndex = Not nIndex
				If nIndex >= nNumBars Then
					nIndex = nNumBars - 1
				End If
			End If

			Return nIndex

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	Public Function FindBar(adDate As Date(), nNumBars As Integer, dDate As Date, bExactMatch As Boolean) As Integer
		'
		' Returns the index of a date in a bar array.
		' Returns -1 if no match is found and bExactMatch is true;
		' Returns the closest date if bExactMatch is false.
		'
		Dim sErrDesc As String = String.Empty

		Try
			' Dates [d1, d3, d5] searched for d4 give -3, Not gives 2 (d5). A search for d6 gives
			' -4, then 3, clamped to 2. An empty array with nNumBars = 0 gives -1 → 0 → clamped to
			' -1. The array must be sorted ascending.
			Dim nIndex As Integer = Array.BinarySearch(adDate, dDate)
			If nIndex < 0 AndAlso bExactMatch = False Then
				nIndex = Not nIndex
				If nIndex >= nNumBars Then
					nIndex = nNumBars - 1
				End If
			End If

			Return nIndex

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try

	End Function

	Public Function CompareDates(dDate1 As DateTime, dDate2 As DateTime) As Integer
		Dim sErrDesc As String = String.Empty

		Try
			' Rebuilding from year through second drops milliseconds, sub-millisecond ticks and
			' Kind. For example, 10:00:00.900 and 10:00:00.100 compare as 0.
			dDate1 = New DateTime(dDate1.Year, dDate1.Month, dDate1.Day, dDate1.Hour, dDate1.Minute, dDate1.Second)
			dDate2 = New DateTime(dDate2.Year, dDate2.Month, dDate2.Day, dDate2.Hour, dDate2.Minute, dDate2.Second)
			Return dDate1.CompareTo(dDate2)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function InQuotesCollection(colSubset As SortedList, colAll As SortedList) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' True only when every subset entry has a same-symbol entry in colAll whose quote
			' compares equal. An empty subset returns True, and a value that is not a CSymbolQuote
			' fails the cast.
			For Each oSymQuote As CSymbolQuote In colSubset.Values
				Dim oAllQuote As CSymbolQuote

				If colAll.Contains(oSymQuote.tSymbol.sSymbol) = False Then
					Return False
				End If

				oAllQuote = CType(colAll(oSymQuote.tSymbol.sSymbol), CSymbolQuote)

				' Equality is decided by the quote's own CompareTo, so any field that CompareTo
				' compares counts as a difference.
				If oAllQuote.tQuote.CompareTo(oSymQuote.tQuote) <> 0 Then
					Return False
				End If
			Next

			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Sub AddToQuotesCollection(colToAdd As SortedList, colAddTo As SortedList)
		Dim sErrDesc As String = String.Empty

		Try
			Dim oSymQuote As CSymbolQuote

			' The key is always tSymbol.sSymbol, not the key the item had in colToAdd. The item is
			' removed first because SortedList.Add throws on a duplicate key, so later items win
			' over earlier ones.
			For Each oSymQuote In colToAdd.Values
				If colAddTo.Contains(oSymQuote.tSymbol.sSymbol) Then
					colAddTo.Remove(oSymQuote.tSymbol.sSymbol)
				End If
				colAddTo.Add(oSymQuote.tSymbol.sSymbol, oSymQuote)
			Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Function InCorrectionsCollection(colSubset As SortedList, colAll As SortedList) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' Corrections match only when counts are equal and each bar compares equal at the same
			' position. The same bars in a different order count as a mismatch.
			For Each oSym As CSymbolCorrection In colSubset.Values
				Dim oAll As CSymbolCorrection
				Dim nCorr As Integer

				If colAll.Contains(oSym.tSymbol.sSymbol) = False Then
					Return False
				End If

				oAll = CType(colAll(oSym.tSymbol.sSymbol), CSymbolCorrection)

				If oAll.nNumCorrections <> oSym.nNumCorrections Then
					Return False
				End If

				For nCorr = 0 To oAll.nNumCorrections - 1
					If oAll.atCorrections(nCorr).tBar.CompareTo(oSym.atCorrections(nCorr).tBar) <> 0 Then
						Return False
					End If
				Next

			Next

			Return True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Sub AddToCorrectionsCollection(colToAdd As SortedList, colAddTo As SortedList)
		Dim sErrDesc As String = String.Empty

		Try
			Dim oSymCor As CSymbolCorrection

			' Same replace-by-symbol rule as AddToQuotesCollection; a whole CSymbolCorrection
			' replaces the previous one rather than merging its corrections.
			For Each oSymCor In colToAdd.Values
				If colAddTo.Contains(oSymCor.tSymbol.sSymbol) Then
					colAddTo.Remove(oSymCor.tSymbol.sSymbol)
				End If
				colAddTo.Add(oSymCor.tSymbol.sSymbol, oSymCor)
			Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Sub

	Public Function AverageArray(afData As Single(), nStartRec As Integer, nNumRecs As Integer) As Single
		Dim sErrDesc As String = String.Empty

		Try
			Dim fSum As Single
			Dim nIndex As Integer

			' Returns 0 instead of failing for Nothing, a zero count, or a range past the array's
			' end. For example, start 2 with count 2 on a 3-element array gives 4 > 3 and returns
			' 0.
			If afData Is Nothing OrElse nNumRecs = 0 OrElse nStartRec + nNumRecs > afData.Length Then
				Return 0
			End If

			For nIndex = nStartRec To nStartRec + nNumRecs - 1
				fSum += afData(nIndex)
			Next

			' The sum and division are in Single. For example, [2, 4, 6] with start 1 and count 2
			' gives (4 + 6) / 2 = 5.
			Return fSum / nNumRecs

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function MakeWeekDate(dDate As Date) As Date
		Dim sErrDesc As String = String.Empty

		Try
			' Moves weekend dates back to the preceding Friday: Saturday takes one step and Sunday
			' two. Weekdays and the time of day are left as they are.
			Do While dDate.DayOfWeek = DayOfWeek.Saturday OrElse dDate.DayOfWeek = DayOfWeek.Sunday
				dDate = dDate.AddDays(-1)
			Loop

			Return dDate

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function IsMGSymbol(sSymbol As String) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' Case-insensitive "MG" prefix followed by a remainder that VB's IsNumeric accepts, at
			' least 3 characters in total. For example, "MG1", "mg12" and "MG123" all pass. A
			' Nothing symbol fails at Length.
			If sSymbol.Length < 3 Then
				Return False
			End If
			Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function IsMGSectorSymbol(sSymbol As String) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' Exactly three characters, so "MG1" passes but "MG12" does not, although IsMGSymbol
			' accepts both.
			If sSymbol.Length <> 3 Then
				Return False
			End If
			Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function IsMGGroupSymbol(sSymbol As String) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' Exactly four characters, such as "MG12"; the prefix and numeric rules are the same
			' as IsMGSymbol.
			If sSymbol.Length <> 4 Then
				Return False
			End If
			Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function


	Public Function IsMGSubGroupSymbol(sSymbol As String) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' Exactly five characters, such as "MG123". The length tests make the sector, group
			' and subgroup checks mutually exclusive.
			If sSymbol.Length <> 5 Then
				Return False
			End If
			Return (sSymbol.Substring(0, 2).ToUpper = "MG" AndAlso IsNumeric(sSymbol.Substring(2)))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function LoadDBHistory(oDBCD As CFileDatabase, oDBUpdates As CFileDatabase, tSymbol As TypeSymbol, _
		dEndDate As Date, nMaxNumBars As Integer, ByRef atBars As TypeBar(), ByRef nNumBars As Integer) As Boolean
		Dim sErrDesc As String = String.Empty

		Try
			' The bar budget is shared: updates are loaded first with the full nMaxNumBars, and
			' the CD database gets only what remains. Both loads use dEndDate with its time part
			' removed.
			Dim atCDBars As TypeBar() = Nothing
			Dim nCDNumBars As Integer
			Dim atUpdatesBars As TypeBar() = Nothing
			Dim nUpdatesNumBars As Integer
			Dim nIndex As Integer
			Dim nDest As Integer

			'
			' Load updates first.
			'
			oDBUpdates.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars, atUpdatesBars, nUpdatesNumBars)
			' The update bars are sorted because the first element is used below as the cutoff for
			' the CD bars.
			If nUpdatesNumBars > 0 Then
				Array.Sort(atUpdatesBars)
			End If

			'
			' Now load CD data.
			'
			oDBCD.LoadHistory(tSymbol, dEndDate.Date, nMaxNumBars - nUpdatesNumBars, atCDBars, nCDNumBars)

			' With no bars from either source the function returns False and leaves atBars and
			' nNumBars untouched.
			If nCDNumBars = 0 And nUpdatesNumBars = 0 Then
				Return False
			End If

			' Cuts the CD bars where the updates begin, so updates replace overlapping history;
			' this BinarySearch relies on atCDBars already being in ascending order. For example,
			' with CD dates 1..10 and updates starting at 8, the search finds index 7 and keeps 7
			' CD bars (dates 1 to 7). A miss keeps bars up to the insertion point.
			If nUpdatesNumBars > 0 And nCDNumBars > 0 Then
				nCDNumBars = Array.BinarySearch(atCDBars, atUpdatesBars(0))
				If nCDNumBars < 0 Then
					nCDNumBars = Not nCDNumBars
				End If
			End If

			' The result is the CD bars followed by all update bars. With nNumBars = 0 this cannot
			' happen, because the empty case returned above.
			nNumBars = nCDNumBars + nUpdatesNumBars
			ReDim atBars(nNumBars - 1)

			nDest = 0
			For nIndex = 0 To nCDNumBars - 1
				atBars(nDest) = atCDBars(nIndex)
				nDest += 1
			Next

			' The update bars are placed after the kept CD prefix, at offset nCDNumBars.
			nDest = 0
			For nIndex = 0 To nUpdatesNumBars - 1
				atBars(nCDNumBars + nDest) = atUpdatesBars(nIndex)
				nDest += 1
			Next

			atCDBars = Nothing
			atCDBars = Nothing

			atUpdatesBars = Nothing
			atUpdatesBars = Nothing

			Return nNumBars > 0

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function


	Public Function IsPrimateContinuousContract(sSymbol As String) As Boolean
		Dim sErrDesc As String = String.Empty
		Try
			' True for a leading "/" or a case-insensitive ".CC" suffix, such as "/ES" or "es.cc".
			' A Nothing symbol fails at StartsWith.
			Return sSymbol.StartsWith("/") OrElse sSymbol.ToUpper.EndsWith(".CC")
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function


	Public Function IsDalrizaContinuousContract(tSymbol As TypeSymbol) As Boolean
		Dim sErrDesc As String = String.Empty
		Try
			' Requires both the future type and a trailing "..". The type test comes first, so a
			' non-future symbol with the suffix returns False.
			Return tSymbol.nType = enuSymbolType.enuSymbolTypeFuture AndAlso tSymbol.sSymbol.ToUpper.EndsWith("..")
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function GetPrimateContinuousContractBase(sSymbol As String) As String
		Dim sErrDesc As String = String.Empty
		Try
			' The leading "/" is checked first, so "/ES.CC" gives "ES.CC". A symbol with only the
			' suffix loses its last three characters: "es.cc" gives "es".
			If sSymbol.StartsWith("/") Then
				Return sSymbol.Substring(1)
			ElseIf sSymbol.ToUpper.EndsWith(".CC") Then
				Return sSymbol.Substring(0, sSymbol.Length - 3)
			End If

			' Reached only for symbols that IsPrimateContinuousContract would reject;
			' ParseFutureContract calls this only after that check passes.
			Throw New CNSException(enuNSError.enuInvalidArgument, "Invalid continuous contract")

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	Public Function ParseFutureContract(sSymbol As String, ByRef sCommodity As String, ByRef sMonth As String, ByRef sYear As String) As Boolean
		Dim sErrDesc As String = String.Empty
		Try
			sYear = "" : sMonth = "" : sCommodity = ""

			' Continuous contracts return only the commodity part, and month and year stay empty
			' strings.
			If IsPrimateContinuousContract(sSymbol) Then
				sCommodity = GetPrimateContinuousContractBase(sSymbol)
				Return True
			End If

			' Splits the last character off as the year and the one before it as the month. For
			' example, "ESH5" gives commodity "ES", month "H" and year "5". Shorter symbols return
			' False with all three outputs empty, because they were cleared above.
			If sSymbol.Length >= 3 Then
				sYear = sSymbol.Substring(sSymbol.Length - 1)
				sMonth = sSymbol.Substring(sSymbol.Length - 2, 1)
				sCommodity = sSymbol.Substring(0, sSymbol.Length - 2)
				Return True
			Else
				Return False
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrDesc)
			LogError(ex, Err.Number, Err.Description, _
				ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)
		End Try
	End Function

	''' <summary>
	''' Callback signatures for enabling cancellation, polling for cancellation, and reporting
	''' progress and status; none of them is invoked in this module.
	''' </summary>
	Public Delegate Sub DelegateEnableCancel(bEnable As Boolean)

	Public Delegate Function DelegateIsCancelled() As Boolean

	Public Delegate Sub DelegateProgress(nProgress As Integer)

	Public Delegate Sub DelegateStatus(sStatus As String)

	''' <summary>
	''' Explicit numbers keep each member's value fixed regardless of its position in the list. CInt
	''' of these values appears in FileTypeToString's error message.
	''' </summary>
	Public Enum enuFileType As Integer
		enuQuote = 1
		enuSplits = 2
		enuCorrections = 3
		enuHistory = 4
		enuSymbolInfo = 5
		enuFundamental = 6
		enuFunCriteria = 7
		enuFunIndustryGroup = 8
		enuFunLists = 9
		enuFunFolders = 10
		enuDatabaseUpdate = 11
		enuSymbolInfoV2 = 12
		enuSQLCommands = 13
		enuFileCommands = 14
		enuCacheCorrections = 15
		enuGroupTrader = 16
		enuSubscriptions = 17
		enuDividends = 18
		enuGenericUpdate = 19
		enuFundamentalsHistory = 20
	End Enum

	''' <summary>
	''' Bit flags meant to be combined with Or. enuAllPrices = 1 Or 2 Or 4 Or 8 = 15, and enuAll =
	''' 15 Or 16 Or 32 = 63.
	''' </summary>
	Public Enum enuPriceMask
		enuNone = 0
		enuOpen = 1
		enuHigh = 2
		enuLow = 4
		enuClose = 8
		enuVolume = 16
		enuOpenInterest = 32
		enuAllPrices = enuOpen Or enuHigh Or enuLow Or enuClose
		enuAll = enuAllPrices Or enuVolume Or enuOpenInterest
	End Enum

	''' <summary>
	''' No explicit values, so the members are numbered 0 to 4 in order as Short; reordering them
	''' changes their numbers.
	''' </summary>
	Public Enum enuPriceType As Short
		enuOHLC
		enuClose
		enuOptionableStats
		enuOptionQuote
		enuOptionableStatsV2
	End Enum

	''' <summary>
	''' Sequential values 0 to 3 naming which body of data is affected.
	''' </summary>
	Public Enum enuCorruptedData As Integer
		enuNotCorrupted = 0
		enuDownloadedData = 1
		enuHistoricalCDData = 2
		enuEntireData = 3
	End Enum

	'NSTree architecture internal OmniScan flags
	Public Enum enuOmniScanStatus As Integer
		enuNotInstalled = 0
		enuJustInstalled = 1
		enuInstallationCorrupted = 2
		enuNotEntitled = 3
		enuOK = 4
	End Enum

	''' <summary>
	''' The first four values count 1 to 4, and from enuSplit on each value is a single bit (8, 16,
	''' 32, 64).
	''' </summary>
	Public Enum enuPriceError
		enuNone = 0
		enuHighLow = 1
		enuSpike = 2
		enuNegative = 3
		enuZero = 4
		enuSplit = 8
		enuDupBar = 16
		enuTimeGap = 32
		enuPrcChange = 64
	End Enum

	''' <summary>
	''' Short-backed values, with 0 reserved for no subscription type.
	''' </summary>
	Public Enum enuSubscriptionType As Short
		enuNone = 0
		enuPatternScans = 1
		enuSqueezeTrigger = 2
	End Enum

	''' <summary>
	''' Short-backed values, with 0 reserved for no term and 1 for all terms.
	''' </summary>
	Public Enum enuSubscriptionTerm As Short
		enuNone = 0
		enuAll = 1
		enuLongTerm = 2
		enuShortTerm = 3
	End Enum

End Module
