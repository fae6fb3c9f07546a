' Provides the public lifecycle of the OmniScan control and is compiled only when TARGET_DB is not
' "ACCESS". Initialize builds the menus and editor, loads the symbol lists into the tree and wires
' event handlers, while Terminate removes those handlers and backs up the lists if they changed.
' EnterEditMode and ExitEditMode guard list editing with a named mutex that other processes can
' also take. SetPosition reads panel and column sizes from the VT.otd INI file on its first call,
' and the parameterless Dispose writes the same keys back. Most members route errors that pass
' modOTError's native-exception filter to modOTError.LogError.
#If TARGET_DB <> "ACCESS" Then
Imports VelnoMex
Imports VTVendorUtils110
Imports ZenveLor
Imports VTNDSServices110
Imports System.ComponentModel
Imports DevComponents.DotNetBar


Partial Public Class ctlOmniScans
	Inherits ZenveLor.ctlVB6UserControlBase

	''' <summary>
	''' Runs the components and base disposal first, then clears the cached tree and node references
	''' and the module-level gctlOmniScans, so that global no longer reaches this control; the
	''' clearing happens whether or not disposing is True.
	''' </summary>
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		MyBase.Dispose(disposing)
		mnodCurrentFolderNode = Nothing
		mnodCurrentListNode = Nothing
		moTreeView = Nothing
		modPrilaVikMain.gctlOmniScans = Nothing
	End Sub

	''' <summary>
	''' Overloads hides the base Visible; the setter keeps the requested value in mbVisible before
	''' passing it to the base control.
	''' </summary>
	Public Overloads Property Visible() As Boolean
		Get
			Dim sProcName As String = String.Empty
			Try
				Visible = MyBase.Visible
			Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
			End Try
		End Get

		Set(ByVal bVisible As Boolean)
			mbVisible = bVisible
			MyBase.Visible = bVisible
		End Set
	End Property

	Public Property MinListUpdateInterval() As Integer
		Get
			Dim sProcName As String = String.Empty
			Dim lMinInterval As Integer

			Try

				' The spinner holds minutes while callers work in seconds; a Minimum of 5 reads
				' back as 300.
				lMinInterval = upDownUpdateIntervalMinutes.Minimum * 60  ' convert to seconds

			Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
			End Try

			Return lMinInterval
		End Get
		Set(ByVal Value As Integer)
			mbUISetFromCode = True
			' Integer division truncates and the floor is one minute: 90 seconds gives 1, 30 gives
			' 0 and is raised to 1, 600 gives 10. mbUISetFromCode is True only while the Minimum
			' is assigned.
			upDownUpdateIntervalMinutes.Minimum = Math.Max(1, (Value \ 60))      ' convert to minutes, with a min using integer division
			mbUISetFromCode = False
		End Set
	End Property

	Public ReadOnly Property WindowHandle() As Integer
		Get
			Dim sProcName As String = String.Empty

			Try

				' IntPtr.ToInt32 throws OverflowException in a 64-bit process when the handle does
				' not fit in 32 bits.
				WindowHandle = Me.Handle.ToInt32
			Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
			End Try

		End Get

	End Property

	''' <summary>
	''' Both accessors pass the list reference straight through, so the caller and this control
	''' share one list object.
	''' </summary>
	Public Property Timeframes() As System.Collections.Generic.List(Of CPeriod)
		Get
			Dim sProcName As String = String.Empty

			Try

				Timeframes = moListTimeframes
			Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
				modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
			End Try
		End Get
		Set(ByVal value As System.Collections.Generic.List(Of CPeriod))
			moListTimeframes = value
		End Set
	End Property

	''' <summary>
	''' Hides the control and tree while lists load and shows them again in the Finally block, even
	''' when a step throws. If an earlier run is still initialized, Terminate removes its handlers
	''' before the Add*EventHandlers calls run again.
	''' </summary>
	Public Sub Initialize(ByVal nWndParent As IntPtr)

		Dim sProcName As String = String.Empty

		Try

			Me.Visible = False
			Me.ctlNSTreeview.Visible = False

			Try

				goMouse.Busy()

				' Fill the fundamental fields drop-down menu.
				InitializeFundamentalFieldsMenu()

				AddEditorControl()

				goProcess.ProcessMajor = TL("Initializing OmniScan User Interface...")

				If IsInitialized Then
					Terminate()
				End If

				MyBase.Initialize(nWndParent)

				mbUserListsChanged = False

				' LoadingTreeview stays True while the OmniVest lists load and
				' InitializeSymbolLists fills the tree.
				ctlNSTreeview.LoadingTreeview = True

				goSymbolListManager.LoadOmniVest(Nothing)

				InitializeSymbolLists()

				ctlNSTreeview.LoadingTreeview = False

				' The tree reference is taken only after the lists are loaded into it.
				moTreeView = ctlNSTreeview.TreeView

				mnuList_RestoreOTListsAuto.Visible = False
				mnuList_RestoreOTListsManual.Visible = False

				' Add the ListNode event handlers.
				AddListMenuEventHandlers()

				' Add the FolderNode event handlers.
				AddFolderMenuEventHandlers()

				' Add the other event handlers.
				AddOtherEventHandlers()

				cmbSortOrder.SelectedIndex = 0

				' The initialized flag is set only after every handler group is wired, so
				' Terminate's IsInitialized check does not remove handlers from a partial setup.
				mbIsInitialized = True

				moCriteriaLibrary = CCriteriaRuleLibrary.GetInstance

			Finally
				goProcess.ProcessMajor = TL("")
				goMouse.Done()

				ctlNSTreeview.Visible = True
				Me.Visible = True
			End Try

		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	''' <summary>
	''' Calls ExitEditMode first so that any lock this instance already holds is released before a
	''' new one is requested. Returns True when the lock is acquired, False when another holder has
	''' it, and the default False after a logged exception.
	''' </summary>
	Public Function EnterEditMode() As Boolean

		Dim sProcName As String = String.Empty

		Try
			ExitEditMode()
			moOmniScanUILock = New System.Threading.Mutex(False, "OmniScanUI")

			Dim bAcquired As Boolean
			Try
				' A zero timeout polls the named mutex without blocking.
				bAcquired = moOmniScanUILock.WaitOne(0, False)
			Catch exAbandoned As System.Threading.AbandonedMutexException
				' The previous owner ended without releasing the lock; this instance now owns it.
				bAcquired = True
			End Try
			If bAcquired = False Then
				' The handle is closed and the field cleared, so a later ExitEditMode exits early
				' instead of releasing a mutex it never owned.
				moOmniScanUILock.Close()
				moOmniScanUILock = Nothing
				MsgBox(TL("Another application is currently editing the OmniScan lists." & vbCrLf & "Please close the OmniScan editor in the other application and try again."), vbExclamation, "OmniScan Already Opened")
				Return False
			End If

			Return True
		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Function

	''' <summary>
	''' Does nothing when no lock is held. ReleaseMutex must run on the thread that acquired the
	''' mutex or it throws ApplicationException.
	''' </summary>
	Public Sub ExitEditMode()
		Dim sProcName As String = String.Empty

		Try
			If moOmniScanUILock Is Nothing Then Exit Sub
			moOmniScanUILock.ReleaseMutex()
			moOmniScanUILock.Close()
			moOmniScanUILock = Nothing
		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	''' <summary>
	''' Raises ReleaseDatabaseObjects so listeners can drop their database objects; ReOpenDatabase
	''' raises the matching reopen event.
	''' </summary>
	Public Sub ReleaseDatabase()
		Dim sProcName As String = String.Empty

		Try
			RaiseEvent ReleaseDatabaseObjects()
		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	Public Sub ReOpenDatabase()
		Dim sProcName As String = String.Empty

		Try
			RaiseEvent ReOpenDatabaseObjects()
		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	''' <summary>
	''' The edit lock is released before the initialized check, so it is freed even when the control
	''' was never initialized. The lists are backed up only when mbUserListsChanged is set.
	''' </summary>
	Public Sub Terminate()
		Dim sProcName As String = String.Empty

		Try
			ExitEditMode()
			If IsInitialized = False Then Exit Sub

			' Remove the ListNode event handlers.
			RemoveListNodeEventHandlers()

			' Remove the FolderNode event handlers.
			RemoveFolderMenuEventHandlers()

			' Remove the other event handlers.
			RemoveOtherEventHandlers()

			If mbUserListsChanged Then
				goSymbolListManager.BackupOmniScan(False)
			End If

			mbIsInitialized = False

		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	''' <summary>
	''' The base control is positioned first. The saved sizes are applied only on the first call,
	''' and each LoadData falls back to the control's current size as the default.
	''' </summary>
	Public Sub SetPosition(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer)

		Dim sProcName As String = String.Empty

		Try
			Dim oIni As New CIni(AppPath() & "\" & "VT.otd", "INI")

			MyBase.SetPosition(nLeft, nTop, nWidth, nHeight)

			If mbPositionInitialized = False Then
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
			oIni = Nothing
		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	''' <summary>
	''' Saves the same seven keys that SetPosition reads, under the control's Name section, then
	''' releases the edit lock before base disposal.
	''' </summary>
	Public Overloads Sub Dispose()
		Dim sProcName As String = String.Empty

		Try
			Dim oIni As New CIni(AppPath() & "\" & "VT.otd", "INI")
			oIni.SaveData(Me.Name, "pnlTreeViewControlsWidth", pnlTreeViewControls.Width)
			oIni.SaveData(Me.Name, "grpStartListsHeight", grpStartLists.Height)
			oIni.SaveData(Me.Name, "StartListNameColumnWidth", colListName.Width)
			oIni.SaveData(Me.Name, "StartListCountColumnWidth", colStartCount.Width)
			oIni.SaveData(Me.Name, "CriteriaRuleTextColumnWidth", colRuleText.Width)
			oIni.SaveData(Me.Name, "CriteriaSymbolColumnWidth", colSymbol.Width)
			oIni.SaveData(Me.Name, "CriteriaCountColumnWidth", colCount.Width)
			oIni.Dispose()
			oIni = Nothing

			ExitEditMode()
			MyBase.Dispose()
		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try
	End Sub

	''' <summary>
	''' Wraps the base SetFocus so that filtered exceptions are logged.
	''' </summary>
	Public Overloads Sub SetFocus()
		Dim sProcName As String = String.Empty

		Try

			MyBase.SetFocus()

		Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName)
		End Try

	End Sub
End Class
#End If
