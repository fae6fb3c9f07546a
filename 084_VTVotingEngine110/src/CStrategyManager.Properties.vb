' Reads and writes the strategy manager's back-test and profit settings in the profile INI, and
' answers block queries by combining the answers of every strategy in mcolStrategies.
' LoadTestSettings and SaveTestSettings use the same section/key pairs, so values saved by one
' come back through the other, with defaults when a key is absent.
' WarnAboutDynamicOptimizationPerformance calls HasDynamicOptimizationSetings and then may ask the
' user whether to go on. Each member wraps its body in a Try whose When filter gets the native
' exception pointers before unwinding; exceptions the filter rejects reach the caller, and caught
' ones are logged, leaving Functions to return their type's default.
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor
Imports VelnoMex
Imports System.Runtime.InteropServices

Partial Public Class CStrategyManager : Inherits CStrategyBlockBase : Implements IStrategyManager

#Region " Read/Write Properties "
   ''' <summary>
   ''' Fills every ByRef argument from goProfileIni, falling back to the literal default when a key
   ''' is missing, e.g. LenBT 250, LenFT 0, Slippage 0.02 and both commissions 0.01. If a read
   ''' throws and the filter catches it, the arguments already assigned keep their new values and
   ''' the rest keep what the caller passed in.
   ''' </summary>
   Public Sub LoadTestSettings(ByRef bFloatingTestPeriod As Boolean, ByRef nBackTestPeriod As Integer, ByRef nForwardTestPeriod As Integer, ByRef oFixedPeriod As CPeriod, ByRef dFixedStartDate As Date, ByRef dFixedEndDate As Date, ByRef nProfitPerShare As enuCalculationMethod, ByRef fSlippage As Single, ByRef fEntryCommission As Single, ByRef fExitCommission As Single, ByRef bDontOptimize As Boolean, ByRef bOptimizedBackTest As Boolean) Implements IStrategyManager.LoadTestSettings
      Const PROCEDURE_NAME As String = "LoadTestSettings"
      Dim Periodicity As enuPeriodicity
      Dim Compression As Short
      Dim sDiagnosticString As String = vbNullString

      Try

         '   Get local values for passed variables
         bFloatingTestPeriod = goProfileIni.LoadData("Time Periods", "FloatingBacktest", True)
         nBackTestPeriod = goProfileIni.LoadData("Time Periods", "LenBT", 250)
         nForwardTestPeriod = goProfileIni.LoadData("Time Periods", "LenFT", 0)
         ' Periodicity and compression are stored as plain integers and turned back into a CPeriod
         ' here. Compression goes through CShort, so a stored value outside the Short range raises
         ' an overflow.
         Periodicity = goProfileIni.LoadData("Time Periods", "UpdatePeriodicity", CInt(enuPeriodicity.enuPeriodDaily))
         Compression = CShort(goProfileIni.LoadData("Time Periods", "UpdateCompression", 1))
         oFixedPeriod = New CPeriod(Periodicity, Compression)
         ' Without a stored date, both fixed dates default to the current moment, so with no
         ' profile the fixed range starts and ends at the same instant.
         dFixedStartDate = goProfileIni.LoadData("Time Periods", "FixedStartDate", Now)
         dFixedEndDate = goProfileIni.LoadData("Time Periods", "FixedEndDate", Now)
         nProfitPerShare = goProfileIni.LoadData("Profit Calculation", "CalculationMethod", enuCalculationMethod.enuCalculationMethodNet)
         fSlippage = goProfileIni.LoadData("Profit Calculation", "Slippage", 0.02F)
         fEntryCommission = goProfileIni.LoadData("Profit Calculation", "EntryCommission", 0.01F)
         fExitCommission = goProfileIni.LoadData("Profit Calculation", "ExitCommission", 0.01F)
         ' bDontOptimize is read from the DontTestOpenPositions key, and SaveTestSettings writes
         ' it back to that same key.
         bDontOptimize = goProfileIni.LoadData("Time Periods", "DontTestOpenPositions", False)
         bOptimizedBackTest = goProfileIni.LoadData("Time Periods", "DynamicBacktest", False)

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try

   End Sub

   ''' <summary>
   ''' Writes each argument under the key LoadTestSettings reads it from. oFixedPeriod must not be
   ''' Nothing, because its Periodicity and Compression are read directly.
   ''' </summary>
   Public Sub SaveTestSettings(ByVal bFloatingTestPeriod As Boolean, ByVal nBackTestPeriod As Integer, ByVal nForwardTestPeriod As Integer, ByVal oFixedPeriod As CPeriod, ByVal dFixedStartDate As Date, ByVal dFixedEndDate As Date, ByVal nProfitPerShare As enuCalculationMethod, ByVal fSlippage As Single, ByVal fEntryCommission As Single, ByVal fExitCommission As Single, ByVal bDontOptimize As Boolean, ByVal bOptimizedBackTest As Boolean) Implements IStrategyManager.SaveTestSettings
      Const PROCEDURE_NAME As String = "SaveTestSettings"
      Dim sDiagnosticString As String = vbNullString

      Try

         goProfileIni.SaveData("Time Periods", "FloatingBacktest", bFloatingTestPeriod)
         goProfileIni.SaveData("Time Periods", "LenBT", nBackTestPeriod)
         goProfileIni.SaveData("Time Periods", "LenFT", nForwardTestPeriod)
         ' Enum and Short values are stored as Integer so that LoadTestSettings can read them back
         ' as numbers.
         goProfileIni.SaveData("Time Periods", "UpdatePeriodicity", CInt(oFixedPeriod.Periodicity))
         goProfileIni.SaveData("Time Periods", "UpdateCompression", CInt(oFixedPeriod.Compression))
         goProfileIni.SaveData("Time Periods", "FixedStartDate", dFixedStartDate)
         goProfileIni.SaveData("Time Periods", "FixedEndDate", dFixedEndDate)
         goProfileIni.SaveData("Profit Calculation", "CalculationMethod", CInt(nProfitPerShare))
         goProfileIni.SaveData("Profit Calculation", "Slippage", fSlippage)
         goProfileIni.SaveData("Profit Calculation", "EntryCommission", fEntryCommission)
         goProfileIni.SaveData("Profit Calculation", "ExitCommission", fExitCommission)
         goProfileIni.SaveData("Time Periods", "DontTestOpenPositions", bDontOptimize)
         goProfileIni.SaveData("Time Periods", "DynamicBacktest", bOptimizedBackTest)

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try

   End Sub
