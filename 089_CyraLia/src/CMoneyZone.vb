' Builds and drives a single Money Zone window for a host that calls it through
' IMoneyZoneModuleBase. ShowUI creates the window on first use, loading settings first, and then
' calls Analyze. Analyze fetches the symbol's records from goDataServer and computes one price
' scale over the union of the long, medium and short lookback ranges. It fills three plots in
' slots 0, 1 and 2 and hands them to the form together with this object. The field moFrm is the
' only link to the window; FormClosed clears it and saves settings, so the next ShowUI builds a
' fresh form.
Imports System.Windows.Forms
Imports System.Drawing
Imports ZenveLor
Imports VelnoMex
Imports VTProcess110
Imports VTIndi110
Imports VTPatternEngine110
Imports VTVotingEngine110

''' =========================================================================
''' <summary>
'''   Factory for Money Zone(TM) form.
''' </summary>
''' =========================================================================
<Microsoft.VisualBasic.ComClass("CAF3C7F6-E9AF-4BB4-809A-9C303F6B0AAB", "A1021769-C8F5-4B94-AB22-04D1AFEA8F4F")> _
Public Class CMoneyZone
    Implements IMoneyZoneModuleBase

#Region "--- Enumerations ---"
    ''' <summary>
    ''' Base INI section name. LoadSettings and SaveSettings append "_EOD" or "_RT" for the data
    ''' settings, so end-of-day and real-time modes keep separate values. Colors are stored under
    ''' this bare name, so both modes share them.
    ''' </summary>
    Friend Const SECTION = "Money Zone"
#End Region

#Region "--- Data Declarations ---"
    ''' --- Data Declarations ---
    Private moFrm As frmMoneyZone
    ''' <summary>
    ''' Stored by Initialize and handed to the form when ShowUI creates it. Calling Initialize
    ''' before ShowUI therefore takes effect only when the form is built.
    ''' </summary>
    Private mnParentHandle As Integer      'Default for positioning new forms
    ''' <summary>
    ''' Together with mnCompression, this picks which data series of the symbol GetMoneyZoneData
    ''' requests, checks and reads from the data server.
    ''' </summary>
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    ''' <summary>
    ''' This size and mnTPOUnit go to indMoneyZoneScale, which builds the price rows shared by all
    ''' three plots. MoneyZoneUnitToString gives the display text for the unit.
    ''' </summary>
    Private mfTPOSize As Single
    Private mnTPOUnit As enuMoneyZoneUnit
    ''' <summary>
    ''' The three lookbacks pair with the matching mnHistorical fields in
    ''' indDetermineMoneyZoneRecordRange to give each plot its record range. Index 0 is long term, 1
    ''' is medium term and 2 is short term.
    ''' </summary>
    Private mnLookbackLongTerm As Integer
    Private mnLookbackMediumTerm As Integer
    Private mnLookbackShortTerm As Integer
    Private mnHistoricalLongTerm As enuMoneyZoneHistorical
    Private mnHistoricalMediumTerm As enuMoneyZoneHistorical
    Private mnHistoricalShortTerm As enuMoneyZoneHistorical
    ''' <summary>
    ''' The color fields are only stored here, loaded and saved under the bare SECTION. The setters
    ''' change them without touching the form or the INI file until SaveSettings runs.
    ''' </summary>
    Private moColorValueLine As Color
    Private moColorValueArea As Color
    Private moColorNormal As Color
    Private moColorBackground As Color
    Private moColorDivider As Color
    Private moColorTitle As Color
    Private moColorLabel As Color
    Private moColorLabelBackground As Color
    Private moColorPriceBarEdgeUp As Color
    Private moColorPriceBarEdgeDown As Color
    Private moColorVAPOutline As Color
#End Region

