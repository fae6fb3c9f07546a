' Hosts a symbol-list tree (ctlNSTreeview) inside a user control and gives the host a lifecycle to
' drive it. Initialize loads the lists into the tree and adds event handlers, Terminate removes
' them and backs up the lists if they changed, and the Reload methods rebuild all or part of the
' tree. mbIsInitialized gates most public methods, and ctlNSTreeview.LoadingTreeview marks a
' rebuild in progress so count refreshes can be skipped. Layout sizes are read from an INI file on
' the first SetPosition and written back by the parameterless Dispose. Each guarded body logs,
' through LogError with native info appended, only the exceptions that FilterNativeException
' accepts; any others propagate.
Option Strict Off
Option Explicit On
Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Partial Public Class ctlOmniScansV2
	Inherits ZenveLor.ctlVB6UserControlBase

    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    ''' <summary>
    ''' Works with upDownUpdateIntervalMinutes to express the list update interval as minutes plus
    ''' seconds; MinListUpdateInterval converts between that pair and a total in seconds.
    ''' </summary>
    Friend WithEvents upDownUpdateIntervalSeconds As System.Windows.Forms.NumericUpDown
    Friend WithEvents grpSortValue As System.Windows.Forms.GroupBox
    Friend WithEvents cmdSortTechnical As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdSortOrder As System.Windows.Forms.Button
    Friend WithEvents lblEditorSize As System.Windows.Forms.Label
    Friend WithEvents mnuSortFundamentals As System.Windows.Forms.ContextMenu
    Friend WithEvents cmdSortFundamental As System.Windows.Forms.Button
    Friend WithEvents cmdScanAll As System.Windows.Forms.Button
    Friend WithEvents ttOmniScan As System.Windows.Forms.ToolTip
    Friend WithEvents mnuList_DuplicateAsTechnical As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_DuplicateAsMySymbols As System.Windows.Forms.MenuItem
    Friend WithEvents lblSymbolListsHeader As System.Windows.Forms.Label
    Friend WithEvents cmdApplySort As System.Windows.Forms.Button

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only the components container depends on disposing; the references below are cleared on
        ' both paths, including the module-level gctlOmniScans, so that global no longer points at
        ' this control.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

        mnodCurrentFolderNode = Nothing
        mnodCurrentListNode = Nothing
        moTreeView = Nothing
        modPrilaVikMain.gctlOmniScans = Nothing
    End Sub