#End Region

   ''' <summary>
   ''' The getter clamps a future date to Now and stores the clamped value in the field. For
   ''' example, a value set to tomorrow reads back as the current time, and so does every later
   ''' read.
   ''' </summary>
   Public Property ChangedBackTest() As Date
      Get
         Const PROCEDURE_NAME As String = "ChangedBackTest"

         Dim sDiagnosticString As String = vbNullString

         Try

            If mdChangedBackTest > Now Then
               mdChangedBackTest = Now
            End If
            Return mdChangedBackTest
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try

      End Get
      Set(ByVal dValue As Date)
         mdChangedBackTest = dValue
      End Set
   End Property

   Public Property DateTestPeriod() As DateTime
      Get
         Const PROCEDURE_NAME As String = "ChangedBackTest"

         Dim sDiagnosticString As String = vbNullString

         Try
            ' Reads from the INI_SECT_TODO section and returns DateTime.MinValue when no date has
            ' been stored. The setter writes straight to the profile with no Try, so exceptions
            ' from SaveData reach the caller.
            Return CType(modUtilityMain.goProfileIni.LoadData(INI_SECT_TODO, INI_ITEM_DATE_TEST_PERIOD, DateTime.MinValue), DateTime)
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
      Set(ByVal dValue As DateTime)
         modUtilityMain.goProfileIni.SaveData(INI_SECT_TODO, INI_ITEM_DATE_TEST_PERIOD, dValue)
      End Set
   End Property

   ''' <summary>
   ''' Reloads the profile INI only when goProfileIni exists, so it does nothing before the profile
   ''' is set up.
   ''' </summary>
   Public Sub RefreshProfile() Implements IStrategyManager.RefreshProfile
      Const PROCEDURE_NAME As String = "RefreshProfile"

      Dim sDiagnosticString As String = vbNullString

      Try

         If Not goProfileIni Is Nothing Then
            goProfileIni.Reload()
         End If

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try

   End Sub

   ''' <summary>
   ''' Returns True when the caller should stop, and False when it may go on. It uses
   ''' goGlobals.goIni, not the profile INI, so the user's answer applies across profiles.
   ''' </summary>
   Public Function WarnAboutDynamicOptimizationPerformance(ByVal nForwardTest As Integer, ByVal bForce As Boolean) As Boolean Implements IStrategyManager.WarnAboutDynamicOptimizationPerformance
      Const PROCEDURE_NAME As String = "frmTestSetting.WarnAboutDynamicOptimizationPerformance"

      Dim bShowWarning As Boolean
      Dim bProceed As Boolean
      Dim sDiagnosticString As String = vbNullString

      Try

         ' With no dynamic optimization plus forward test in play, there is nothing to warn about,
         ' so the caller may go on.
         If HasDynamicOptimizationSetings(nForwardTest) = False Then Return False
         bShowWarning = goGlobals.goIni.LoadData("DynOptPerformanceWarning", "ShowWarning", True)
         ' If the user has turned the warning off, the last saved answer is used without showing
         ' the dialog. For example, after answering No with the warning turned off, every later
         ' call returns True silently.
         bProceed = goGlobals.goIni.LoadData("DynOptPerformanceWarning", "Proceed", True)

         If bShowWarning Then
            Dim f As frmConfirm
            Dim eRes As DialogResult
            f = New frmConfirm()
            f.Initialize(TL("Dynamic Optimization Warning"), _
               TL("Dynamic optimization and a forward test period has been detected. This will significantly increase the amount of time of your analysis."), _
               TL("Do you want to proceed?"))
            eRes = f.ShowDialog()
            ' GetValues overwrites bShowWarning from the dialog, so the choice to stop showing the
            ' warning is saved together with this answer.
            f.GetValues(bShowWarning)
            ' Only an explicit Yes counts as consent; any other dialog result is saved as Proceed
            ' = False.
            bProceed = (eRes = Windows.Forms.DialogResult.Yes)
            goGlobals.goIni.SaveData("DynOptPerformanceWarning", "ShowWarning", bShowWarning)
            goGlobals.goIni.SaveData("DynOptPerformanceWarning", "Proceed", bProceed)
            f.Dispose()
         End If

         ' The result is the inverse of consent: Yes gives False (go on) and No gives True (stop).
         Return Not bProceed

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try
   End Function
   ''' <summary>
   ''' Decides from nForwardTest whether a forward test combined with dynamic optimization is
   ''' active. A positive value gives True and zero gives False. A negative value means "use the
   ''' stored settings", checked against the profile's analyze settings.
   ''' </summary>
   Public Function HasDynamicOptimizationSetings(ByVal nForwardTest As Integer) As Boolean
      Const PROCEDURE_NAME As String = "frmTestSetting.HasDynamicOptimizationSetings"

      Dim sDiagnosticString As String = vbNullString

      Try

         If nForwardTest < 0 Then

            Dim oSettings As TypeAnalyzeSettings

            ' Passing Nothing, enuPeriodInvalid and 0 asks goProfile for the general analyze
            ' settings rather than those of one symbol or period.
            goProfile.GetAnalyzeSettings(Nothing, enuPeriodicity.enuPeriodInvalid, 0, oSettings)
            ' Both floating backtest and a positive forward-test length are needed. For example,
            ' -1 with bFloatingBacktest True and nLenFT 20 gives True, while nLenFT 0 gives False.
            If (oSettings.bFloatingBacktest AndAlso oSettings.nLenFT > 0) = False Then
               Return False
            End If

         ElseIf nForwardTest = 0 Then
            Return False
         End If

         Return True

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try
   End Function

   ''' <summary>
   ''' Gathers the symbols of every strategy into one array, in the order mcolStrategies.Values
   ''' yields them. Duplicates are kept, and a strategy that returns Nothing adds nothing.
   ''' </summary>
   Public Function GetBlockSymbols() As String() Implements IVBBaseBlock.GetBlockSymbols
      Const PROCEDURE_NAME As String = "GetBlockSymbols"

      Dim sDiagnosticString As String = vbNullString

      Try
         Dim sResult() As String

         Dim nResIdx As Integer
         nResIdx = 0
         ' Makes room for Count*15+1 entries, since ReDim takes an upper bound. All symbols
         ' together must fit, because CopyTo raises an exception when the target array is too
         ' small.
         ReDim sResult(mcolStrategies.Count * 15)

         For Each oStrategy As CStrategyMain In mcolStrategies.Values

            Dim sStratSymbols() As String = oStrategy.GetBlockSymbols
            If Not sStratSymbols Is Nothing Then
               sStratSymbols.CopyTo(sResult, nResIdx)
               ' nResIdx is both the next free slot and the running count, so after the loop it
               ' equals the number of symbols collected.
               nResIdx += sStratSymbols.Length
            End If

         Next

         ' Trims the buffer to the symbols actually copied. For example, 2 strategies give a
         ' buffer of 31; copying 3 and 4 symbols makes nResIdx 7, leaving 7 elements. With no
         ' symbols, ReDim to -1 gives an empty array, not Nothing.
         ReDim Preserve sResult(nResIdx - 1)
         Return sResult

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try
   End Function

   ''' <summary>
   ''' True as soon as any strategy analyzes across timeframes; False for an empty collection.
   ''' </summary>
   Public Function HasAnalysisAcrossMultipleTimeframes() As Boolean Implements IVBBaseBlock.HasAnalysisAcrossMultipleTimeframes
      Const PROCEDURE_NAME As String = "HasAnalysisAcrossMultipleTimeframes"

      Dim sDiagnosticString As String = vbNullString

      Try
         For Each oStrategy As CStrategyMain In mcolStrategies.Values
            If oStrategy.HasAnalysisAcrossMultipleTimeframes Then
               Return True
            End If
         Next
         Return False
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try
   End Function

   Public Overrides Function Name() As String
      Const PROCEDURE_NAME As String = "Name"
      Dim sDiagnosticString As String = vbNullString

      Try

         ' Uses the runtime type, so a derived class reports its own full type name without
         ' overriding this.
         Return Me.GetType().ToString()

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
      End Try
   End Function

   Public Overrides Function Description() As String
      Const PROCEDURE_NAME As String = "Description"
      Dim sDiagnosticString As String = vbNullString

      Try

         Return "Manages multiple strategies."

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
      End Try
   End Function

   Public Overrides Function LongDescription() As String
      Const PROCEDURE_NAME As String = "LongDescription"
      Dim sDiagnosticString As String = vbNullString

      Try

         Return "Manages multiple strategies, able to determine the best strategy."

      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
      End Try
   End Function

   Public Overrides ReadOnly Property Symbol() As String
      Get
         Const PROCEDURE_NAME As String = "Symbol"
         Dim sDiagnosticString As String = vbNullString

         Try
            ' The manager holds no symbol or timeframe of its own; those belong to the strategies
            ' it contains.
            Return ""
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property Timeframe() As Integer
      Get
         Const PROCEDURE_NAME As String = "TimeFrame"
         Dim sDiagnosticString As String = vbNullString

         Try
            Return 0
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' The manager reports no connections, tracks, vote or filters of its own at the block level.
   ''' </summary>
   Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
      Get
         Const PROCEDURE_NAME As String = "AcceptsMultipleConnections"
         Dim sDiagnosticString As String = vbNullString

         Try
            Return False
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property HasTracks() As Boolean
      Get
         Const PROCEDURE_NAME As String = "HasTracks"
         Dim sDiagnosticString As String = vbNullString

         Try
            Return False
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property HasVote() As Boolean
      Get
         Const PROCEDURE_NAME As String = "HasVote"
         Dim sDiagnosticString As String = vbNullString

         Try
            Return False
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property HasFilters() As Boolean
      Get
         Const PROCEDURE_NAME As String = "HasFilters"
         Dim sDiagnosticString As String = vbNullString

         Try
            Return False
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Combines the strategies' trainability. Any strategy with enuAITrainFull makes the result Full
   ''' at once. Otherwise any enuAITrainNone gives None, and if neither appears the result is the
   ''' enum's zero value. An empty collection also gives the zero value.
   ''' </summary>
   Public Overrides ReadOnly Property Trainable() As enuAITrain
      Get
         Const PROCEDURE_NAME As String = "Trainable"
         Dim sDiagnosticString As String = vbNullString

         Try
            Dim eRes As enuAITrain
            eRes = 0
            For Each oStrategy As CStrategyMain In mcolStrategies.Values
               ' Returning early is correct here, because Full outranks every other outcome and
               ' later strategies cannot change the answer.
               If oStrategy.Trainable = enuAITrain.enuAITrainFull Then
                  Return enuAITrain.enuAITrainFull
               ElseIf oStrategy.Trainable = enuAITrain.enuAITrainNone Then
                  eRes = enuAITrain.enuAITrainNone
               End If
            Next
            Return eRes
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property Dirty() As Boolean
      Get
         Const PROCEDURE_NAME As String = "Dirty"
         Dim sDiagnosticString As String = vbNullString

         Try

            ' Or, unlike OrElse, evaluates both Dirty properties, so moVote and moRanking must
            ' both be set. If either is Nothing, the exception goes through the filter.
            Return (moVote.Dirty Or moRanking.Dirty)
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Returns the latest date among the manager's own mdSettingsDate and every strategy's
   ''' SettingsDate. For example, a manager date of March 1 and strategy dates of February 10 and
   ''' March 5 give March 5. A change to any strategy's settings therefore moves the manager's date
   ''' forward.
   ''' </summary>
   Public Overrides ReadOnly Property SettingsDate() As Date Implements IStrategyManager.SettingsDate
      Get
         Const PROCEDURE_NAME As String = "SettingsDate"
         Dim sDiagnosticString As String = vbNullString

         Try
            Dim dSettingsDate As Date
            dSettingsDate = mdSettingsDate

            For Each oStratMain As CStrategyMain In mcolStrategies.Values
               If oStratMain.SettingsDate > dSettingsDate Then
                  dSettingsDate = oStratMain.SettingsDate
               End If
            Next
            Return dSettingsDate
         Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' True only when every strategy uses mechanical exits; the loop stops at the first one that
   ''' does not. An empty collection gives True.
   ''' </summary>
   Public Overrides Function MechanicalExits() As Boolean
      Const PROCEDURE_NAME As String = "MechanicalExits"
      Dim sDiagnosticString As String = vbNullString

      Try
         Dim bMech As Boolean
         bMech = True
         For Each oStratMain As CStrategyMain In mcolStrategies.Values
            If Not oStratMain.MechanicalExits Then
               bMech = False
               Exit For
            End If
         Next
         Return bMech
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try
   End Function

   ''' <summary>
   ''' True if any strategy uses options, found by stopping at the first match; an empty collection
   ''' gives False.
   ''' </summary>
   Public Overrides Function UsesOptions() As Boolean
      Const PROCEDURE_NAME As String = "UsesOptions"
      Dim sDiagnosticString As String = vbNullString

      Try
         For Each oStratMain As CStrategyMain In mcolStrategies.Values
            If oStratMain.UsesOptions Then
               Return True
            End If
         Next
         Return False
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sDiagnosticString)
         modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sDiagnosticString, False)
      End Try
   End Function

End Class