#Region "--- Addin Functions ---"
    ''' ========================================================================
    '''  Function:   Initialize
    '''
    ''' Parameters:  Parent handle, load settings (Boolean)
    ''' ========================================================================
    Public Sub Initialize(ByVal nParentHandle As Integer, _
                          ByVal bLoadSettings As Boolean) Implements IMoneyZoneModuleBase.Initialize

        ' Every public routine follows this pattern. An exception is caught only when
        ' FilterNativeException accepts it, and it is then logged, not rethrown; otherwise it
        ' propagates to the caller.
        Const sPROC As String = "Initialize"

        Dim sError As String = String.Empty

        Try
            ' The handle is kept even when no form exists yet, because ShowUI passes it to the new
            ' form.
            mnParentHandle = nParentHandle
            If Not moFrm Is Nothing Then
                'Make the form's owner = parent handle
                SetWindowLong(moFrm.Handle.ToInt32, GWL_HWNDPARENT, nParentHandle)
            End If
            ' Settings can also be loaded later. ShowUI calls LoadSettings again each time it
            ' creates a form, which replaces any property values set while no form was open.
            If bLoadSettings Then LoadSettings()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Sub

    ''' ========================================================================
    '''  Function:   Analyze
    '''
    ''' Parameters:  Symbol to analyze, reload data (Boolean)
    ''' ========================================================================
    Public Sub Analyze(ByVal sSymbol As String, _
                       ByVal sCountry As String, _
                       ByVal sExchange As String, _
                       ByVal nSymbolType As enuSymbolType, _
                       ByVal bReloadData As Boolean) Implements IMoneyZoneModuleBase.Analyze

        ' Recomputes all three Money Zone plots for the symbol and pushes them into the open form.
        ' bReloadData decides whether data already loaded for the current periodicity and
        ' compression is refreshed first.
        Const sPROC As String = "Analyze"

        Dim sError As String = String.Empty

        ' These arrays and lists are filled entirely by GetMoneyZoneData through ByRef. Each array
        ' holds three slots, one per lookback term.
        Dim nValueRangeLow() As Integer
        Dim nValueLine() As Integer
        Dim nValueRangeHigh() As Integer
        Dim nStartRec() As Integer
        Dim nEndRec() As Integer

        Dim asTitle() As String
        Dim colRange As SortedList(Of Integer, Single())
        Dim colTicks As SortedList(Of Integer, Single())
        Dim colVAPTicks As SortedList(Of Integer, Single())
        Dim oDP As COTDPBase
        Dim sName As String
        Try
            ' With no open form there is nothing to draw, so Analyze called before ShowUI does no
            ' work.
            If moFrm Is Nothing Then Exit Sub
            ' The busy cursor is paired with Done in the inner Finally, so it is restored even
            ' when the computation throws.
            goMouse.Busy()
            Try
                GetMoneyZoneData(sSymbol, sCountry, sExchange, nSymbolType, bReloadData, sName, oDP, asTitle, colRange, colTicks, colVAPTicks, nValueRangeLow, nValueLine, nValueRangeHigh, nStartRec, nEndRec)
                ' The form is updated even after an early exit inside GetMoneyZoneData. In that
                ' case it receives empty lists, three-slot arrays with no values, and possibly no
                ' data object.
                moFrm.UpdateInfo(oDP, sName, Me, asTitle, colRange, colTicks, colVAPTicks, nValueRangeLow, nValueLine, nValueRangeHigh, nStartRec, nEndRec)
            Finally
                goMouse.Done()
            End Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the Money Zone window for the symbol, creating it on first use, and then analyzes the
    ''' symbol without forcing a data reload.
    ''' </summary>
    Public Sub ShowUI(ByVal sSymbol As String, _
                      ByVal sCountry As String, _
                      ByVal sExchange As String, _
                      ByVal nSymbolType As enuSymbolType) Implements IMoneyZoneModuleBase.ShowUI

        Const sPROC As String = "ShowUI"

        Dim sError As String = String.Empty

        Try
            ' Settings are loaded before the form exists and before the first Analyze, which reads
            ' the periodicity, lookback and increment fields.
            If moFrm Is Nothing Then
                LoadSettings()
                moFrm = New frmMoneyZone
                moFrm.Initialize(mnParentHandle)
                ' The handler lets this object notice when the user closes the window. It then
                ' drops its reference and saves settings.
                AddHandler moFrm.FormClosed, AddressOf FormClosed
            End If
            ' On an existing form this only reshows it. The settings and handler set up at
            ' creation stay in place.
            moFrm.Show()

            ' Reload is False here, so data already loaded for this periodicity and compression is
            ' reused as is.
            Analyze(sSymbol, sCountry, sExchange, nSymbolType, False)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Sub

    ''' ========================================================================
    '''  Function:   Dispose
    '''
    '''   Purpose:   Close the form, if open
    ''' 
    ''' Parameters:  N/A
    ''' ========================================================================
    Public Sub Dispose() Implements IMoneyZoneModuleBase.Dispose

        ' Closing the form raises FormClosed. That handler clears moFrm and saves settings, so
        ' Dispose relies on it for cleanup rather than doing it here.
        Const sPROC As String = "Dispose"

        Dim sError As String = String.Empty

        Try
            If moFrm IsNot Nothing Then
                moFrm.Close()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Sub

    ''' ========================================================================
    '''  Function:   FormClosed
    '''
    '''   Purpose:   Our form is closing: update settings.
    ''' 
    ''' Parameters: (not used)
    ''' ========================================================================
    Private Sub FormClosed(ByVal sender As Object, _
                           ByVal e As System.Windows.Forms.FormClosedEventArgs)

        ' Runs when the form closes, from the user or from Dispose. The guard makes a second call
        ' after moFrm is cleared do nothing.
        Const sPROC As String = "FormClosed"

        Dim sError As String = String.Empty

        Try
            If moFrm Is Nothing Then Exit Sub

            ' The handler is detached before the reference is dropped, so the closed form no
            ' longer holds a delegate back to this object.
            RemoveHandler moFrm.FormClosed, AddressOf FormClosed

            ' Clearing the reference is what makes the next ShowUI build a new form, and makes
            ' Analyze and Initialize skip the form until then.
            moFrm = Nothing
            SaveSettings()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            ' Unlike the other handlers, this one passes True as the last LogError argument.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, True)
        End Try

    End Sub
