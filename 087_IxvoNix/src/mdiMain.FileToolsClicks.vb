' Handles the main window's View, File, Edit and Tools menu clicks by gathering whatever input
' each action needs and handing it to a matching method on goConverted. File handlers set up one
' of two form-level dialogs, CommonDialog1Open or CommonDialog1Save, show it, and pass the chosen
' file name on. Other handlers take their input from the clicked item itself: its position between
' two separators, its text or its Tag. Because several handlers reuse the same two dialogs, each
' handler sets the filter, folder, title and file name again before showing one. Every handler
' wraps its body in the same filtered Catch, which logs managed and native stack details.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic

Imports ZenveLor
Imports CyraLia
Imports VelnoMex
Imports VTProcess110

Partial Public Class mdiMain
    Inherits frmDirectX

#Region " Event Handlers "

    Public Sub mnuViewFulcrumManager_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewFulcrumManager.Click
        ' sNativeStack starts empty and is passed to FilterNativeException in the When clause. The
        ' filter runs before the stack unwinds, while Marshal.GetExceptionPointers still refers to
        ' the current exception. If the filter returns False, the exception is not caught here and
        ' travels on to the caller.
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuViewFulcrumManagerClick()

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' Err.Number and Err.Description are filled from ex on entry to the Catch block. The
            ' logged text joins the managed stack trace, a blank line, a heading and the native
            ' stack text gathered by the filter.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Private Sub mnuViewTradeThrottle_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewTradeThrottle.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuViewTradeThrottleClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuViewTradeEqualizer_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewTradeEqualizer.Click
        Dim sNativeStack As String = String.Empty
        Try
            ' Looks for the dropdown entry whose text equals "Trade Equalizer", ignoring case
            ' through the True argument. If no entry matches, the loop ends without changing
            ' anything and no method is called.
            For Each uTSDDI As ToolStripDropDownItem In ToolStripDropDownSwitchPrivoTra.DropDownItems
                If (String.Compare(uTSDDI.Text, "Trade Equalizer", True) = 0) Then
                    ' Copies the item's own text rather than the literal, so the button shows the
                    ' entry exactly as it is spelled in the dropdown.
                    ToolStripDropDownSwitchPrivoTra.Text = uTSDDI.Text
                    ' Saves the choice under section "PrivoTra", key "CurrentMethod". When
                    ' goProfileIni is Nothing the save is skipped, but the button text, the
                    ' selection and the call below still happen.
                    If (Not goProfileIni Is Nothing) Then goProfileIni.SaveData("PrivoTra", "CurrentMethod", uTSDDI.Text)
                    uTSDDI.Select()
                    ' Runs after the button text and saved setting are updated. This is the same
                    ' call mnuViewPrivoTra_Click makes directly.
                    goConverted.mnuViewPrivoTraMethodClick()
                    ' Stops at the first match, so a second entry with the same text is never
                    ' selected or saved.
                    Exit For
                End If
            Next uTSDDI

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuViewPrivoTra_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuViewPrivoTra.Click
        Dim sNativeStack As String = String.Empty
        Try
            ' Unlike mnuViewTradeEqualizer_Click, this changes neither the dropdown button text
            ' nor the saved CurrentMethod before the call.
            goConverted.mnuViewPrivoTraMethodClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuViewAllSessions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuViewAllSessions.Click
        Dim sNativeStack As String = String.Empty
        Try
            ' The checkmark is flipped by hand and then read back, so the global flag and the data
            ' server receive the same new value. An unchecked item becomes True on the first
            ' click, and the next click sets all three back to False.
            mnuViewAllSessions.Checked = Not mnuViewAllSessions.Checked
            goGlobals.AllSessions = mnuViewAllSessions.Checked
            goDataServer.UpdateAllSessions(mnuViewAllSessions.Checked)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Public Sub mnuFileDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileDelete.Click
        Dim sNativeStack As String = String.Empty
        Try
            Dim sFileName As String
            ' DefaultExt "vtp" is added when the user types a name with no extension, and the
            ' filter shows only .vtp files.
            CommonDialog1Open.DefaultExt = "vtp"
            CommonDialog1Open.Filter = TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")
            CommonDialog1Open.InitialDirectory = AppPath() & "\PROFILES"
            ' Clears any name left by an earlier use of the shared dialog, so the box is not
            ' prefilled.
            CommonDialog1Open.FileName = ""
            CommonDialog1Open.Title = TL("Delete Map")

            ' With CheckFileExists and CheckPathExists on, the dialog refuses names of files that
            ' do not exist, so only an existing map can be picked for deletion.
            CommonDialog1Open.CheckFileExists = True
            CommonDialog1Open.CheckPathExists = True
            CommonDialog1Open.ShowReadOnly = False
            CommonDialog1Open.ShowDialog()
            ' The result of ShowDialog is not examined. The name read here is whatever the dialog
            ' holds afterwards; if the user closes it without choosing, that stays the empty
            ' string set above, and it is passed to goConverted as is.
            sFileName = CommonDialog1Open.FileName()

            goConverted.mnuFileDeleteClick(sFileName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuFileNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileNew.Click
        Dim sNativeStack As String = String.Empty
        Try
            Dim sFileName As String
            ' Uses the Save dialog, which accepts a name for a file that does not exist yet.
            ' CheckFileExists is not set here.
            CommonDialog1Save.DefaultExt = "vtp"
            CommonDialog1Save.Filter = TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")
            CommonDialog1Save.InitialDirectory = AppPath() & "\PROFILES"
            CommonDialog1Save.FileName = ""
            CommonDialog1Save.Title = TL("New Map")

            CommonDialog1Save.ShowDialog()
            sFileName = CommonDialog1Save.FileName()

            ' As in mnuFileDelete_Click, the dialog result is not checked before the name is
            ' passed on.
            goConverted.mnuFileNewClick(sFileName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuFileOpen_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileOpen.Click
        Dim sNativeStack As String = String.Empty
        Try
            Dim sFileName As String
            CommonDialog1Open.DefaultExt = "vtp"
            CommonDialog1Open.Filter = TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")
            CommonDialog1Open.InitialDirectory = AppPath() & "\PROFILES"
            CommonDialog1Open.FileName = ""
            CommonDialog1Open.Title = TL("Open Map")
            CommonDialog1Open.CheckFileExists = True
            CommonDialog1Open.CheckPathExists = True
            CommonDialog1Open.ShowReadOnly = False
            CommonDialog1Open.ShowDialog()
            sFileName = CommonDialog1Open.FileName()

            ' The setup matches mnuFileDelete_Click apart from the title; only the goConverted
            ' method that receives the name differs.
            goConverted.mnuFileOpenClick(sFileName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuFileOpenProfile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Dim index As Integer
            Dim i As Integer
            Dim lStartPos As Integer
            Dim lEndPos As Integer
            Dim sTxt As String

            ' GetMenuBounds returns, through lStartPos and lEndPos, the positions of the two
            ' separators in mnuFile's dropdown. The recent-file items sit strictly between them,
            ' so the loop runs from lStartPos + 1 to lEndPos - 1. If the sender is not in that
            ' range, nothing is called.
            GetMenuBounds(mnuFile, mnuFileOpenSeparatorPre, mnuFileOpenSeparatorPost, lStartPos, lEndPos)
            For i = lStartPos + 1 To lEndPos - 1
                ' Comparing with Is finds the exact item that raised the click, so two items with
                ' the same text are still told apart.
                If mnuFile.DropDownItems.Item(i) Is eventSender Then
                    ' The index counts from the first separator, starting at 1. With separators at
                    ' positions 5 and 9, the item at position 7 gives index 2 and reads key "2" of
                    ' the recent-files section.
                    index = i - lStartPos
                    ' If the key is missing, the "" given as the default comes back, and that
                    ' empty text is still passed on.
                    sTxt = goGlobals.goIni.LoadData(INI_SECT_RECENTFILES, index.ToString, "")

                    goConverted.mnuFileOpenProfileClick(sTxt)
                    Exit For
                End If
            Next i

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuFileImportList_Click(ByVal sender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Dim uImporter As New CSymbolImport
            Dim sTxt As String


            Dim uMI As ToolStripMenuItem
            ' DirectCast requires the sender to be a ToolStripMenuItem. Any other sender raises an
            ' InvalidCastException, which the Catch below handles only if FilterNativeException
            ' accepts it.
            uMI = DirectCast(sender, ToolStripMenuItem)

            ' The item's visible text is the only input passed on.
            goConverted.mnuFileImportListClick(uMI.Text())

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Public Sub mnuFileImportFromOtherProducts_Click(ByVal sender As System.Object, ByVal eventArgs As System.EventArgs)
        Dim sNativeStack As String = String.Empty
        Try
            Dim uImporter As New CSymbolImport
            Dim sFileName As String = ""
            Dim iType As Short
            Dim iTypeInfoStr As String
            Dim sPath As String
            Dim bOTProj As Boolean
            Dim bScansOnly As Boolean
            Dim uTsmi As ToolStripItem

            uTsmi = DirectCast(sender, ToolStripItem)
            sPath = CStr(uTsmi.Tag)
            ' Removing one trailing backslash stops the later "\PROFILES" join from doubling the
            ' separator. For example, a Tag of "D:\Data\" becomes "D:\Data", and the starting
            ' folder becomes "D:\Data\PROFILES".
            If sPath.EndsWith("\") Then sPath = sPath.Remove(sPath.Length - 1)

            ' InStr returns 0 when the text is absent, so any source path without "VelmeVik"
            ' is treated as a profile source. The match is case-sensitive under the default binary
            ' compare.
            bOTProj = (VB.InStr(sPath, "VelmeVik") = 0)
            ' InStr(1, ...) = 1 holds only when the path begins with "Scans". A path that contains
            ' it further along gives a larger position and leaves bScansOnly False.
            bScansOnly = (VB.InStr(1, sPath, "Scans") = 1)

            ' When bScansOnly is True, no dialog is shown and sFileName stays "", so goConverted
            ' receives the flag with an empty name.
            If bScansOnly = False Then
                CommonDialog1Open.DefaultExt = TIIf(bOTProj, "otp", "vtp")
                ' The filter starts with two description/pattern pairs, profiles first and maps
                ' second. FilterIndex below counts these pairs starting at 1.
                CommonDialog1Open.Filter = TL("OmniTrader Profiles (*%1;*%2)|*%1;*%2", ".otp", ".mdb", ".otp", ".mdb") & "|" & TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")

                ' Importer types 0 through 2 may add more pairs. An empty string from
                ' FileFilterInfo adds nothing, so a pipe separator is written only in front of a
                ' real entry.
                For iType = 0 To 2
                    iTypeInfoStr = uImporter.FileFilterInfo(iType)
                    If iTypeInfoStr <> "" Then
                        CommonDialog1Open.Filter = CommonDialog1Open.Filter & "|" & iTypeInfoStr
                    End If
                Next
                ' Preselects the profile pair (1) for a source whose path lacks "VelmeVik" and the
                ' map pair (2) otherwise, matching the DefaultExt chosen above.
                CommonDialog1Open.FilterIndex = TIIf(bOTProj, 1, 2)
                ' The starting folder is the PROFILES folder under the source path taken from the
                ' Tag, not under AppPath().
                CommonDialog1Open.InitialDirectory = sPath & "\PROFILES"
                CommonDialog1Open.FileName = ""
                CommonDialog1Open.Title = TIIf(bOTProj, TL("Import symbols from Profile"), TIIf(bOTProj = False, TL("Import symbols from Map"), TL("Import symbols from Text files")))
                CommonDialog1Open.CheckFileExists = True
                CommonDialog1Open.CheckPathExists = True
                CommonDialog1Open.ShowReadOnly = False
                CommonDialog1Open.ShowDialog()
                sFileName = CommonDialog1Open.FileName()
            End If

            goConverted.mnuFileImportFromOtherProductsClick(bScansOnly, sFileName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuFileImportBrowse_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileImportBrowse.Click
        Dim sNativeStack As String = String.Empty
        Try
            Dim iType As Short
            Dim sFilter As String
            Dim sFileName As String
            Dim iTypeInfoStr As String
            Dim uImporter As New CSymbolImport


            ' Both dialogs receive the default extension and base filter here, although this
            ' handler shows only the Open dialog.
            CommonDialog1Open.DefaultExt = "vtp"
            CommonDialog1Save.DefaultExt = "vtp"

            sFilter = TL("OmniTrader Profiles (*%1;*%2)|*%3;*%4", ".otp", ".mdb", ".otp", ".mdb") & "|" & TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")
            CommonDialog1Open.Filter = sFilter
            CommonDialog1Save.Filter = sFilter

            For iType = 0 To 2
                iTypeInfoStr = uImporter.FileFilterInfo(iType)
                ' GoTo nextIType jumps to the label just before Next, skipping an empty filter
                ' string the way the If in mnuFileImportFromOtherProducts_Click does.
                If iTypeInfoStr = "" Then GoTo nextIType
                CommonDialog1Open.Filter = CommonDialog1Open.Filter & "|" & iTypeInfoStr
                CommonDialog1Save.Filter = CommonDialog1Open.Filter & "|" & iTypeInfoStr
nextIType:
            Next iType
            ' FilterIndex 2 preselects the second pair of the base filter, the map entry.
            CommonDialog1Open.FilterIndex = 2
            CommonDialog1Open.InitialDirectory = AppPath() & "\PROFILES"
            CommonDialog1Open.FileName = ""
            CommonDialog1Open.Title = TL("Import symbols from Text files")
            CommonDialog1Open.CheckFileExists = True
            CommonDialog1Open.CheckPathExists = True
            CommonDialog1Open.ShowReadOnly = False
            CommonDialog1Open.ShowDialog()
            sFileName = CommonDialog1Open.FileName()

            goConverted.mnuFileImportBrowseClick(sFileName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuFileSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuFileSaveAs.Click
        Dim sNativeStack As String = String.Empty
        Try
            Dim sFileName As String

            CommonDialog1Save.DefaultExt = "vtp"
            ' Sets the Save dialog's filter back to maps only, replacing the longer filter that
            ' mnuFileImportBrowse_Click leaves on this shared dialog.
            CommonDialog1Save.Filter = TL("VelmeVik Maps (*%1)|*%2", ".vtp", ".vtp")
            CommonDialog1Save.InitialDirectory = AppPath() & "\PROFILES"
            CommonDialog1Save.FileName = ""
            CommonDialog1Save.Title = TL("Save maps as")
            CommonDialog1Open.ShowReadOnly = False
            CommonDialog1Save.ShowDialog()

            ' As with the other File handlers, the name is read and passed on without checking
            ' whether the dialog was confirmed.
            sFileName = CommonDialog1Save.FileName()

            goConverted.mnuFileSaveAsClick(sFileName)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The Edit and Tools handlers from here on take no input from the UI. Each one forwards
    ''' straight to its goConverted counterpart inside the standard filtered Catch.
    ''' </summary>
    Public Sub mnuEditSymbolList_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditSymbolList.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuEditSymbolListClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Public Sub mnuEditTransform_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditTransform.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuEditTransformClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Public Sub mnuToolsOptions_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolsOptions.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsOptionsClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Public Sub mnuToolsImportPriorSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolsImportPriorSettings.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsImportPriorSettingsClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike mnuViewAllSessions_Click, the Tools handlers change no checkmark or global flag
    ''' themselves; any such change is left to the goConverted method.
    ''' </summary>
    Private Sub mnuToolsMoneyZone_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuToolsMoneyZone.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsMoneyZoneClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Private Sub mnuToolsTradeScope_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuToolsTradeScope.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsTradeScopeClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuToolsInitializeDatafeed_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolsInitializeDatafeed.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsInitializeDatafeedClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Public Sub mnuToolsDisconnect_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolsDisconnect.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsDisconnectClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    ''' <summary>
    ''' Enabling and disabling are two separate menu items, each calling its own goConverted method,
    ''' rather than one item toggling its Checked state.
    ''' </summary>
    Public Sub mnuToolsEnableGeometryServer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolsEnableGeometryServer.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsEnableGeometryServerClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    ''' <summary>
    ''' Pairs with mnuToolsEnableGeometryServer_Click; the two handlers share no state in this
    ''' class, so each click is forwarded even if the server is already in that state.
    ''' </summary>
    Public Sub mnuToolsDisableGeometryServer_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuToolsDisableGeometryServer.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuToolsDisableGeometryServerClick()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

#End Region

#Region "Properties"

#End Region

#Region "Declares"

#End Region

End Class
