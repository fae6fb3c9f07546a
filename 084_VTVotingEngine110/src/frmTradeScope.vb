' Edits one CTradeScope in a dialog: Initialize creates and loads the scope object and fills the
' embedded settings control, then the buttons validate that control and save, build, stop a build,
' or copy the scope to a new file. Two session flags record whether the scope was built or
' imported while the form was open. They decide whether OK writes to disk when no setting changed,
' and whether closing without OK deletes the imported build data. Initialize must run before the
' buttons are used, since most handlers dereference moTradeScope. Callers read the edited values
' back through GetValues and GetDescription.
Option Strict Off
Option Explicit On

Imports ZenveLor.modSecurity
Imports ZenveLor.modPermissions
Imports ZenveLor.modRegistry
Imports ZenveLor.modEnumerations
Imports ZenveLor.modLocalize
Imports VTVBA110.CIDE
Imports VelnoMex
Imports VelnoMex.modUtility
Imports dao
Imports VelnoMex.modDBUtils
Imports ZenveLor.modOTError
Imports ZenveLor.modAppSettingsCommon
Imports ZenveLor.modAppSettings
Imports VelnoMex.modAppUtils
Imports VelnoMex.modAITypes
Imports ZenveLor
Imports VTVBA110
Imports System.IO
Imports System.Runtime.InteropServices