#End Region

#Region "--- Save/Load settings ---"
    ''' ========================================================================
    '''   Routine:  LoadSettings
    ''' ========================================================================
    Public Sub LoadSettings()

        ' Reads every setting from the INI through goGlobals.goIni, with a default for each key
        ' that is absent. Data settings depend on the current data mode; colors do not.
        Const sPROC As String = "LoadSettings"

        Dim sError As String = String.Empty
        Dim S As String

        Try
            ' For example, with goDataServer.EOD set the section is "Money Zone_EOD", and
            ' otherwise it is "Money Zone_RT".
            S = SECTION & TIIf(goDataServer.EOD, "_EOD", "_RT")

            If goDataServer.EOD Then
                ' End-of-day defaults are periodicity 2 and compression 1.
                mnPeriodicity = goGlobals.goIni.LoadData(S, "Periodicity", 2)
                mnCompression = goGlobals.goIni.LoadData(S, "Compression", 1)
            Else
                ' Real-time defaults are minute bars with compression 5.
                mnPeriodicity = goGlobals.goIni.LoadData(S, "Periodicity", enuPeriodicity.enuPeriodMinutes)
                mnCompression = goGlobals.goIni.LoadData(S, "Compression", 5)
            End If
            ' By default each increment is 1.0 with the unit ticks per increment.
            mfTPOSize = goGlobals.goIni.LoadData(S, "IncrementSize", 1.0F)
            mnTPOUnit = goGlobals.goIni.LoadData(S, "IncrementUnit", enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement)

            ' Defaults are 60, 20 and 5 periods in end-of-day mode, and 5, 3 and 1 in real-time
            ' mode. The choice follows goDataServer.EOD.
            mnLookbackLongTerm = goGlobals.goIni.LoadData(S, "PeriodsLongTerm", _
                                                          TIIf(goDataServer.EOD, 60, 5))
            mnLookbackMediumTerm = goGlobals.goIni.LoadData(S, "PeriodsMediumTerm", _
                                                            TIIf(goDataServer.EOD, 20, 3))
            mnLookbackShortTerm = goGlobals.goIni.LoadData(S, "PeriodsShortTerm", _
                                                           TIIf(goDataServer.EOD, 5, 1))

            ' By default the long and medium plots use enuHistorical and the short plot uses
            ' enuCurrent. GetMoneyZoneDataByLookbackPeriod builds the titles from these.
            mnHistoricalLongTerm = goGlobals.goIni.LoadData(S, "HistoricalLong", enuMoneyZoneHistorical.enuHistorical)
            mnHistoricalMediumTerm = goGlobals.goIni.LoadData(S, "HistoricalMedium", enuMoneyZoneHistorical.enuHistorical)
            mnHistoricalShortTerm = goGlobals.goIni.LoadData(S, "HistoricalShort", enuMoneyZoneHistorical.enuCurrent)

            ' The color keys are read from the bare SECTION, so one set of colors serves both data
            ' modes.
            moColorNormal = goGlobals.goIni.LoadData(SECTION, "ColorNormal", Color.AliceBlue)
            moColorValueArea = goGlobals.goIni.LoadData(SECTION, "ColorValueArea", Color.DarkGreen)
            moColorValueLine = goGlobals.goIni.LoadData(SECTION, "ColorValueLine", Color.Coral)
            moColorBackground = goGlobals.goIni.LoadData(SECTION, "ColorBackground", Color.AntiqueWhite)
            moColorDivider = goGlobals.goIni.LoadData(SECTION, "ColorDivider", Color.DarkRed)
            moColorTitle = goGlobals.goIni.LoadData(SECTION, "ColorTitle", Color.DarkBlue)
            moColorLabel = goGlobals.goIni.LoadData(SECTION, "ColorLabel", Color.DarkBlue)
            moColorLabelBackground = goGlobals.goIni.LoadData(SECTION, "ColorLabelBackground", Color.White)
            moColorPriceBarEdgeUp = goGlobals.goIni.LoadData(SECTION, "ColorPriceBarEdgeUp", Color.Black)
            moColorPriceBarEdgeDown = goGlobals.goIni.LoadData(SECTION, "ColorPriceBarEdgeDown", Color.Black)
            moColorVAPOutline = goGlobals.goIni.LoadData(SECTION, "ColorVAPOutline", Color.Blue)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Sub

    ''' ========================================================================
    '''   Routine:  SaveSettings
    ''' ========================================================================
    Public Sub SaveSettings()

        ' Writes every field back under the same keys LoadSettings reads. The key names in both
        ' routines must stay in step, or saved values will not be found on the next load.
        Const sPROC As String = "SaveSettings"

        Dim sError As String = String.Empty
        Dim S As String

        Try
            ' The section is worked out at save time. If goDataServer.EOD has changed since
            ' loading, the values are written to the section of the current mode.
            S = SECTION & TIIf(goDataServer.EOD, "_EOD", "_RT")

            ' Enumerations and the Short compression are stored as Integer, and LoadSettings
            ' converts them back when assigning to the typed fields.
            goGlobals.goIni.SaveData(S, "Periodicity", CInt(mnPeriodicity))
            goGlobals.goIni.SaveData(S, "Compression", CInt(mnCompression))
            goGlobals.goIni.SaveData(S, "IncrementSize", mfTPOSize)
            goGlobals.goIni.SaveData(S, "IncrementUnit", CInt(mnTPOUnit))

            goGlobals.goIni.SaveData(S, "PeriodsLongTerm", mnLookbackLongTerm)
            goGlobals.goIni.SaveData(S, "PeriodsMediumTerm", mnLookbackMediumTerm)
            goGlobals.goIni.SaveData(S, "PeriodsShortTerm", mnLookbackShortTerm)

            goGlobals.goIni.SaveData(S, "HistoricalLong", CInt(mnHistoricalLongTerm))
            goGlobals.goIni.SaveData(S, "HistoricalMedium", CInt(mnHistoricalMediumTerm))
            goGlobals.goIni.SaveData(S, "HistoricalShort", CInt(mnHistoricalShortTerm))

            ' Colors go to the shared SECTION, matching where LoadSettings reads them.
            goGlobals.goIni.SaveData(SECTION, "ColorNormal", moColorNormal)
            goGlobals.goIni.SaveData(SECTION, "ColorValueArea", moColorValueArea)
            goGlobals.goIni.SaveData(SECTION, "ColorValueLine", moColorValueLine)
            goGlobals.goIni.SaveData(SECTION, "ColorBackground", moColorBackground)
            goGlobals.goIni.SaveData(SECTION, "ColorDivider", moColorDivider)
            goGlobals.goIni.SaveData(SECTION, "ColorTitle", moColorTitle)
            goGlobals.goIni.SaveData(SECTION, "ColorLabel", moColorLabel)
            goGlobals.goIni.SaveData(SECTION, "ColorLabelBackground", moColorLabelBackground)
            goGlobals.goIni.SaveData(SECTION, "ColorPriceBarEdgeUp", moColorPriceBarEdgeUp)
            goGlobals.goIni.SaveData(SECTION, "ColorPriceBarEdgeDown", moColorPriceBarEdgeDown)
            goGlobals.goIni.SaveData(SECTION, "ColorVAPOutline", moColorVAPOutline)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try

    End Sub

    ''' ========================================================================
    '''   Routine: ColorValueArea Get/Set
    ''' ========================================================================
    Public Property ColorValueArea() As Color
        Get
            ' Like the other wrapped getters, if an exception is caught and logged this returns
            ' the default value, here an empty Color, because the Catch block does not return.
            Const sPROC As String = "get_ColorValueArea"

            Dim sError As String = String.Empty

            Try
                Return moColorValueArea

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            ' The new color is not saved until SaveSettings runs when the form closes.
            moColorValueArea = oColor
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  ColorValueLine Get/Set
    ''' ========================================================================
    Public Property ColorValueLine() As Color
        Get
            Const sPROC As String = "get_ColorValueLine"

            Dim sError As String = String.Empty

            Try
                Return moColorValueLine

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorValueLine = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is AliceBlue.
    ''' </summary>
    Public Property ColorNormal() As Color
        Get
            Const sPROC As String = "get_ColorNormal"

            Dim sError As String = String.Empty

            Try
                Return moColorNormal

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorNormal = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is AntiqueWhite.
    ''' </summary>
    Public Property ColorBackGround() As Color
        Get
            Const sPROC As String = "get_ColorBackGround"

            Dim sError As String = String.Empty

            Try
                Return moColorBackground

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorBackground = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is DarkRed.
    ''' </summary>
    Public Property ColorDivider() As Color
        Get
            Const sPROC As String = "get_ColorDivider"

            Dim sError As String = String.Empty

            Try
                Return moColorDivider

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorDivider = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is DarkBlue, the same as ColorLabel.
    ''' </summary>
    Public Property ColorTitle() As Color
        Get
            Const sPROC As String = "get_ColorTitle"

            Dim sError As String = String.Empty

            Try
                Return moColorTitle

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorTitle = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is DarkBlue.
    ''' </summary>
    Public Property ColorLabel() As Color
        Get
            Const sPROC As String = "get_ColorLabel"

            Dim sError As String = String.Empty

            Try
                Return moColorLabel

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorLabel = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is White.
    ''' </summary>
    Public Property ColorLabelBackground() As Color
        Get
            Const sPROC As String = "get_ColorLabelBackground"

            Dim sError As String = String.Empty

            Try
                Return moColorLabelBackground

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorLabelBackground = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is Black, the same as ColorPriceBarEdgeDown.
    ''' </summary>
    Public Property ColorPriceBarEdgeUp() As Color
        Get
            Const sPROC As String = "get_ColorPriceBarEdgeUp"

            Dim sError As String = String.Empty

            Try
                Return moColorPriceBarEdgeUp

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorPriceBarEdgeUp = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is Black.
    ''' </summary>
    Public Property ColorPriceBarEdgeDown() As Color
        Get
            Const sPROC As String = "get_ColorPriceBarEdgeDown"

            Dim sError As String = String.Empty

            Try
                Return moColorPriceBarEdgeDown

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorPriceBarEdgeDown = oColor
        End Set
    End Property

    ''' <summary>
    ''' Default in LoadSettings is Blue.
    ''' </summary>
    Public Property ColorVAPOutline() As Color
        Get
            Const sPROC As String = "get_ColorVAPOutline"

            Dim sError As String = String.Empty

            Try
                Return moColorVAPOutline

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal oColor As Color)
            moColorVAPOutline = oColor
        End Set
    End Property

#End Region

#Region "--- Property Get/Set for Configuration ---"
    ''' ========================================================================
    '''   Routine:  Periodicity
    ''' ========================================================================
    Public Property Periodicity() As enuPeriodicity
        Get
            ' The periodicity chooses which loaded series GetMoneyZoneData asks for, so a change
            ' takes effect on the next Analyze.
            Const sPROC As String = "get_Periodicity"

            Dim sError As String = String.Empty

            Try
                Return mnPeriodicity

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal nPeriodicity As enuPeriodicity)
            ' Setting this does not reload data. The next Analyze requests the series for the new
            ' periodicity if it is not loaded yet.
            mnPeriodicity = nPeriodicity
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  Compression
    ''' ========================================================================
    Public Property Compression() As Short
        Get
            Const sPROC As String = "get_Compression"

            Dim sError As String = String.Empty

            Try
                Return mnCompression

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal nCompression As Short)
            ' Along with Periodicity, this keys the data-loaded checks and the DPObject lookup in
            ' GetMoneyZoneData.
            mnCompression = nCompression
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  TPOSize
    ''' ========================================================================
    Public Property TPOSize() As Single
        Get
            Const sPROC As String = "get_TPOSize"

            Dim sError As String = String.Empty

            Try
                Return mfTPOSize

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal fTPOSize As Single)
            ' Used with TPOUnit by indMoneyZoneScale on the next Analyze, so a change alters the
            ' price rows of all three plots at once.
            mfTPOSize = fTPOSize
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  TPOUnit
    ''' ========================================================================
    Public Property TPOUnit() As enuMoneyZoneUnit
        Get
            Const sPROC As String = "get_TPOUnit"

            Dim sError As String = String.Empty

            Try
                Return mnTPOUnit

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal nTPOUnit As enuMoneyZoneUnit)
            mnTPOUnit = nTPOUnit
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  MoneyZoneUnitToString
    ''' ========================================================================
    Public Shared Function MoneyZoneUnitToString(ByVal nUnit As enuMoneyZoneUnit) As String

        Const sPROC As String = "MoneyZoneUnitToString"

        Dim sError As String = String.Empty

        Try
            ' Both enuMoneyZoneUnitNone and any value not listed give an empty string. A caller
            ' cannot tell them apart from the result.
            Select Case nUnit
                Case enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement
                    Return "Ticks Per Increment"
                Case enuMoneyZoneUnit.enuMoneyZoneUnitPointsPerIncrement
                    Return "Points Per Increment"
                Case enuMoneyZoneUnit.enuMoneyZoneUnitIncrements
                    Return "Increments"
                Case enuMoneyZoneUnit.enuMoneyZoneUnitNone
                    Return ""
                Case Else
                    Return ""
            End Select

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' ========================================================================
    '''   Routine:  LookbackLongTerm
    ''' ========================================================================
    Public Property LookbackLongTerm() As Integer
        Get
            Const sPROC As String = "get_LookbackLongTerm"

            Dim sError As String = String.Empty

            Try
                ' A change here alters the long-term plot in slot 0, and can widen or narrow the
                ' shared scale range, on the next Analyze.
                Return mnLookbackLongTerm

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal nLookbackLongTerm As Integer)
            mnLookbackLongTerm = nLookbackLongTerm
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  LookbackMediumTerm
    ''' ========================================================================
    Public Property LookbackMediumTerm() As Integer
        Get
            ' Unlike the long-term getter, this one has no exception wrapper because it only reads
            ' the field.
            Return mnLookbackMediumTerm
        End Get

        Set(ByVal nLookbackMediumTerm As Integer)
            mnLookbackMediumTerm = nLookbackMediumTerm
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  LookbackShortTerm
    ''' ========================================================================
    Public Property LookbackShortTerm() As Integer
        Get
            ' Used for the short-term plot in slot 2.
            Return mnLookbackShortTerm
        End Get

        Set(ByVal nLookbackShortTerm As Integer)
            mnLookbackShortTerm = nLookbackShortTerm
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  HistoricalLongTerm
    ''' ========================================================================
    Public Property HistoricalLongTerm() As enuMoneyZoneHistorical
        Get
            Const sPROC As String = "get_HistoricalLongTerm"

            Dim sError As String = String.Empty

            Try
                ' Paired with LookbackLongTerm. It also picks the wording of the slot 0 title.
                Return mnHistoricalLongTerm

            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get

        Set(ByVal nHistoricalLongTerm As enuMoneyZoneHistorical)
            mnHistoricalLongTerm = nHistoricalLongTerm
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  HistoricalMediumTerm
    ''' ========================================================================
    Public Property HistoricalMediumTerm() As enuMoneyZoneHistorical
        Get
            ' Used for slot 1 in both the range calculation and the title.
            Return mnHistoricalMediumTerm
        End Get

        Set(ByVal nHistoricalMediumTerm As enuMoneyZoneHistorical)
            mnHistoricalMediumTerm = nHistoricalMediumTerm
        End Set
    End Property

    ''' ========================================================================
    '''   Routine:  HistoricalShortTerm
    ''' ========================================================================
    Public Property HistoricalShortTerm() As enuMoneyZoneHistorical
        Get
            ' Defaults to enuCurrent, which gives the title "Current Money Zone" with no lookback
            ' count.
            Return mnHistoricalShortTerm
        End Get

        Set(ByVal nHistoricalShortTerm As enuMoneyZoneHistorical)
            mnHistoricalShortTerm = nHistoricalShortTerm
        End Set
    End Property

#End Region

#Region "--- Helper Functions ---"
    ''' ========================================================================
    '''   Routine:  GetMoneyZoneData
    '''   Purpose:  Compute Money Zone data, for drawing.
    ''' ========================================================================
    Private Sub GetMoneyZoneData(ByVal sSymbol As String, _
                                 ByVal sCountry As String, _
                                 ByVal sExchange As String, _
                                 ByVal nSymbolType As enuSymbolType, _
                                 ByVal bReloadData As Boolean, _
                                 ByRef sName As String, _
                                 ByRef oDP As COTDPBase, _
                                 ByRef asTitle() As String, _
                                 ByRef colRange As SortedList(Of Integer, Single()), _
                                 ByRef colTicks As SortedList(Of Integer, Single()), _
                                 ByRef colVAPTicks As SortedList(Of Integer, Single()), _
                                 ByRef anValueRangeLow() As Integer, _
                                 ByRef anValueLine() As Integer, _
                                 ByRef anValueRangeHigh() As Integer, _
                                 ByRef anStartRec() As Integer, _
                                 ByRef anEndRec() As Integer)

        ' Fills every ByRef output for one symbol: its name, a working data object, and per-slot
        ' titles, scale rows, TPO values, volume values, value range bounds and record ranges.
        ' Slot 0 is long term, 1 medium and 2 short. Any early exit still leaves the outputs
        ' initialized.
        Dim afTpoScale() As Single
        Dim bOK As Boolean
        Dim nRangeEnd As Integer, nRangeStart As Integer
        Dim nLongTermStart As Integer, nMediumTermStart As Integer, nShortTermStart As Integer
        Dim nLongTermEnd As Integer, nMediumTermEnd As Integer, nShortTermEnd As Integer
        Dim rdp As CRTData
        Dim oIndiLib As New CIndicatorLib
        Dim oSymbol As CSymbol

        ' Outputs are reset first so that every early exit returns a consistent empty state
        ' instead of values from an earlier call.
        oDP = Nothing
        sName = ""

        ' ReDim with an upper bound of 2 gives three new slots, indices 0 to 2, one for each
        ' lookback term.
        ReDim asTitle(2)
        ReDim anValueRangeLow(2)
        ReDim anValueRangeHigh(2)
        ReDim anValueLine(2)
        ReDim anStartRec(2)
        ReDim anEndRec(2)

        ' New lists are required on each call because GetMoneyZoneDataByLookbackPeriod uses Add. A
        ' list reused from an earlier run would already hold keys 0 to 2 and throw.
        colRange = New SortedList(Of Integer, Single())
        colTicks = New SortedList(Of Integer, Single())
        colVAPTicks = New SortedList(Of Integer, Single())

        ' An empty symbol returns the empty outputs without taking a data reference. sSymbol must
        ' not be Nothing, because Length is read directly.
        If (sSymbol.Length = 0) Then Exit Sub

        oSymbol = New CSymbol
        ' The symbol object is built only to supply the display name returned in sName.
        oSymbol.INSSymbol_Initialize(sSymbol, sCountry, sExchange, nSymbolType, "CMoneyZone.GetMoneyZoneData")
        sName = oSymbol.Name
        Try
            ' Every reference obtained here is released by FreeReference in the Finally block,
            ' including on every early exit below.
            rdp = goDataServer.GetReference(sSymbol, sCountry, sExchange, nSymbolType, Nothing)
            ' Data already loaded for this periodicity and compression is reused and reloaded only
            ' when the caller asks for it. Otherwise it is requested from the symbol's data source,
            ' as a chart requests it.
            If rdp.DataLoadDonePC(mnPeriodicity, mnCompression) AndAlso rdp.InitialDataLoadedPC(mnPeriodicity, mnCompression) Then
                '=== Already loaded, update if asked for
                If (bReloadData = True) Then
                    ' Only an explicit reload request refreshes data that is already complete for
                    ' this periodicity and compression.
                    rdp.ReloadData(False, False)
                End If

            Else
                '=== Not loaded, do it
                rdp.RequestAllMissingData(False, 0, True, True)
            End If

            '=== Restore the major data type to trading/index instead of market
            '=== when returning selected data
            goProcess.ProcessMajor = ""

            ' The symbol object is needed only for its name, so it is released before the data is
            ' read.
            oSymbol.Dispose()

            ' The data object is looked up by the current periodicity and compression, the same
            ' pair used for the loaded checks above.
            oDP = rdp.DPObject(mnPeriodicity, mnCompression)

            ' At least two records are needed. With fewer, the caller gets the empty outputs
            ' together with whatever object was found.
            If (oDP Is Nothing) OrElse (oDP.NumRec <= 1) Then Exit Sub

            ' Everything below works on the object returned by Copy, and that is the object handed
            ' back to the caller. The reference to rdp is released when this routine ends.
            oDP = oDP.Copy()

            '== Determine record ranges to process and the set of records to show
            oIndiLib.indDetermineMoneyZoneRecordRange(oDP, mnLookbackLongTerm, mnHistoricalLongTerm, oDP.NumRec, nLongTermStart, nLongTermEnd)
            ' Each term's range comes from its own lookback and historical mode, measured against
            ' the full record count.
            oIndiLib.indDetermineMoneyZoneRecordRange(oDP, mnLookbackMediumTerm, mnHistoricalMediumTerm, oDP.NumRec, nMediumTermStart, nMediumTermEnd)
            oIndiLib.indDetermineMoneyZoneRecordRange(oDP, mnLookbackShortTerm, mnHistoricalShortTerm, oDP.NumRec, nShortTermStart, nShortTermEnd)

            ' The union of the three ranges is covered so one scale fits every plot. For example,
            ' ranges 40–99, 80–99 and 95–99 give start 40 and end 99.
            nRangeStart = System.Math.Min(nLongTermStart, System.Math.Min(nMediumTermStart, nShortTermStart))
            nRangeEnd = System.Math.Max(nLongTermEnd, System.Math.Max(nMediumTermEnd, nShortTermEnd))

            '== Compute the Money Zone scale for ALL time periods
            bOK = oIndiLib.indMoneyZoneScale(oDP, nRangeStart, nRangeEnd, mfTPOSize, mnTPOUnit, _
                                                   afTpoScale)

            '== Compute the Money Zone ranges for the individual periods

            If (bOK) Then
                ' A missing or empty scale leaves all three slots without plots, titles or record
                ' ranges.
                If (afTpoScale Is Nothing) Then Exit Sub
                If (afTpoScale.Length <= 0) Then Exit Sub

                ' Slots are filled in the order 0, 1 and 2, each from its own lookback and
                ' historical setting.
                GetMoneyZoneDataByLookbackPeriod(0, mnLookbackLongTerm, mnHistoricalLongTerm, afTpoScale, oDP, oIndiLib, _
                                                 asTitle, colRange, colTicks, colVAPTicks, anValueRangeLow, anValueLine, anValueRangeHigh, _
                                                 anStartRec, anEndRec)
                GetMoneyZoneDataByLookbackPeriod(1, mnLookbackMediumTerm, mnHistoricalMediumTerm, afTpoScale, oDP, oIndiLib, _
                                                 asTitle, colRange, colTicks, colVAPTicks, anValueRangeLow, anValueLine, anValueRangeHigh, _
                                                 anStartRec, anEndRec)
                GetMoneyZoneDataByLookbackPeriod(2, mnLookbackShortTerm, mnHistoricalShortTerm, afTpoScale, oDP, oIndiLib, _
                                                 asTitle, colRange, colTicks, colVAPTicks, anValueRangeLow, anValueLine, anValueRangeHigh, _
                                                 anStartRec, anEndRec)
            End If

        Finally
            ' rdp is Nothing only if GetReference did not return, in which case there is no
            ' reference to free.
            If Not rdp Is Nothing Then
                goDataServer.FreeReference(rdp, Nothing)
            End If
        End Try

    End Sub

    ''' ========================================================================
    '''   Routine:  GetMoneyZoneDataByLookbackPeriod
    '''   Purpose:  Computes Money Zone data for a given lookback period.
    '''
    '''      Notes: Assumes that EXTERNALLY the oIndiLib and oDP have been
    '''             set correctly and had the memory needed initialized.
    ''' ========================================================================
    Private Shared Function GetMoneyZoneDataByLookbackPeriod(ByVal nPlotID As Integer, _
                                                             ByVal nLookback As Integer, _
                                                             ByVal nHistorical As enuMoneyZoneHistorical, _
                                                             ByVal afTPOScale() As Single, _
                                                             ByVal oDP As COTDPBase, _
                                                             ByVal oIndiLib As CIndicatorLib, _
                                                             ByRef asTitle() As String, _
                                                             ByRef colRange As SortedList(Of Integer, Single()), _
                                                             ByRef colTicks As SortedList(Of Integer, Single()), _
                                                             ByRef colVAPTicks As SortedList(Of Integer, Single()), _
                                                             ByRef anValueRangeLow() As Integer, _
                                                             ByRef anValueLine() As Integer, _
                                                             ByRef anValueRangeHigh() As Integer, _
                                                             ByRef anStartRec() As Integer, _
                                                             ByRef anEndRec() As Integer) As Integer

        ' Fills one slot, nPlotID, with its record range, title, TPO values, volume-at-price
        ' values and value range bounds. It uses the shared scale built by GetMoneyZoneData, and
        ' returns the start record of the range. Each slot ID must be filled only once per set of
        ' lists.
        Dim adteDate() As Date = oDP.ArrDate
        Dim bOK As Boolean
        Dim afTPODataVal() As Single
        Dim afVolData() As Single
        Dim fValueMax As Single, fValueMin As Single, fVolMax As Single
        Dim nValueLow As Integer, nValueHigh As Integer, nValueLine As Integer
        Dim nRangeEnd As Integer, nRangeStart As Integer

        '== Determine the current record in the set AND the record ranges 
        '== to process and the set of records to show for this lookback.
        oIndiLib.indDetermineMoneyZoneRecordRange(oDP, nLookback, nHistorical, _
                                                       oDP.NumRec, nRangeStart, nRangeEnd)
        ' The range is worked out again here for this slot alone, and stored so the form knows
        ' which records each plot covers.
        anStartRec(nPlotID) = nRangeStart
        anEndRec(nPlotID) = nRangeEnd

        ' There is no Case Else. For any other mode the title stays unset, and the next step
        ' leaves only the date line in it.
        Select Case nHistorical
            Case enuMoneyZoneHistorical.enuHistorical
                ' For example, a lookback of 60 with enuHistorical gives "60 Day Money Zone",
                ' followed by the date range on a second line.
                asTitle(nPlotID) = CStr(nLookback) & " Day Money Zone"
            Case enuMoneyZoneHistorical.enuAll
                asTitle(nPlotID) = CStr(nLookback) & " Day + Current Money Zone"
            Case enuMoneyZoneHistorical.enuCurrent
                asTitle(nPlotID) = "Current Money Zone"
        End Select
        If oDP.Periodicity = enuPeriodicity.enuPeriodMinutes Then
            ' Minute data adds the time with AM/PM to both ends of the range; other periodicities
            ' show the month/day/year date only.
            asTitle(nPlotID) &= vbNewLine & Format(oDP.Date(nRangeStart), "M/d/yyyy h:mm tt") & " - " & Format(oDP.Date(nRangeEnd), "M/d/yyyy h:mm tt")
        Else
            asTitle(nPlotID) &= vbNewLine & Format(oDP.Date(nRangeStart), "M/d/yyyy") & " - " & Format(oDP.Date(nRangeEnd), "M/d/yyyy")
        End If

        '== Compute the TPO values for the given lookback and scale
        bOK = oIndiLib.indMoneyZoneData(oDP, nRangeStart, nRangeEnd, afTPOScale, _
                                             afTPODataVal, fValueMax, fValueMin, fVolMax, _
                                             nValueLow, nValueLine, nValueHigh)

        ' == Volume at price
        oIndiLib.indMoneyZoneVolumeData(oDP, nRangeStart, nRangeEnd, afTPOScale, _
                                             afVolData, 0, 0, 0)

        If Not bOK Then
            '== Failed...nuke it
            afTPOScale = Nothing
            ' On failure the slot still gets entries, holding Nothing, so each key from 0 to 2 is
            ' present for the form. afTPOScale is passed ByVal, so clearing it here does not clear
            ' the scale that the later slots use.
            afTPODataVal = Nothing
            afVolData = Nothing
        End If
        ' SortedList.Add throws on a key that already exists, which is why each slot ID may be
        ' added only once per list.
        colRange.Add(nPlotID, afTPOScale)
        colTicks.Add(nPlotID, afTPODataVal)
        colVAPTicks.Add(nPlotID, afVolData)
        ' The value range bounds are stored even when the TPO step failed, using whatever
        ' indMoneyZoneData left in them.
        anValueRangeLow(nPlotID) = nValueLow
        anValueLine(nPlotID) = nValueLine
        anValueRangeHigh(nPlotID) = nValueHigh

        ' The start record is also stored in anStartRec, so the same value is available through
        ' the ByRef arrays.
        Return nRangeStart
    End Function
#End Region
End Class
