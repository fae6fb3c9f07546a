' Lists the TradeScope definitions stored as .otd files in the application's TradeScope folder and
' lets the user create, edit, delete and enable or disable them. Each scope is kept in three
' parallel places: mcolTradeScope holds the CTradeScope objects keyed by name, mdtTradeScopes
' holds one row per scope, and mdvTradeScopes is the view the grid is bound to. Every add and
' delete updates these stores together. Initialize must run before the form is shown, because it
' builds the table, binds the grid, loads the files and creates the reused edit dialog. Closing
' through the Close button copies the grid's Enabled checkboxes onto the scope objects and then
' raises OnInitializeAnalysis.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Friend Class frmTradeScopeManager
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Raised only from cmdClose_Click, after EnableScopes has pushed the checkbox states onto the
    ''' scope objects, so listeners see the updated Enabled flags.
    ''' </summary>
    Friend Event OnInitializeAnalysis()

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmTradeScopeManager_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        Dim sNativeErrorInfo As String = String.Empty
        Try
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Dim sNativeErrorInfo As String = String.Empty
        Try
            ' EnableScopes must run before the event is raised. Closing by Shutdown or the
            ' window's own close box skips both this copy and the event.
            Call EnableScopes()
            RaiseEvent OnInitializeAnalysis()
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cmdEdit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdEdit.Click
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Call EditTradeScope()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cmdNew_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdNew.Click
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim frmNewName As New frmTradeScopeNew
            Dim sName As String
            Dim oScope As CTradeScope

            Call frmNewName.Initialize()

            If frmNewName.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Call frmNewName.GetValue(sName)
                ' Duplicate names are skipped without a message. VB Collection keys compare
                ' case-insensitively, so "Trend" and "trend" count as the same scope.
                If Not mcolTradeScope.Contains(sName) Then
                    oScope = New CTradeScope(sName, "", False)
                    Call oScope.Initialize(True)
                    Call mcolTradeScope.Add(oScope, sName)
                    ' A new scope always enters the grid unchecked, whatever the object's own
                    ' Enabled value is.
                    mdtTradeScopes.Rows.Add(New Object() {False, oScope.Name, oScope.Description})
                End If
            End If

            frmNewName.Dispose()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cmdDelete_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDelete.Click
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim nRow As Integer
            Dim nAnswer As MsgBoxResult

            ' Deletion is refused when the view holds one row or fewer, so at least one scope
            ' always remains.
            If mdvTradeScopes.Count > 1 Then
                If tdbTradeScopes.SelectedRows.Count > 0 Then
                    ' The selected-row entry is an index into the view, not the table; the grid
                    ' wrapper disables multi-select, so only the first entry is used.
                    nRow = CType(tdbTradeScopes.SelectedRows().Item(0), Integer)
                    Dim sName As String = mdvTradeScopes(nRow)("TradeScope")

                    nAnswer = MsgBox(TL("Are you sure you want to delete " & "'%1'?", sName), MsgBoxStyle.YesNo, TL("Delete Confirmation"))

                    If nAnswer = MsgBoxResult.Yes Then
                        Dim nNewRow As Integer

                        ' Deleting through the view also deletes the underlying DataRow in
                        ' mdtTradeScopes.
                        mdvTradeScopes.Delete(nRow)

                        ' The row above the deleted one gets the selection. Deleting row 3 selects
                        ' row 2, while deleting row 0 selects the new row 0.
                        If nRow > 0 Then
                            nNewRow = nRow - 1
                        Else
                            nNewRow = nRow
                        End If

                        If mcolTradeScope.Contains(sName) Then
                            Call mcolTradeScope.Remove(sName)
                        End If

                        ' Removing the .otd file keeps the scope from reappearing the next time
                        ' InitData scans the folder.
                        Dim sPath As String = VelnoMex.modAppUtils.AppPath + "\TradeScope\" + sName + ".otd"
                        If System.IO.File.Exists(sPath) Then
                            System.IO.File.Delete(sPath)
                        End If

                        moGridScopes.SelectRow(nNewRow)
                    End If
                Else
                    MsgBox(TL("Please select a TradeScope to remove."), MsgBoxStyle.Information, TL("No TradeScope Selected"))
                End If
            Else
                MsgBox(TL("You must have at least one TradeScope at all times."), MsgBoxStyle.Information, TL("Not Enough TradeScopes"))
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Grid helper used here only to select a row after loading and after a delete.
    ''' </summary>
    Private WithEvents moGridScopes As VelnoMex.CGrid
    Private mcolTradeScope As Collection    'stores TradeScope utility classes
    ''' <summary>
    ''' Has the columns Enabled, TradeScope and Description. EnableScopes walks this table directly,
    ''' while selection code indexes through mdvTradeScopes.
    ''' </summary>
    Private mdtTradeScopes As DataTable
    ''' <summary>
    ''' Data source of tdbTradeScopes, so the grid's selected row numbers are positions in this
    ''' view.
    ''' </summary>
    Private mdvTradeScopes As DataView
    ''' <summary>
    ''' Created once in Initialize and reused for every edit. Its OnTradeScopeCreated event is
    ''' handled by TradeScopeCreated.
    ''' </summary>
    Private WithEvents mofrmTradeScope As frmTradeScope
    Private Sub Grid_DoubleClick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tdbTradeScopes.DoubleClick
        Dim sNativeErrorInfo As String = String.Empty
        Try
            Call EditTradeScope()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets every caption and tooltip through TL so the form follows the current language.
    ''' </summary>
    Protected Overloads Overrides Sub TranslateForm()
        Me.Text = TL("TradeScope Manager")

        Me.fraTemplates.Text = TL("TradeScope List")

        Me.cmdClose.Text = TL("&Close")
        Me.cmdDelete.Text = TL("&Delete")
        Me.cmdNew.Text = TL("&New")
        Me.cmdEdit.Text = TL("&Edit")

        Me.ttMain.SetToolTip(Me.cmdClose, TL("Done with TradeScope management."))
        Me.ttMain.SetToolTip(Me.cmdDelete, TL("Delete the selected TradeScope."))
        Me.ttMain.SetToolTip(Me.cmdNew, TL("Create a new TradeScope."))
        Me.ttMain.SetToolTip(Me.cmdEdit, TL("Edit the selected TradeScope."))
    End Sub

    ''' <summary>
    ''' Order matters: the table and view must exist before InitGrid binds to them, and InitData
    ''' must fill them before row 0 can be selected.
    ''' </summary>
    Friend Sub Initialize()
        mdtTradeScopes = New DataTable("TradeScopes")
        mdtTradeScopes.Columns.Add(New DataColumn("Enabled", Type.GetType("System.Boolean")))
        mdtTradeScopes.Columns.Add(New DataColumn("TradeScope", Type.GetType("System.String")))
        mdtTradeScopes.Columns.Add(New DataColumn("Description", Type.GetType("System.String")))
        mdvTradeScopes = New DataView(mdtTradeScopes)

        Call InitGrid(VelnoMex.modUtilityMain.goProfileIni)
        Call InitData()
        Call moGridScopes.SelectRow(0)

        mofrmTradeScope = New frmTradeScope
    End Sub

    ''' <summary>
    ''' When the TradeScope folder does not exist, nothing is loaded and mcolTradeScope is not
    ''' created here.
    ''' </summary>
    Private Sub InitData()
        'List the files using the file IO functions.
        Const sFOLDER As String = "\TradeScope\"
        Dim sPath As String = VelnoMex.modAppUtils.AppPath & sFOLDER
        If System.IO.Directory.Exists(sPath) Then
            Dim sFiles() As String = System.IO.Directory.GetFiles(sPath, "*.otd")
            Dim nIndex As Integer
            Dim oScope As CTradeScope

            mcolTradeScope = New Collection
            ' Reloading clears earlier rows and replaces the collection, so scanning the folder
            ' again does not duplicate entries.
            mdtTradeScopes.Rows.Clear()

            If Not sFiles Is Nothing Then
                For nIndex = 0 To sFiles.Length - 1
                    ' The scope name is the file name without its extension; for example,
                    ' "...\TradeScope\Trend.otd" gives "Trend", which is also the collection key.
                    oScope = New CTradeScope(System.IO.Path.GetFileNameWithoutExtension(sFiles(nIndex)), "", False)
                    Call oScope.Initialize(False)
                    Call mcolTradeScope.Add(oScope, oScope.Name)
                    ' Unlike new scopes, loaded scopes show the Enabled value the object holds
                    ' after Initialize(False).
                    mdtTradeScopes.Rows.Add(New Object() {oScope.Enabled, oScope.Name, oScope.Description})
                Next nIndex
            End If
        End If
    End Sub

    Private Sub InitGrid(ByVal oIni As VelnoMex.CIni)
        ' Default column widths passed to LoadGrid together with the profile ini.
        Const nCOL_COUNT As Integer = 4
        Dim nWidth(nCOL_COUNT - 1) As Integer

        nWidth(0) = 45
        nWidth(1) = 125
        nWidth(2) = 75
        nWidth(3) = 45

        Call VelnoMex.CGrid.InitGrid(tdbTradeScopes)
        Call VelnoMex.CGrid.LoadGrid(oIni, tdbTradeScopes, nWidth)

        ' No multi-select is allowed. Locking the name and description columns leaves the Enabled
        ' checkbox as the only editable cell.
        moGridScopes = New VelnoMex.CGrid(tdbTradeScopes, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectNone, False)
        tdbTradeScopes.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbTradeScopes.AllowColSelect = False
        tdbTradeScopes.Splits(0).DisplayColumns("TradeScope").Locked = True
        tdbTradeScopes.Splits(0).DisplayColumns("Description").Locked = True

        tdbTradeScopes.SetDataBinding(mdvTradeScopes, "", True)
    End Sub

    ''' <summary>
    ''' Copies each grid row's Enabled checkbox onto the matching object in mcolTradeScope, found by
    ''' the row's TradeScope name. A scope whose Path file does not exist keeps its current Enabled
    ''' value.
    ''' </summary>
    Private Sub EnableScopes()
        Dim nRow As Integer
        Dim sKey As String

        For nRow = 0 To mdtTradeScopes.Rows.Count - 1
            sKey = CType(mdtTradeScopes.Rows(nRow)("TradeScope"), String)

            If System.IO.File.Exists(CType(mcolTradeScope(sKey), CTradeScope).Path) Then
                CType(mcolTradeScope(sKey), CTradeScope).Enabled = CType(mdtTradeScopes.Rows(nRow)("Enabled"), Boolean)
            End If
        Next nRow
    End Sub

    ''' <summary>
    ''' Closes the form without calling EnableScopes or raising OnInitializeAnalysis.
    ''' </summary>
    Friend Sub Shutdown()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Adds a scope reported by the edit dialog to the collection, to the grid as an unchecked row,
    ''' and to the global goTradeScopeMgr. It does nothing when the collection was never built or
    ''' the name already exists.
    ''' </summary>
    Private Sub TradeScopeCreated(ByVal oTradeScope As CTradeScope) Handles mofrmTradeScope.OnTradeScopeCreated
        Dim sNativeErrorInfo As String = String.Empty
        Try
            If mcolTradeScope Is Nothing Then
                Exit Sub
            ElseIf mcolTradeScope.Contains(oTradeScope.Name) Then
                Exit Sub
            Else
                mcolTradeScope.Add(oTradeScope, oTradeScope.Name)
                mdtTradeScopes.Rows.Add(New Object() {False, oTradeScope.Name, oTradeScope.Description})

                modTradeScopeMain.goTradeScopeMgr.AddTradeScope(oTradeScope)
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeErrorInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the edit dialog for the selected row. Checkbox states are saved first, and the scope
    ''' object is reinitialized before the dialog opens and again after an OK result. Nothing
    ''' happens, and no message is shown, when the view is empty.
    ''' </summary>
    Private Sub EditTradeScope()
        If mdvTradeScopes.Count > 0 Then
            If tdbTradeScopes.SelectedRows.Count > 0 Then
                Call EnableScopes()
                Dim nRow As Integer = CType(tdbTradeScopes.SelectedRows().Item(0), Integer)
                Dim sName As String = mdvTradeScopes(nRow)("TradeScope")
                If mcolTradeScope.Contains(sName) Then
                    Dim oTradeScope As CTradeScope = mcolTradeScope(sName)
                    Dim nResult As System.Windows.Forms.DialogResult

                    Call oTradeScope.Initialize(True)

                    ' The dialog receives only the scope name, not the object, so changes it saves
                    ' reach oTradeScope only through the Initialize(True) call after OK.
                    Call mofrmTradeScope.Initialize(sName, "", False)
                    nResult = mofrmTradeScope.ShowDialog()
                    If nResult = System.Windows.Forms.DialogResult.OK Then
                        Call oTradeScope.Initialize(True)
                    End If
                End If
            Else
                MsgBox(TL("Please select a TradeScope to edit."), MsgBoxStyle.Information, TL("No TradeScope Selected"))
            End If
        End If
    End Sub

End Class
