' Sets up and runs a file-based quote store under one root folder, with quote and history
' directories for each symbol type and, optionally, one CClientDatabase per type held in
' madbSymbols. A constructor fixes the list of symbol types. One of the Initialize overloads must
' run next: it creates the directories, prepares or opens each symbols database and loads split
' and dividend files. The share overload can first map a network share to a drive with NET.EXE.
' Terminate waits for deferred loading, disposes the databases and removes only a mapping that
' this instance made. The date properties either call through to the per-type symbols database or,
' in their Shared forms, read and write the DBInfo section of a ".OTD" INI file directly, using
' 1900-01-01 to mean "not available".
Option Strict Off
Option Explicit On

Imports System.IO
Imports VelnoMex.Classes
Imports VelnoMex.modApp
Imports VelnoMex.modAppUtils
Imports VelnoMex.modQueueJob
Imports ZenveLor.modFile
Imports ZenveLor.COutput
Imports ZenveLor.CDownloadFile
Imports ZenveLor.CDownloadFiles
Imports ZenveLor.COptimalPortfolioInputs


Imports ZenveLor.modMain
Imports ZenveLor.modOTError

Imports ZenveLor.modVTTypes
Imports System.Threading
Imports ZenveLor.modGeneral
Imports System.Threading.Thread
Imports ZenveLor.modDates
Imports VelnoMex.Classes.CNSServicesConstants
Imports VelnoMex
Imports VelnoMex.modString
Partial Public Class CFileDatabase
	Inherits COmniDatabase

	''' <summary>
	''' File-name extensions for each kind of data file. Because these are Const, their values are
	''' compiled into any caller that references them.
	''' </summary>
	Public Const QUOTES_EXT As String = ".quo"
	Public Const CORRECTIONS_EXT As String = ".cor"
	Public Const CACHE_CORRECTIONS_EXT As String = ".ccr"
	Public Const HISTORY_EXT As String = ".his"
	Public Const SPLITS_EXT As String = ".spl"
	Public Const DIVIDENDS_EXT As String = ".div"
	Public Const SYMUPD_EXT As String = ".ca"
	Public Const SYMUPDV2_EXT As String = ".ca2"
	Public Const FUNDAMENTAL_EXT As String = ".fun"
	Public Const FUNCRITERIA_EXT As String = ".fcr"
    Public Const FUNINDGROUP_EXT As String = ".fgp"
    Public Const FUNLISTCAT_EXT As String = ".fct"
    Public Const FUNLISTS_EXT As String = ".fls"
    Public Const DBUPGRADE_EXT As String = ".dbu"
	Public Const SQLCMD_EXT As String = ".sql"
	Public Const FILECMD_EXT As String = ".fcm"
	Public Const GROUPTRADER_EXT As String = ".grp"
	Public Const SUBSCRIPTIONS_EXT As String = ".ps"
    Public Const GENERIC_UPDATE_EXT As String = ".upd"
    Public Const INFO_EXT As String = ".inf"
    Public Const FUNDAMENTALS_HISTORY_EXT As String = ".fis"
    Public Const LOCK_TIMEOUT As Integer = 15000

	''' <summary>
	''' Characters Windows forbids in file names. The doubled quote is VB's escape for one quote
	''' character, so the string holds nine characters.
	''' </summary>
	Public Const INVALID_FILE_CHARS As String = "\/:*?""<>|"

	Public Shared SHARE_SEPARATOR As Char = "|"
	Public Shared MACHINE_SEPARATOR As Char = ":"

	''' <summary>
	''' kernel32's INI functions through their stand-in (stubs/kernel32): the answer is written into
	''' the pre-filled buffer string, and the result is the number of characters copied.
	''' </summary>
	Private Shared Function GPPS(ByVal sSection As String, ByVal sItem As String, ByVal sDefault As String, ByRef lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
		Return Kernel32.PrivateProfile.GetPrivateProfileStringA(sSection, sItem, sDefault, lpReturnedString, nSize, lpFileName)
	End Function

	''' <summary>
	''' Writes sValue under sSection/sItem in the INI file sFileName and returns the API's result.
	''' </summary>
	Private Shared Function WPPS(ByVal sSection As String, ByVal sItem As String, ByVal sValue As String, ByVal sFileName As String) As Integer
		Return Kernel32.PrivateProfile.WritePrivateProfileStringA(sSection, sItem, sValue, sFileName)
	End Function

	''' <summary>
	''' Takes the value as an Integer: 0 deletes the entry instead of writing it, as a null value
	''' pointer did with WritePrivateProfileString.
	''' </summary>
	Private Shared Function WPPS(ByVal sSection As String, ByVal sItem As String, ByVal nValue As Integer, ByVal sFileName As String) As Integer
		' Example: nValue 5 is stored as the text "5", while nValue 0 passes Nothing, so a stored
		' value of zero cannot be written through this overload.
		Return Kernel32.PrivateProfile.WritePrivateProfileStringA(sSection, sItem, If(nValue = 0, Nothing, nValue.ToString()), sFileName)
	End Function


	''' <summary>
	''' Root folder of the store. After Initialize it always ends in a backslash. The Shared date
	''' properties append the country straight after their own root argument, so they need that same
	''' trailing-backslash form.
	''' </summary>
	Private msRootPath As String
	''' <summary>
	''' Drive letter mapped by the share overload of Initialize, or empty when this instance mapped
	''' nothing. Terminate unmaps only when it is non-empty.
	''' </summary>
	Private msMapDrive As String = ""
	''' <summary>
	''' Defaults to True but is always overwritten by the main Initialize before the directory loop
	''' reads it.
	''' </summary>
	Private mbFileLocking As Boolean = True
	Private mbSplitsAdjustment As Boolean
	Private mbDividendAdjustment As Boolean
	''' <summary>
	''' Set only through the write-only FundsGroups property; it starts as All.
	''' </summary>
	Private mnFundsGroups As enuFundsGroups = enuFundsGroups.All
	''' <summary>
	''' Index-aligned with madbSymbols: slot nType of one belongs to slot nType of the other, and
	''' every loop in this class walks both with the same index.
	''' </summary>
	Private manAllTypes() As enuSymbolType
	''' <summary>
	''' A slot stays Nothing when no client database was requested or no template file was found for
	''' that type. OpenObjectsFinished, InitializeStatus and Terminate all skip Nothing slots.
	''' </summary>
	Private madbSymbols() As CClientDatabase ' List of symbolsDB objects, one per type
	''' <summary>
	''' Windows reserved device-name forms that cannot be used as file names.
	''' </summary>
	Private Shared masInvalidFileName() As String = {"NUL", "LPT?", "COM?", "PRN", "AUX", "CON"}
	Private Shared masFundamentalKey() As String = {"MGTICKER","DatePosted"}
	Private Shared masFundamentalHistoryKey() As String = {"PeriodEndDate", "Symbol"}
	Private Shared masFundamentalHistoryKeyType() As String = {"S", "D"}
	Private moListCachedTypes As New SortedList()


	''' <summary>
	''' Single-type form: both arrays have length 1, and the database slot stays Nothing until
	''' Initialize fills it.
	''' </summary>
	Public Sub New(ByVal nSymbolType As enuSymbolType)
		ReDim manAllTypes(0)
		manAllTypes(0) = nSymbolType
		ReDim madbSymbols(manAllTypes.Length - 1)
	End Sub

	Public Sub New()
		' The calls of AllTypes return all the symbols types used by OT except SubscriptionTypes,
		' and the CFileDatabase object handles subscriptions differently.
		ReDim manAllTypes(4)
		manAllTypes(0) = enuSymbolType.enuSymbolTypeStock
		manAllTypes(1) = enuSymbolType.enuSymbolTypeIndex
		manAllTypes(2) = enuSymbolType.enuSymbolTypeFund
		manAllTypes(3) = enuSymbolType.enuSymbolTypeFuture
		manAllTypes(4) = enuSymbolType.enuSymbolTypeIndex
		' Keeps madbSymbols the same length as the five-entry type list.
		ReDim madbSymbols(manAllTypes.Length - 1)
	End Sub

	''' <summary>
	''' Forwards with bDeferOpenObjects False, so existing symbols databases are not asked to defer
	''' opening their objects.
	''' </summary>
	Public Sub Initialize(ByVal sRootPath As String, ByVal sCountry As String, ByVal bClientDatabase As Boolean, ByVal bFileLocking As Boolean, ByVal bSymbolObjects As Boolean, ByVal bSplitsAdjustment As Boolean, ByVal bDividendAdjustment As Boolean)
		Initialize(sRootPath, sCountry, bClientDatabase, bFileLocking, bSymbolObjects, bSplitsAdjustment, bDividendAdjustment, False)
	End Sub
	''' <summary>
	''' Main setup path. It stores the flags and normalises the root path, then for each symbol type
	''' creates the quotes and history directories, prepares the symbols database files when
	''' bClientDatabase is set, and loads split and dividend files. bSymbolObjects is accepted but
	''' not read here; whether objects stay open is decided per type inside the loop.
	''' </summary>
	Public Sub Initialize(ByVal sRootPath As String, ByVal sCountry As String, ByVal bClientDatabase As Boolean, ByVal bFileLocking As Boolean, ByVal bSymbolObjects As Boolean, ByVal bSplitsAdjustment As Boolean, ByVal bDividendAdjustment As Boolean, ByVal bDeferOpenObjects As Boolean)
		Dim bOpenSymbolObjects As Boolean
		Dim nType As Integer
		Dim sPath As String
		Dim sSymbolDBSource As String
		Dim sSymbolDBDestination As String

		' Stored before the loop because the per-directory UnlockAllFiles calls depend on
		' mbFileLocking.
		mbFileLocking = bFileLocking
		mbSplitsAdjustment = bSplitsAdjustment
		mbDividendAdjustment = bDividendAdjustment

		' Save the root of the SDS files database
		msRootPath = sRootPath

		'Make sure the root path end with a back slash (necessary where the root path is a share)
		If msRootPath(Len(msRootPath) - 1) <> "\" Then
			msRootPath = msRootPath & "\"
		End If

		' Make sure the data directory exists. Ignore if already exists
		If (Not DirectoryExists(msRootPath)) Then
			MkDir(msRootPath)
		End If

		For nType = 0 To manAllTypes.Length - 1
			' keep locked files open for speed, except for some types
			If (manAllTypes(nType) <> enuSymbolType.enuSymbolTypeFund AndAlso manAllTypes(nType) <> enuSymbolType.enuSymbolTypeInvalid AndAlso manAllTypes(nType) <> enuSymbolType.enuSymbolTypeIndex) Then
				bOpenSymbolObjects = True
			Else
				bOpenSymbolObjects = False
			End If

			' Make sure the quotes directory exists. Ignore if already exists
			sPath = GetQuotesPath(sCountry, manAllTypes(nType))
			If Not DirectoryExists(sPath) Then
				MkDir(sPath)
			End If
			If mbFileLocking Then UnlockAllFiles(sPath)

			' Make sure the history directory exists. Ignore if already exists
			sPath = GetHistoryPath(sCountry, manAllTypes(nType))
			If Not DirectoryExists(sPath) Then
				MkDir(sPath)
			End If
			If mbFileLocking Then UnlockAllFiles(sPath)

			If mbFileLocking Then UnlockAllFiles(sPath)

			If bClientDatabase Then
				' Two-stage preparation. First, if the root-level "original" symbols file is
				' missing but the older V1 file exists, the V1 file is copied into its place. A
				' copy failure is logged and not rethrown, so setup goes on.
				sSymbolDBSource = GetSymbolsDatabaseName(msRootPath, sCountry, manAllTypes(nType), enuDatabaseType.enuOriginal)
				If (Not FileExists(sSymbolDBSource)) Then
					' For backward compatibility, if the symbols database doesn't exist, try to import it from the older version.
					sSymbolDBDestination = GetSymbolsDatabaseName(msRootPath, sCountry, manAllTypes(nType), enuDatabaseType.enuOriginalV1)
					If File.Exists(sSymbolDBDestination) Then
						Try
							File.Copy(sSymbolDBDestination, sSymbolDBSource)
							' File.SetAttributes replaces all attributes, so the copy ends up with
							' only Archive set, which clears any read-only flag carried over from
							' the source.
							File.SetAttributes(sSymbolDBSource, FileAttributes.Archive)
						Catch ex As Exception
							LogError(ex,Err.Number, Err.Description , True)
						End Try
					End If
				End If

				' The application's symbols files have to be copied to the data directory, to reside inside the countrycode\quotes database.
				sSymbolDBDestination = GetSymbolsDatabaseName(sCountry, manAllTypes(nType))
				If (Not FileExists(sSymbolDBDestination)) Then
					sSymbolDBSource = AppPath & "\_" & GetSymbolsDatabaseName(manAllTypes(nType))
					If FileExists(sSymbolDBSource) Then
						File.Copy(sSymbolDBSource, sSymbolDBDestination)
						File.SetAttributes(sSymbolDBDestination, FileAttributes.Archive)
						' A freshly copied database is built with the four-argument constructor,
						' which does not take bDeferOpenObjects.
						madbSymbols(nType) = New CClientDatabase(sCountry, manAllTypes(nType), sSymbolDBDestination, bOpenSymbolObjects)
					Else
						' With no template the slot stays Nothing and only a log line records it.
						' Later calls that need this type's database will find none.
						LogMsg("CFileDatabase.Initialize", "Symbols database not available for {0}", SymbolTypeToList(manAllTypes(nType)))
					End If
				Else
					' An existing file is compacted before it is opened, but only for the types
					' that keep their objects open.
					If bOpenSymbolObjects Then
						modDBUtils.CompactDatabase(sSymbolDBDestination, "Ini")
					End If
					madbSymbols(nType) = New CClientDatabase(sCountry, manAllTypes(nType), sSymbolDBDestination, bOpenSymbolObjects, bDeferOpenObjects)

				End If
			End If

			' Split and dividend files are loaded for every type, whether or not a client database
			' was prepared.
			If bSplitsAdjustment Then
				LoadSplitFiles(sCountry, manAllTypes(nType))
			End If
			If bDividendAdjustment Then
				LoadDividendFiles(sCountry, manAllTypes(nType))

			End If
		Next
	End Sub
	'returns true if the database is fully constructed


	Function OpenObjectsFinished() As Boolean
		Dim nType As Integer

		For nType = 0 To manAllTypes.Length - 1
			If Not madbSymbols(nType) Is Nothing AndAlso madbSymbols(nType).mbDeferLoadDone = False Then
				Return False
			End If
		Next
		Return True

	End Function
	'blocks the current calling thread until the open objects are finished loading or the wait times out
	Friend Sub WaitOpenObjectsFinished()
		' Polls every 10 ms and pumps Windows messages so a UI thread stays responsive. It gives
		' up 15 seconds after starting and returns silently either way, so a caller cannot tell
		' whether loading actually finished.
		Dim dStartWaiting As Date = Now
		Do Until Me.OpenObjectsFinished OrElse dStartWaiting.AddSeconds(15) <= Now
			System.Windows.Forms.Application.DoEvents()
			Thread.Sleep(10)
		Loop
	End Sub

	' Creates symbolDB directories and map the drive containing SDS files directories
	Public Sub Initialize(ByVal sCountry As String, ByVal sShare As String, ByVal sDrive As String, ByVal sUser As String, ByVal sPassword As String, ByVal bSymbolInfo As Boolean, ByVal bFileLocking As Boolean, ByVal bSplitsAdjustment As Boolean, ByVal bDividendAdjustment As Boolean)
		' A share starting with "\" is treated as a UNC path and mapped to sDrive. Any other value
		' is used directly as the root path, with no mapping. sShare must not be empty, since its
		' first character is indexed.
		Dim oProcess As Process
		Dim sArguments, sRoot As String

		If sShare(0) = "\" Then
			' Make sure the share mapping is not persistent
			sArguments = "USE /PERSISTENT:NO"
			oProcess = Process.Start("NET.EXE", sArguments)
			oProcess.WaitForExit()
			If oProcess.ExitCode <> 0 Then
				Throw New CNSException(enuNSError.enuConfigError, String.Format("Couldn't set PERSISTENT setting. NET process exit code={0}", oProcess.ExitCode))

            End If
            ' Make sure the data drive is mapped. Ignore if already mapped
            If Not DirectoryExists(sDrive) Then

                ' Builds "USE <drive> <share> * /USER:<user>": the * makes NET read the password,
                ' which is given on its standard input, not on the command line. A non-zero exit
                ' code from NET aborts initialization with a config error.
                sArguments = String.Format("USE {0} {1} * /USER:{2}", sDrive, sShare, sUser)
                ' UseShellExecute must be False for RedirectStandardInput to be allowed. Without
                ' the redirect, the password could not be fed to NET's prompt.
                oProcess = Process.Start(New ProcessStartInfo("NET.EXE", sArguments) With {.UseShellExecute = False, .RedirectStandardInput = True})
                ' Closing standard input right after the password lets NET finish instead of
                ' waiting for more input.
                oProcess.StandardInput.WriteLine(sPassword)
                oProcess.StandardInput.Close()
                oProcess.WaitForExit()
                If oProcess.ExitCode <> 0 Then
                    Throw New CNSException(enuNSError.enuConfigError, String.Format("Couldn't map the database drive. NET process exit code={0}", oProcess.ExitCode))
                End If
                msMapDrive = sDrive
            Else
                msMapDrive = ""
            End If

			' Example: sDrive "Z:" gives the root "Z:\".
			sRoot = sDrive & "\"
			' The drive is recorded only when this call mapped it, so Terminate deletes only
			' a mapping made here.
		Else
			' The non-UNC value becomes the root as given. The main Initialize adds a trailing
			' backslash if needed.
			sRoot = sShare
			msMapDrive = ""
		End If

		' sSymbolInfo becomes bClientDatabase, and True is always passed for bSymbolObjects. The
		' seven-argument overload is used, so opening is not deferred.
		Initialize(sRoot, sCountry, bSymbolInfo, bFileLocking, True, bSplitsAdjustment, bDividendAdjustment)
	End Sub

	''' <summary>
	''' Passes the status, progress and cancel delegates to every symbols database that exists. It
	''' has to run after Initialize, because before that every slot is Nothing.
	''' </summary>
	Public Sub InitializeStatus(ByVal delStatus As DelegateStatus, ByVal delProgress As DelegateProgress, ByVal delIsCancelled As DelegateIsCancelled)
		Dim AType As Integer

		For AType = 0 To manAllTypes.Length - 1
			If Not madbSymbols(AType) Is Nothing Then
				madbSymbols(AType).InitializeStatus(delStatus, delProgress, delIsCancelled)
			End If
		Next
	End Sub

	''' <summary>
	''' Order matters here. It first waits, for up to 15 seconds, for deferred loading so Dispose
	''' does not meet a database still loading. Then it disposes each database and clears its slot,
	''' and only after that removes the drive mapping.
	''' </summary>
	Public Sub Terminate()
		Dim nType As Integer
		Dim oProcess As Process
		Dim sArguments As String

		WaitOpenObjectsFinished()
		For nType = 0 To manAllTypes.Length - 1
			If Not madbSymbols(nType) Is Nothing Then
				madbSymbols(nType).Dispose()
				madbSymbols(nType) = Nothing
			End If
		Next

		' Nothing to unmap when the drive was already reachable or a plain root path was used.
		If msMapDrive.Length = 0 Then Exit Sub

		sArguments = String.Format("USE {0} /DELETE", msMapDrive)
		oProcess = Process.Start("NET.EXE", sArguments)
		oProcess.WaitForExit()
		' A failed unmap is only logged, so Terminate never throws for it.
		If oProcess.ExitCode <> 0 Then
			LogMsg("CFileDatabase.Terminate", "Failed to delete the map drive. NET process exit code={0}.", oProcess.ExitCode)
		End If
	End Sub

	Public WriteOnly Property FundsGroups() As enuFundsGroups
		Set(ByVal Value As enuFundsGroups)
			mnFundsGroups = Value
		End Set
	End Property

	Public ReadOnly Property RootPath() As String

		Get
			Return msRootPath
		End Get
	End Property

	''' <summary>
	''' Returns the internal array itself, not a copy, so a caller that changes an element changes
	''' this instance's type list.
	''' </summary>
	Public ReadOnly Property SymbolTypes() As enuSymbolType()
		Get
			Return manAllTypes
		End Get
	End Property

	' Return the most recent date for which historical quotes and indices have been retrieved
	Public Property LastHistDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.LastHistDate
		End Get
		Set(ByVal Value As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.LastHistDate = Value
		End Set
	End Property

	' Return the most recent date for which historical quotes and indices have been retrieved
	Public Shared Property LastHistDate(ByVal sRootPath As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim sFile As String
			Dim dLastCompleteDate As Date
			Dim oIni As CIni

			' Get the LastHistDate from the file
			sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
			If (Not File.Exists(sFile)) Then
				' Information not available yet
				Return New Date(1900, 1, 1)
			Else
				oIni = New CIni(sFile, "Ini")
				dLastCompleteDate = oIni.LoadData("DBInfo", "LastHistDate", New Date(1900, 1, 1))
				oIni.Dispose()
				Return dLastCompleteDate
			End If
		End Get
		Set(ByVal Value As Date)
			Dim sFile As String
			Dim oIni As CIni

			' Change the LastHistDate in the file
			sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
			If File.Exists(sFile) Then
				oIni = New CIni(sFile, "Ini")
				oIni.SaveData("DBInfo", "LastHistDate", Value)
				oIni.Dispose()
			End If
		End Set
	End Property

	' Return the most recent date for which complete historical information including fundamentals (FIS) has been retrieved
	Public Property LastCompleteDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.LastCompleteDate
		End Get
        Set(ByVal dLastCompleteDate As Date)
            Dim dDatabase As CClientDatabase

            dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            dDatabase.LastCompleteDate = dLastCompleteDate
        End Set
    End Property

	' Return the most recent date for which complete historical information including fundamentals (FIS) has been retrieved
	Public Shared Property LastCompleteDate(ByVal sRootPath As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim sFile As String
			Dim dLastCompleteDate As Date
			Dim oIni As CIni

			' Get the LastCompleteDate from the file
			sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
			If (Not File.Exists(sFile)) Then
				' Information not available yet
				Return New Date(1900, 1, 1)
			Else
				oIni = New CIni(sFile, "Ini")
				dLastCompleteDate = oIni.LoadData("DBInfo", "LastCompleteDate", New Date(1900, 1, 1))
				If dLastCompleteDate = New Date(1900, 1, 1) Then
					' For backward compatibility. Future updates will save the LastCompleteDate
					dLastCompleteDate = LastHistDate(sRootPath, sCountry, nSymbolType)
				End If
				oIni.Dispose()
				Return dLastCompleteDate
			End If
		End Get
		Set(ByVal Value As Date)
			Dim sFile As String
			Dim oIni As CIni

			' Change the LastCompleteDate in the file
			sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
			If File.Exists(sFile) Then
				oIni = New CIni(sFile, "Ini")
				oIni.SaveData("DBInfo", "LastCompleteDate", Value)
				oIni.Dispose()
			End If
		End Set
	End Property

	Public Property FundamentalsDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.FundamentalsDate
		End Get
		Set(ByVal Value As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.FundamentalsDate = Value
		End Set
	End Property

	' Return the most recent date for which fundamentals information have been retrieved
	Public Shared Property FundamentalsDate(ByVal sRootPath As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim sFile As String
			Dim dFundamentalsDate As Date
			Dim oIni As CIni

			' Get the FundamentalsDate from the file
			sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
			If (Not File.Exists(sFile)) Then
				' Information not available yet
				Return New Date(1900, 1, 1)
			Else
				oIni = New CIni(sFile, "Ini")
				dFundamentalsDate = oIni.LoadData("DBInfo", "LastFundamentalCompleteDate", New Date(1900, 1, 1))
                If dFundamentalsDate = New Date(1900, 1, 1) Then
                    ' For backward compatibility. Future updates will save the LastFundamentalsDate
                    dFundamentalsDate = LastHistDate(sRootPath, sCountry, nSymbolType)
                End If
				oIni.Dispose()
				Return dFundamentalsDate
			End If
		End Get
		Set(ByVal Value As Date)
			Dim sFile As String
			Dim oIni As CIni

			' Change the FundamentalsDate in the file
			sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
			If File.Exists(sFile) Then
				oIni = New CIni(sFile, "Ini")
				oIni.SaveData("DBInfo", "LastFundamentalCompleteDate", Value)
				oIni.Dispose()
			End If
		End Set
	End Property

	''' <summary>
	''' Same pass-through pattern as the properties above, with no check for a missing database.
	''' </summary>
	Public Property FundamentalsLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.FundamentalsLastUpdated
		End Get
		Set(ByVal Value As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.FundamentalsLastUpdated = Value
		End Set
    End Property

    Public Property FundamentalsHistoryLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            Return dDatabase.FundamentalsHistoryLastUpdated
        End Get
		Set(ByVal Value As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            dDatabase.FundamentalsHistoryLastUpdated = Value
        End Set
    End Property

    ''' <summary>
    ''' bData is handed through unchanged to pick which of the database's two subscription dates is
    ''' read or written.
    ''' </summary>
    Public Property SubscriptionsDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bData As Boolean) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.SubscriptionsDate(bData)
		End Get
		Set(ByVal dSubscriptionsDate As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.SubscriptionsDate(bData) = dSubscriptionsDate
		End Set
	End Property

	Public Property SubscriptionsLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bData As Boolean) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.SubscriptionsLastUpdated(bData)
		End Get
		Set(ByVal dSubscriptionsLastUpdated As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.SubscriptionsLastUpdated(bData) = dSubscriptionsLastUpdated
		End Set
	End Property

	''' <summary>
	''' Unlike its neighbours, this pass-through takes no bData argument.
	''' </summary>
	Public Property SubscriptionsLastUpdatedLocalTime(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.SubscriptionsLastUpdatedLocalTime
		End Get
		Set(ByVal dSubscriptionsLastUpdated As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.SubscriptionsLastUpdatedLocalTime = dSubscriptionsLastUpdated
		End Set
	End Property


	''' <summary>
	''' Per-subscription form: sSubscription is passed through unchanged to the database's indexed
	''' property.
	''' </summary>
	Public Property SubscriptionDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sSubscription As String) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.SubscriptionDate(sSubscription)
		End Get
		Set(ByVal dSubscriptionsDate As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.SubscriptionDate(sSubscription) = dSubscriptionsDate
		End Set
	End Property

	Public Property SubscriptionLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sSubscription As String) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			Return dDatabase.SubscriptionLastUpdated(sSubscription)
		End Get
		Set(ByVal dSubscriptionsLastUpdated As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.SubscriptionLastUpdated(sSubscription) = dSubscriptionsLastUpdated
		End Set
	End Property

	''' <summary>
	''' The getter returns the 1900-01-01 "not available" value when there is no symbols database
	''' for the pair. The setter has no such check.
	''' </summary>
	Public Property LastOmniScanEntitledDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			If dDatabase Is Nothing Then
				Return New Date(1900, 1, 1)
			End If

			Return dDatabase.LastOmniScanEntitledDate
		End Get
		Set(ByVal dLastOmniScanEntitledDate As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.LastOmniScanEntitledDate = dLastOmniScanEntitledDate
		End Set
	End Property

	''' <summary>
	''' The getter reports False when there is no symbols database. The setter calls through without
	''' checking.
	''' </summary>
	Public Property IsEntitledForOmniScan(ByVal sProduct As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Boolean
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)
			If dDatabase Is Nothing Then
				Return False
			End If

			Return dDatabase.IsEntitledForOmniScan(sProduct)
		End Get
		Set(ByVal bEntitled As Boolean)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

			dDatabase.IsEntitledForOmniScan(sProduct) = bEntitled
		End Set
	End Property

    Public Property LastUpdatedDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
		Get
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            Return dDatabase.LastUpdatedDate
        End Get
		Set(ByVal dLastUpdatedDate As Date)
			Dim dDatabase As CClientDatabase

			dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            dDatabase.LastUpdatedDate = dLastUpdatedDate
        End Set
    End Property

    ''' <summary>
    ''' Same .OTD pattern, key LastUpdatedDate. A missing or 1900-01-01 value falls back to
    ''' LastHistDate, and the setter writes only into an existing file.
    ''' </summary>
    Public Shared Property LastUpdatedDate(ByVal sRootPath As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
        Get
            Dim sFile As String
            Dim dLastUpdatedDate As Date
            Dim oIni As CIni

            ' Get the LastUpdatedDate from the file
            sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
            If (Not File.Exists(sFile)) Then
                ' Information not available yet
                Return New Date(1900, 1, 1)
            Else
                oIni = New CIni(sFile, "Ini")
                dLastUpdatedDate = oIni.LoadData("DBInfo", "LastUpdatedDate", New Date(1900, 1, 1))
                If dLastUpdatedDate = New Date(1900, 1, 1) Then
                    ' For backward compatibility. Future updates will save the LastUpdatedDate
                    dLastUpdatedDate = LastHistDate(sRootPath, sCountry, nSymbolType)
                End If
                oIni.Dispose()
                Return dLastUpdatedDate
            End If
        End Get
        Set(ByVal dLastUpdatedDate As Date)
            Dim sFile As String
            Dim oIni As CIni

            ' Change the LastUpdatedDate in the file
            sFile = sRootPath & sCountry & "\" & SymbolTypeToPath(nSymbolType) & ".OTD"
            If File.Exists(sFile) Then
                oIni = New CIni(sFile, "Ini")
                oIni.SaveData("DBInfo", "LastUpdatedDate", dLastUpdatedDate)
                oIni.Dispose()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes through the CClientDatabase default indexed property, using bData as the
    ''' index, not through a named member.
    ''' </summary>
    Public Property SubscriptionsLastUpdatedDate(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bData As Boolean) As Date
        Get
            Dim dDatabase As CClientDatabase

            dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            Return dDatabase(bData)
        End Get
        Set(ByVal dLastUpdatedDate As Date)
            Dim dDatabase As CClientDatabase

            dDatabase = GetSymbolsDatabase(sCountry, nSymbolType)

            dDatabase(bData) = dLastUpdatedDate
        End Set
    End Property

End Class