#Region "Control Properties"
    Public Property Visible() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' If an exception is caught here, the getter returns the Boolean default, False.
                Visible = MyBase.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    Public Property MinListUpdateInterval() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Total seconds = minutes minimum × 60 + seconds minimum, so a minutes minimum of
                ' 2 and a seconds minimum of 0 gives 120.
                MinListUpdateInterval = CInt(upDownUpdateIntervalMinutes.Minimum * 60 + upDownUpdateIntervalSeconds.Minimum)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Changing Minimum can raise a NumericUpDown's Value and fire ValueChanged, so the
            ' flag lets any handler that checks mbUISetFromCode tell these changes apart from user
            ' edits.
            mbUISetFromCode = True
            ' Integer division drops the remainder: setting 90 gives a minutes minimum of 1, and
            ' the seconds minimum is forced to 0, so a later read returns 60.
            upDownUpdateIntervalMinutes.Minimum = Value \ 60
            upDownUpdateIntervalSeconds.Minimum = 0
            mbUISetFromCode = False
        End Set
    End Property

    Public ReadOnly Property SelectedListId() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' With no list selected, the result is an empty string rather than Nothing; a
                ' caught exception leaves it Nothing.
                If SelectedList Is Nothing Then
                    SelectedListId = ""
                Else
                    SelectedListId = SelectedList.ListID
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property SelectedListName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If SelectedList Is Nothing Then
                    SelectedListName = ""
                Else
                    SelectedListName = SelectedList.ListName
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region "Control Public Methods"

    Public Sub Initialize(ByVal nWndParent As IntPtr)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The control and tree stay hidden while the tree is built; the Finally block shows
            ' them again even if a step throws.
            Visible = False
            ctlNSTreeview.Visible = False
            Try
                goMouse.Busy()
                InitializeFundamentalFieldsMenu()
                AddEditorControl()
                goProcess.ProcessMajor = TL("Initializing OmniScan User Interface...")
                ' Re-initializing first runs Terminate, so handlers from the earlier
                ' initialization are removed before new ones are added and changed lists get
                ' backed up.
                If IsInitialized Then Terminate()
                MyBase.Initialize(nWndParent)
                ' Cleared here so that Terminate's backup reflects only changes made since this
                ' initialization.
                mbUserListsChanged = False

                'Add all symbol lists to OmniScan
                ctlNSTreeview.LoadingTreeview = True
                ' LoadingTreeview is set around the bulk load so UpdateListCount and
                ' UpdateListCountByName skip their per-change refreshes while lists are being
                ' added.
                InitializeSymbolLists()
                ctlNSTreeview.LoadingTreeview = False
                ' The tree reference is cached only after the lists are loaded.
                moTreeView = ctlNSTreeview.TreeView

                mnuList_RestoreOTListsAuto.Visible = False
                mnuList_RestoreOTListsManual.Visible = False

                AddListMenuEventHandlers()
                AddFolderMenuEventHandlers()

                AddOtherEventHandlers()
                ' Set only after every handler is in place, since the other public methods exit
                ' early until this flag is True.
                mbIsInitialized = True
                moCriteriaLibrary = CCriteriaRuleLibrary.GetInstance()
            Finally
                goProcess.ProcessMajor = TL("")
                goMouse.Done()
                ctlNSTreeview.Visible = True
                Visible = True
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub ReleaseDatabase()
        Dim sNativeInfo As String = String.Empty
        Try
            ' The method only raises the event; its subscribers decide what to release.
            RaiseEvent ReleaseDatabaseObjects()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub ReOpenDatabase()
        Dim sNativeInfo As String = String.Empty
        Try
            RaiseEvent ReOpenDatabaseObjects()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Terminate()
        Dim sNativeInfo As String = String.Empty
        Try
            ' Calling Terminate when not initialized does nothing, so calling it twice is
            ' harmless.
            If Not IsInitialized Then Exit Sub

            RemoveListNodeEventHandlers()
            RemoveFolderMenuEventHandlers()

            RemoveOtherEventHandlers()

            ' The backup runs only when mbUserListsChanged was set after Initialize cleared it.
            If mbUserListsChanged Then
                goSymbolListManager.BackupOmniScan(False)
            End If
            mbIsInitialized = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overloads Sub SetPosition(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer)
        Dim oIni As CIni
        Dim sNativeInfo As String = String.Empty

        Try
            ' Layout values live in an INI-format file in the application folder, under a section
            ' named after this control.
            oIni = New CIni(modAppUtils.AppPath & "\VELVALIA.otd", "INI")
            ' The base position is applied first, then the stored inner sizes on top of it.
            MyBase.SetPosition(nLeft, nTop, nWidth, nHeight)

            ' Stored sizes are applied only on the first call, so later calls keep whatever the
            ' user has resized since; each current size serves as the default when its key is
            ' missing.
            If Not mbPositionInitialized Then
                pnlTreeViewControls.Width = oIni.LoadData(Me.Name, "pnlTreeViewControlsWidth", pnlTreeViewControls.Width)
                grpStartLists.Height = oIni.LoadData(Me.Name, "grpStartListsHeight", grpStartLists.Height)
                colListName.Width = oIni.LoadData(Me.Name, "StartListNameColumnWidth", colListName.Width)
                colStartCount.Width = oIni.LoadData(Me.Name, "StartListCountColumnWidth", colStartCount.Width)
                colRuleText.Width = oIni.LoadData(Me.Name, "CriteriaRuleTextColumnWidth", colRuleText.Width)
                colSymbol.Width = oIni.LoadData(Me.Name, "CriteriaSymbolColumnWidth", colSymbol.Width)
                colCount.Width = oIni.LoadData(Me.Name, "CriteriaCountColumnWidth", colCount.Width)
                mbPositionInitialized = True
            End If

            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same keys that SetPosition reads, so any renamed key must change in both places
    ''' or the stored size is silently ignored.
    ''' </summary>
    Public Overloads Sub Dispose()
        Dim oIni As CIni
        Dim sNativeInfo As String = String.Empty

        Try
            oIni = New CIni(modAppUtils.AppPath & "\VELVALIA.otd", "INI")
            oIni.SaveData(Me.Name, "pnlTreeViewControlsWidth", pnlTreeViewControls.Width)
            oIni.SaveData(Me.Name, "grpStartListsHeight", grpStartLists.Height)
            oIni.SaveData(Me.Name, "StartListNameColumnWidth", colListName.Width)
            oIni.SaveData(Me.Name, "StartListCountColumnWidth", colStartCount.Width)
            oIni.SaveData(Me.Name, "CriteriaRuleTextColumnWidth", colRuleText.Width)
            oIni.SaveData(Me.Name, "CriteriaSymbolColumnWidth", colSymbol.Width)
            oIni.SaveData(Me.Name, "CriteriaCountColumnWidth", colCount.Width)
            oIni.Dispose()

            ' The sizes are saved before base disposal, while the child controls still exist.
            MyBase.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overloads Sub SetFocus()
        Dim sNativeInfo As String = String.Empty
        Try
            MyBase.SetFocus()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub Reload()
        Dim sNativeInfo As String = String.Empty
        Try
            If Not IsInitialized Then Exit Sub

            ' The full rebuild hides the tree and sets the loading flag; Finally restores both
            ' even if AddTreeViewNodes throws.
            ctlNSTreeview.LoadingTreeview = True
            ctlNSTreeview.Hide()
            Try
                AddTreeViewNodes()
                ' Counts are refreshed once, inside the loading window, after all nodes exist.
                ctlNSTreeview.RefreshSymbolCount(False)
            Finally
                ctlNSTreeview.LoadingTreeview = False
                ctlNSTreeview.Show()
            End Try

            ' Raised only after the tree is rebuilt, so listeners see the new nodes.
            goFundamentalScans.RaiseFieldsUpdatedEvent()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike Reload, only the static folder's children are rebuilt, and the tree is not hidden.
    ''' </summary>
    Public Sub ReloadMySymbols()
        Dim oFolderNode As CNSTreeNodeFolder
        Dim sNativeInfo As String = String.Empty

        Try
            If Not IsInitialized Then Exit Sub

            ctlNSTreeview.LoadingTreeview = True
            Try

            oFolderNode = FindStaticFolderNode()   'Me My Symbols node of the Market node
            ' Existing child nodes are removed before the folder's lists are added again, so no
            ' list appears twice.
            oFolderNode.Nodes.Clear()
            AddListNodes(oFolderNode, oFolderNode.Folder.Lists)
            ctlNSTreeview.RefreshSymbolCount(False)

            Finally
            ctlNSTreeview.LoadingTreeview = False
            End Try
            goFundamentalScans.RaiseFieldsUpdatedEvent()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The custom groups are reloaded and flagged for analysis even before initialization; only the
    ''' tree part depends on IsInitialized, and the event is raised in both cases.
    ''' </summary>
    Public Sub ReloadMyGroups()
        Dim oFolderNode As CNSTreeNodeFolder
        Dim sNativeInfo As String = String.Empty

        Try
            goSymbolListManager.LoadCustomGroups(Nothing)
            goSymbolListManager.SetListsAnalyzedFlag()

            If IsInitialized Then
                ctlNSTreeview.LoadingTreeview = True
                Try

                ' Only the groups folder is cleared and refilled from its folder's current Lists.
                oFolderNode = FindGroupsFolderNode()
                oFolderNode.Nodes.Clear()
                AddListNodes(oFolderNode, oFolderNode.Folder.Lists)
                ctlNSTreeview.RefreshSymbolCount(False)

                Finally
                ctlNSTreeview.LoadingTreeview = False
                End Try
            End If
            goFundamentalScans.RaiseFieldsUpdatedEvent()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub RefreshSymbolCount()
        Dim sNativeInfo As String = String.Empty
        Try
            If Not IsInitialized Then Exit Sub

            ' Does nothing until Initialize has completed.
            ctlNSTreeview.RefreshSymbolCount(False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    Public Sub UpdateListCount(ByVal sListId As String, ByVal nNewCount As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            ' The stored count is updated before the initialization check, so the data stays
            ' current even when the tree is not shown.
            goSymbolListManager.UpdateListCount(sListId, nNewCount)
            If Not IsInitialized Then Exit Sub
            ' During a rebuild the refresh is skipped; the rebuild calls RefreshSymbolCount itself
            ' once its nodes are in place.
            If ctlNSTreeview.LoadingTreeview Then Exit Sub

            ctlNSTreeview.RefreshSymbolCount(False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub UpdateListCountByName(ByVal sListName As String, ByVal nNewCount As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            ' Same flow as UpdateListCount, except that the list is located by name instead of by
            ' ID.
            goSymbolListManager.UpdateListCountByName(sListName, nNewCount)
            If Not IsInitialized Then Exit Sub
            If ctlNSTreeview.LoadingTreeview Then Exit Sub

            ctlNSTreeview.RefreshSymbolCount(False)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region "Non-Controls"
    ''' <summary>
    ''' The answer comes from whatever the MessageBox event's subscriber leaves in nResult; if
    ''' nothing sets it, it stays 0, which matches no MsgBoxResult member, so callers comparing
    ''' against OK or Yes see neither.
    ''' </summary>
    Friend Overloads Function MsgBoxEx(ByVal sMessage As String, ByVal nStyle As MsgBoxStyle, ByVal sTitle As String) As MsgBoxResult
        Dim nResult As Integer
        RaiseEvent MessageBox(sMessage, nStyle, sTitle, nResult)
        Return CType(nResult, MsgBoxResult)
    End Function
#End Region
End Class
