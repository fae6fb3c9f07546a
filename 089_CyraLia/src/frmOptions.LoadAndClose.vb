' Sets up the options form when it opens and remembers the last tab shown when it closes. Load
' picks which frames and tabs are shown from a "FilterOptions" marker file next to the application
' and from security flags, calls LoadOptions, then hides and repositions controls and sizes the
' form. The selected tab index is stored under "LastTabDisplayed" on close and restored on the
' next load.
Option Strict Off
Option Explicit On 

Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports CyraLia.modAppGlobals
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modAppUtils
Imports VelnoMex.NumericTextBoxHelper
Imports VTPatternEngine110
Imports VTIndicators110.clsPatternEngInd
Imports VTIndicators110.clsSignals

Partial Public Class frmOptions
    Inherits frmBase

#Region " Windows Form Designer generated code "

#End Region

    Private Sub frmOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim sNativeStackTrace As String = String.Empty

        Try
            ' Only the file's existence matters; its contents are not read.
            mbFilteringEnabled = File.Exists(AppPath() & "\FilterOptions")

            fraOptionsSettings.Visible = True

            fraFiltering.Visible = mbFilteringEnabled
            fraOmniData.Visible = goOmniDataBatchDownload.IsOmniDataCurrentFeed
            chkShowOmniVestAccounts.Visible = True
            chkRunAnalysisRegardlessOfNewTick.Visible = True

            ' Places the symbol frame 4 units below the OmniData frame even when that frame is
            ' hidden, e.g. Top 100 and Height 50 give 154.
            fraMarketSymbol.Top = fraOmniData.Top + fraOmniData.Height + 4


            cmbRealtimeStartup.Visible = goSecurity.AuthorizedRT
            lblRealtimeStartUp.Visible = goSecurity.AuthorizedRT


            LoadOptions()

            If goSecurity.OTXpress() Then
                TabControlMain.TabPages.Remove(tabLabMode)
            End If

            If Not goSecurity.AuthorizedPRO() Then
                TabControlMain.TabPages.Remove(tabRemote)
            End If


            fraSignalOptions.Visible = False

            TabControlMain.TabPages.Remove(tabToolbars)

            fraStartup.Controls.Remove(fraImportOption)
            tabGeneral.Controls.Add(fraImportOption)

            ' Tabs are removed before this, so the stored index counts only the pages still
            ' present; it falls back to 0 when nothing is stored.
            TabControlMain.SelectedIndex = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "LastTabDisplayed", 0)

            ' The playback flag overrides the restored tab.
            If mbStartWithPlayback = True Then
                TabControlMain.SelectedTab = Me.tabPlayback
            End If

            fraChartSpeed.Visible = False
            fraCharts.Visible = False
            fraMisc.Top = fraMisc.Top - (fraProductOptions.Top - fraStartup.Top)
            fraOTRemoteSizing.Text = TL("VT Sizing")
            fraImportOption.Width = fraProductOptions.Width
            fraImportOption.Left = fraProductOptions.Left
            ' The import frame's left margin is used as the gap below the product options frame.
            fraImportOption.Top = fraProductOptions.Bottom + fraImportOption.Margin.Left
            fraMisc.Top = fraImportOption.Bottom + fraMisc.Margin.Top
            fraMTCZoom.Visible = False
            ' Shrinks the frame by the hidden checkbox's height plus 10, e.g. 120 - 17 - 10 = 93.
            fraTemplateOptions.Height = fraTemplateOptions.Height - chkAutomaticChartTemplate.Height - 10
            chkAutomaticChartTemplate.Visible = False
            chkFoliofnStartup.Visible = False
            fraStartupProfile.Visible = True

            chkFLSeparate.Visible = False
            ' The connect checkbox takes the spot of the hidden checkbox.
            chkAskRTConnect.Location = chkFLSeparate.Location
            chkConfirmClose.Top = lblRealtimeStartUp.Top
            lblFontSize.Top = chkConfirmClose.Bottom + 8
            cmbFontSize.Top = chkConfirmClose.Bottom + 4

            chkBoostPriority.Visible = False
            chkUserInteractionOptimizations.Visible = False
            lblRealtimeStartUp.Visible = False
            cmbRealtimeStartup.Visible = False
            fraMisc.Height = fraMisc.Height - cmbRealtimeStartup.Height

            ' The height adds the bottom of the "tabGroupSignal" page, the OK button, a
            ' fixed-dialog caption and 25 units of padding.
            Me.Height = Me.TabControlMain.TabPages("tabGroupSignal").Bottom + Me.cmdOK.Height + GetCaptionHeight(FormBorderStyle.FixedDialog) + 25
            Me.fraChartTabs.Visible = False
            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        End Try

    End Sub

    Private Sub frmOptions_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        Dim sNativeStackTrace As String = String.Empty

        Try
            ' Saves the index that the Load handler restores next time.
            goGlobals.goIni.SaveData(INI_SECT_OPTIONS, "LastTabDisplayed", TabControlMain.SelectedIndex)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, True)
        End Try

    End Sub

End Class