Friend Class frmTradeScope
    Inherits frmBase

    ''' <summary>
    ''' Raised by Save As while the scope object still has its Path and Name set to the new copy;
    ''' handlers run before the object is pointed back at the original file.
    ''' </summary>
    Friend Event OnTradeScopeCreated(ByVal oTradeScope As CTradeScope)
    ''' <summary>
    ''' Holds the editable settings. Its ValidateInput gates every save, its Dirty flag drives the
    ''' rebuild prompt and data deletion, and its TradeScopeImported event sets both session flags.
    ''' </summary>
    Dim WithEvents ctlTradeScope1 As New ctlTradeScope
    ''' <summary>
    ''' Created in Initialize and Nothing until then.
    ''' </summary>
    Dim moTradeScope As CTradeScope
    Dim mbDirty As Boolean
    ''' <summary>
    ''' Chooses the window title and, in Save As, whether the copy is stripped down to stand alone
    ''' and registered with goTradeScopeMgr.
    ''' </summary>
    Dim mbStrategy As Boolean

    ' NOTE: This flag is used because if they rebuild from scratch and then
    ' cancel, we can't roll back the build.  In this case, if they close
    ' down the form in this session we save the data or they hit save
    Private mbTrainedThisSession As Boolean
    ''' <summary>
    ''' Set by an import and cleared by Run; while True, closing without OK deletes the scope's
    ''' build data.
    ''' </summary>
    Private mbImportedThisSession As Boolean

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' The icon is loaded from the Bitmaps folder under AppPath, so a missing file throws here
        ' and the form is not created.
        Me.Icon = New Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    Protected Overrides Sub InitializeNSComponents()
        'Connect the control to this form.
        ctlTradeScope1.SetControlSize(lblctlTradeScope)
    End Sub

    Protected Overrides Sub TranslateForm()
        If mbStrategy Then
            Me.Text = TL("TradeScope Settings")
        Else
            ' The name is joined into the text before TL, so the whole title string is what gets
            ' translated.
            Me.Text = TL("TradeScope: " & moTradeScope.Name)
        End If
        cmdOK.Text = TL("Save")
        cmdCancel.Text = TL("&Cancel")
        cmdRun.Text = TL("&Run")
        cmdStop.Text = TL("Stop")
        cmdSaveAs.Text = TL("Save As")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdSaveAs, TL("Save this configuration as a new TradeScope."))
        ToolTip1.SetToolTip(cmdRun, TL("Collect Data and Build the TradeScope."))
        ToolTip1.SetToolTip(cmdStop, TL("Stop the TradeScope Run."))
    End Sub

    ''' <summary>
    ''' cmdOK sets DialogResult to OK before closing, so the early exit keeps its saved data. Cancel
    ''' and the window's close box both reach the import check.
    ''' </summary>
    Private Sub frmTradeScopeManager_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Const sPROC As String = "frmTradeScopeManager_FormClosing"
        Dim sMsg As String = String.Empty

        Try
            If Me.DialogResult = System.Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            'if they cause us to build things in a session but then cancel
            'instead of saving we delete the build data (since OK already
            'would have been clicked

            If mbImportedThisSession Then
                If moTradeScope Is Nothing Then
                    Exit Sub
                End If
                moTradeScope.DeleteData()
            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves only after validation. Changed settings on a scope built before this session need
    ''' confirmation, because the old build data is deleted.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Const sPROC As String = "cmdOK_Click"
        Dim sMsg As String = String.Empty

        Try
            Dim bDirty As Boolean
            Dim oResult As MsgBoxResult

            If ctlTradeScope1.ValidateInput() = False Then
                Exit Sub
            End If

            'if they have made a change and already built score - delete it

            bDirty = ctlTradeScope1.Dirty
            ' No prompt when the scope was built in this session, since that build already used
            ' the current settings. Cancelling the prompt leaves the form open with nothing saved.
            If moTradeScope.Trained(False) And Not mbTrainedThisSession Then
                If bDirty Then
                    oResult = MsgBox(TL("You have changed settings that will require the TradeScope to be rebuilt.  Are you sure?"), MsgBoxStyle.OkCancel, TL("Rebuild TradeScope"))
                    If oResult = MsgBoxResult.Ok Then
                        'Rebuild all of the TradeScope data.
                        moTradeScope.DeleteData()
                    Else
                        Exit Sub
                    End If
                End If
            End If

            'if we have not built this session and have not imported a TradeScope
            'this session and
            'the DB already has a TradeScope with this name
            'do not change anything on disk

            If bDirty OrElse mbTrainedThisSession OrElse mbImportedThisSession Then
                'now save the revisions
                moTradeScope.Save(Me, "")
            End If

            ' Must be set before Close so FormClosing returns early and does not delete imported
            ' data.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves DialogResult unset, so FormClosing still deletes the build data of a scope imported
    ''' in this session.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Const sPROC As String = "cmdCancel_Click"
        Dim sMsg As String = String.Empty

        Try
            'NOTE: if they have trained this TradeScope AND they have changed
            'variables, etc. which caused a rebuild ALL of the data we can not
            'restore it to the previous training - no way to roll that back.  So
            'we tell them that NOW prior to making any changes permanent on disk.

            'anyway, if they trained prior to this change, the DB is still valid
            'just cancel and don't make any permanent changes

            Me.Close()
            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the scope's database file to a new path, saves the settings into the copy, and in
    ''' strategy mode renames or drops its tables. The object is then pointed back at the original
    ''' file and reloaded.
    ''' </summary>
    Private Sub cmdSaveAs_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSaveAs.Click
        Const sPROC As String = "cmdSaveAs_Click"
        Dim sMsg As String = String.Empty

        Try
            Dim sSourceDB As String
            Dim sDestDB As String
            Dim sSource As String
            Dim nCount As Integer
            Dim i As Integer
            Dim db As Database
            Dim ini As CIni
            Dim sScript As String
            Dim sTradeScopeName As String
            Dim sNewName As String

            If ctlTradeScope1.ValidateInput() = False Then
                Exit Sub
            End If

            sSourceDB = moTradeScope.Path
            sTradeScopeName = moTradeScope.Name

            SaveFileDialog1.InitialDirectory = AppPath() & "\TradeScope\"
            SaveFileDialog1.FileName = ""
            SaveFileDialog1.Filter = "Results files (*.otd)|*.otd"
            SaveFileDialog1.AddExtension = True
            SaveFileDialog1.DefaultExt = ".otr"
            SaveFileDialog1.CheckPathExists = True
            SaveFileDialog1.Title = TL("Select the file to save the TradeScope to.")

            If SaveFileDialog1.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                sDestDB = SaveFileDialog1.FileName
                ' An existing target is accepted only if it opens as a CIni on section "Ini". On
                ' failure the message shows and the method ends; Finally disposes the reader
                ' either way.
                If System.IO.File.Exists(sDestDB) Then
                    'Verify that the file is an INI file format.
                    Try
                        ini = New CIni(sDestDB, "Ini")
                    Catch ex As Exception
                        MsgBox(TL("The file '%1' cannot be used to save the TradeScope to (%2).", sDestDB, ex.Message), MsgBoxStyle.Exclamation, TL("Invalid file format"))
                        Exit Sub
                    Finally
                        If Not ini Is Nothing Then ini.Dispose()
                    End Try
                End If

                sNewName = Path.GetFileNameWithoutExtension(sDestDB)
                ' The new name must pass SafeTableName unchanged, because it is later used as a
                ' table name prefix.
                If SafeTableName(sNewName) <> sNewName Then
                    MsgBox(TL("'%1' is an invalid name! TradeScopes cannot include the characters '""[]|`.!;", sNewName), MsgBoxStyle.Exclamation, TL("Invalid filename"))
                    Exit Sub
                End If


                'Check if TradeScope name is not None.
                If String.Compare(sNewName, "None", True) = 0 Then
                    ' The comparison ignores case, so "NONE" or "none" is rejected too.
                    MsgBox(TL("'%1' is a reserved TradeScope name!", sNewName), MsgBoxStyle.Exclamation, TL("Invalid TradeScope name"))
                    Exit Sub
                End If

                ' Full paths are compared without case so a relative or differently cased path to
                ' the current file is caught. Otherwise the delete below would remove the source
                ' before the copy.
                If String.Compare(Path.GetFullPath(sDestDB), Path.GetFullPath(sSourceDB), True) = 0 Then
                    MsgBox(TL("'%1' is the current file of this TradeScope!", sDestDB), MsgBoxStyle.Exclamation, TL("Invalid filename"))
                    Exit Sub
                End If

                ' File.Copy without the overwrite argument throws when the target exists, so the
                ' old file is removed first.
                If System.IO.File.Exists(sDestDB) Then
                    System.IO.File.Delete(sDestDB)
                End If

                System.IO.File.Copy(sSourceDB, sDestDB)

                ' The object is pointed at the copy, so Save and later DeleteData act on the new
                ' file, not the original.
                moTradeScope.Path = sDestDB
                moTradeScope.Name = Path.GetFileNameWithoutExtension(sDestDB)
                moTradeScope.Save(Me, IIf(mbStrategy, "", moTradeScope.Name))

                If mbStrategy Then
                    If System.IO.File.Exists(sDestDB) Then
                        'remove all optimization tables
                        db = goDBEngine.OpenDatabase(sDestDB, False, False, Nothing)
                        nCount = db.TableDefs.Count
                        For i = 0 To nCount - 1
                            If i < db.TableDefs.Count AndAlso db.TableDefs.Item(i).Attributes = Nothing Then
                                sSource = db.TableDefs.Item(i).Name
                                If sSource.StartsWith(sTradeScopeName & "_") Then
                                    db.TableDefs.Item(i).Name = sSource.Substring(sTradeScopeName.Length + 1)
                                ElseIf String.Compare(sSource, sTradeScopeName, True) = 0 Then
                                    db.TableDefs.Item(i).Name = "Ini"
                                Else
                                    db.TableDefs.Delete(sSource)
                                    i = i - 1
                                End If
                            End If
                        Next
                        db.Close()

                        ' Reopens the renamed "Ini" table and marks the copied scope enabled.
                        ini = New CIni(sDestDB, "Ini")
                        ini.SaveData("Settings", "Enabled", True)
                        ini.Dispose()

                        ' Compiles the scripts of the scope under its new name.
                        CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileTradeScopes, moTradeScope.Name, False, False, False, True, DateTime.MinValue, sScript)
                    End If
                End If

                ' Unsaved edits make the copied build data stale, so the copy's data is deleted
                ' while Path still points at it.
                If ctlTradeScope1.Dirty Then moTradeScope.DeleteData()

                RaiseEvent OnTradeScopeCreated(moTradeScope)

                If mbStrategy Then
                    goTradeScopeMgr.AddTradeScope(moTradeScope)
                End If

                ' Restores the original path and name and records the new name as Template;
                ' Initialize(True) then reloads the object from the original file.
                moTradeScope.Path = sSourceDB
                moTradeScope.Template = sNewName
                moTradeScope.Name = sTradeScopeName

                moTradeScope.Initialize(True)

            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saves before building so the build and the stored settings match. The Finally restores the
    ''' Run button even when BuildScope throws.
    ''' </summary>
    Private Sub cmdRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdRun.Click
        Const sPROC As String = "cmdRun_Click"
        Dim sMsg As String = String.Empty

        Try
            Dim bSuccess As Boolean

            If ctlTradeScope1.ValidateInput() = False Then
                Exit Sub
            End If

            'here save it so things are consistent if they use all or part
            'of their work

            moTradeScope.Save(Me, "")
            mbDirty = False

            cmdRun.Visible = False
            cmdRun.Enabled = False

            ' Cleared first so a Stop pressed during an earlier run does not affect this build.
            moTradeScope.StopRun = False
            Refresh()

            Try
                bSuccess = moTradeScope.BuildScope(Me)
            Finally
                cmdRun.Visible = True
                cmdRun.Enabled = True
            End Try


            moTradeScope.StopRun = False
            ' A build makes OK save without edits and skip the rebuild prompt. It also clears the
            ' import flag, so closing without OK no longer deletes the data.
            mbTrainedThisSession = True
            mbImportedThisSession = False

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets StopRun on the scope and shows Run again; the button is hidden only while a build is in
    ''' progress.
    ''' </summary>
    Private Sub cmdStop_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdStop.Click
        Const sPROC As String = "cmdStop_Click"
        Dim sMsg As String = String.Empty

        Try

            moTradeScope.StopRun = True
            cmdRun.Visible = True
            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both flags are set: OK will save even without edits, and closing any other way deletes the
    ''' imported data.
    ''' </summary>
    Private Sub TradeScopeImported() Handles ctlTradeScope1.TradeScopeImported
        Const sPROC As String = "ctlTradeScope1_TradeScopeImported"
        Dim sMsg As String = String.Empty

        Try
            mbImportedThisSession = True
            mbTrainedThisSession = True

            If moTradeScope.Trained(False) Then
                ' The date is joined into the text before TL, so the full sentence is translated.
                sbMainStatus.Panels.Item(0).Text = TL("Last Run on: " & moTradeScope.DateBuilt)
            Else
                sbMainStatus.Panels.Item(0).Text = TL("TradeScope not run yet.")
            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sMsg, True)
        End Try
    End Sub

    ''' <summary>
    ''' The scope is loaded before the control is filled, because the control takes its values from
    ''' the loaded object. The control gets the file name without extension and ScriptNameFix of the
    ''' scope name with "_Variable" appended.
    ''' </summary>
    Public Sub Initialize(ByVal sUniqueID As String, ByVal sPath As String, ByVal bStrategy As Boolean)

        moTradeScope = New CTradeScope(sUniqueID, sPath, bStrategy)
        moTradeScope.Initialize(True)

        ctlTradeScope1.Initialize(Path.GetFileNameWithoutExtension(moTradeScope.Path), ScriptNameFix(moTradeScope.Name) & "_Variable",
                            moTradeScope.Template, moTradeScope.Variables,
                            moTradeScope.Outlook, moTradeScope.Anchor, moTradeScope.PriceUnit,
                            moTradeScope.ATRPeriod, moTradeScope.BinSettings, bStrategy, sPath, Nothing)

        txtDescription.Text = moTradeScope.Description

        If moTradeScope.Trained(False) Then
            sbMainStatus.Panels.Item(0).Text = TL("Last Run on: " & moTradeScope.DateBuilt)
        Else
            sbMainStatus.Panels.Item(0).Text = TL("TradeScope not run yet.")
        End If

        ' Stored after the control and status bar are set, and read later by TranslateForm and
        ' Save As.
        mbStrategy = bStrategy

        mbDirty = False


    End Sub

    ''' <summary>
    ''' Reads the settings from the control and the description from the text box, so it returns the
    ''' edits even when they were never saved.
    ''' </summary>
    Public Sub GetValues(ByRef sTemplate As String, ByRef colVariables As Collection, ByRef nOutlook As Integer, ByRef nScopeAnchor As CTradeScope.enuScopeAnchor, ByRef nPriceUnit As enuPriceUnit, ByRef nATRPeriod As Integer, ByRef sDescription As String, ByRef tBinSettings As TypeBinSettings)

        Call ctlTradeScope1.GetValues(sTemplate, colVariables, nOutlook, nScopeAnchor, nPriceUnit, nATRPeriod, tBinSettings)

        sDescription = txtDescription.Text
    End Sub

    ''' <summary>
    ''' Returns the text box contents, whether or not they were saved.
    ''' </summary>
    Public Sub GetDescription(ByRef sDescription As String)
        sDescription = txtDescription.Text
    End Sub

End Class
