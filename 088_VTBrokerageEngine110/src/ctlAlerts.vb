Imports VelnoMex
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor

Partial Friend Class ctlAlerts
  Inherits ctlBase

#Region "Event Objects and Methods"

  ''' <summary>
  ''' Raised only for a selected row whose symbol is not the all-symbols value.
  ''' </summary>
  Friend Event OnGridDoubleClick(ByVal sender As Object, ByVal e As GridClickEventArgs)

  ''' <summary>Object to contain event data when a grid is double clicked.</summary>
  Friend Structure GridClickEventArgs
    Public ReadOnly bValidClick As Boolean
    Public ReadOnly sSymbol As String
    Public ReadOnly sCountry As String
    Public ReadOnly sExchange As String
    Public ReadOnly nSymbolType As enuSymbolType
    Public ReadOnly nPeriodicity As enuPeriodicity
    Public ReadOnly nCompression As Short
    '=========================================================
    Friend Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal bValidClick As Boolean)
      Me.sSymbol = sSymbol
      Me.sCountry = sCountry
      Me.sExchange = sExchange
      Me.nSymbolType = nSymbolType
      Me.nPeriodicity = nPeriodicity
      Me.nCompression = nCompression
      Me.bValidClick = bValidClick
    End Sub
  End Structure

  Friend Event OnAddAlert()
  Friend Event OnEditAlert(ByVal nAlertID As Int32)
  ''' <summary>
  ''' Raised with the AlertID of the row. A multi-row delete in the triggered grid raises it once
  ''' per alert.
  ''' </summary>
  Friend Event OnDeleteAlert(ByVal nAlertID As Int32)

#End Region

#Region " Windows Form Designer generated code "

  '=========================================================
  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call

  End Sub

#End Region

#Region "Private Members"

  'COMMENT: If these constants change, only change their values. Do not change their names!
  Private Const INI_SECTION_SETTINGS = "HistPositions Control Settings"
  ''' <summary>
  ''' These values are the keys in the settings file. Changing a value orphans the sort users have
  ''' already saved under the old key.
  ''' </summary>
  Private Const INI_ITEM_ACTIVE_ALERTS_SORT = "Active Alerts Sort"
  Private Const INI_ITEM_TRIG_ALERTS_SORT = "Triggered Alerts Sort"

  ''' <summary>
  ''' These strings are also passed to TL, so editing them changes the translation lookup as well as
  ''' the display text.
  ''' </summary>
  Private Const DIRECTION_BELOW = "At or Below (<=)"
  Private Const DIRECTION_ABOVE = "At or Above (>=)"

  Private WithEvents moGridActiveAlerts As CGrid
  Private WithEvents moGridTrigAlerts As CGrid

  Private mdtActiveAlerts As DataTable
  Private mdtTrigAlerts As DataTable

  Private mdvActiveAlerts As DataView
  Private mdvTrigAlerts As DataView

#End Region

  '=========================================================
  Protected Overrides Sub TranslateForm()

    mnuAddAlert.Text = TL("Add Alert")
    mnuEditAlert.Text = TL("Edit Alert")
    mnuDeleteActiveAlert.Text = TL("Delete Alert")

    mnuDeleteTrigAlert.Text = TL("Delete Alert(s)")

  End Sub

  Private Sub tdbActiveAlerts_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbActiveAlerts.HeadClick
    Const sPROCEDURE As String = ""  '"tdbActiveAlerts_HeadClick"

    Dim sNativeStack As String = String.Empty
    Try

      'Diffuses the multiple selection caused by clicking on the column header
      moGridActiveAlerts.SelectRow(-1)

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub tdbTrigAlerts_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbTrigAlerts.HeadClick
    Const sPROCEDURE As String = ""  '"tdbTrigAlerts_HeadClick"

    Dim sNativeStack As String = String.Empty
    Try

      'Diffuses the multiple selection caused by clicking on the column header
      moGridTrigAlerts.SelectRow(-1)

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  ''' <summary>
  ''' On a pending grid the menu appears on any right-click, even with no rows, so Add Alert stays
  ''' reachable. Edit and Delete are hidden when nothing is selected.
  ''' </summary>
  Private Sub tdbActiveAlerts_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbActiveAlerts.MouseUp
    Const sPROCEDURE As String = ""  '"tdbActiveAlerts_MouseUp"

    Dim sNativeStack As String = String.Empty
    Try
      ' if we are outside the data. We want them to still have the context menu, but we dont want them to perform
      ' secondary actions on it.
      If e.Button = MouseButtons.Right Then
        'disables/enables contextmenu
        mnuEditAlert.Visible = tdbActiveAlerts.SelectedRows.Count > 0
        mnuDeleteActiveAlert.Visible = tdbActiveAlerts.SelectedRows.Count > 0

        mnuActiveAlerts.Show(tdbActiveAlerts, New Point(e.X, e.Y))
      End If
    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub tdbTrigAlerts_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbTrigAlerts.MouseUp
    Const sPROCEDURE As String = ""  '"tdbTrigAlerts_MouseUp"

    Dim sNativeStack As String = String.Empty
    Try

      ' do nothing if empty grid
      If mdvTrigAlerts.Count = 0 Then
        Exit Sub
      End If

      ' if they clicked with the right button and on a selected row 
      If e.Button = MouseButtons.Right AndAlso tdbTrigAlerts.SelectedRows.Count > 0 Then
        ' show menu for selected rows
        mnuTrigAlerts.Show(tdbTrigAlerts, New Point(e.X, e.Y))
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub tdbActiveAlerts_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbActiveAlerts.FormatText
    Const sPROCEDURE As String = ""  '"tdbActiveAlerts_FormatText"

    Dim sNativeStack As String = String.Empty
    Try
      ' e.Row indexes the bound view, so it must fall within 0 to Count - 1 before GridFormatText
      ' reads the row.
      If e.Row < 0 Or e.Row >= mdvActiveAlerts.Count Then
        Exit Sub
      End If

      GridFormatText(sender, e, mdvActiveAlerts)
    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub tdbTrigAlerts_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbTrigAlerts.FormatText
    Const sPROCEDURE As String = ""  '"tdbTrigAlerts_FormatText"

    Dim sNativeStack As String = String.Empty
    Try
      If e.Row < 0 Or e.Row >= mdvTrigAlerts.Count Then
        Exit Sub
      End If

      GridFormatText(sender, e, mdvTrigAlerts)
    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  ''' <summary>
  ''' Direction shows "Not Used" for the four alert types listed below. For all other types, True
  ''' shows the at-or-below text and False shows the at-or-above text. Item holds the alert's
  ''' RTField value and is shown by its type name.
  ''' </summary>
  Private Sub GridFormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs, ByVal dvDataView As DataView)
    Const sPROCEDURE As String = ""  '"GridFormatText"

    Dim sNativeStack As String = String.Empty
    Try
      Dim bDirectionBelow As Boolean
      Dim nAlertType As IAlertManager.enuAlertType
      Dim sField As String

      sField = e.Column.DataField
      If StrComp(sField, "Direction", CompareMethod.Text) = 0 Then
        bDirectionBelow = CBool(dvDataView.Item(e.Row)(sField))
        nAlertType = CInt(dvDataView.Item(e.Row).Item("Item"))
        If nAlertType <> IAlertManager.enuAlertType.ALERT_NewSignal And _
          nAlertType <> IAlertManager.enuAlertType.ALERT_NewPattern AndAlso _
          nAlertType <> IAlertManager.enuAlertType.ALERT_Indicator AndAlso _
          nAlertType <> IAlertManager.enuAlertType.ALERT_NewSignalAnySymbol Then
          If bDirectionBelow Then
            e.Value = TL(DIRECTION_BELOW)
          Else
            e.Value = TL(DIRECTION_ABOVE)
          End If

        Else
          e.Value = TL("Not Used")
        End If

      ElseIf StrComp(sField, "Item", CompareMethod.Text) = 0 Then
        'get the alert type
        nAlertType = CInt(dvDataView.Item(e.Row).Item(sField))
        'convert it to a string representation
        e.Value = CAlertUtil.AlertTypeName(nAlertType)

      End If
    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  ''' <summary>
  ''' SelectedRows holds positions in the sorted view, so values are read from mdvActiveAlerts, not
  ''' from the table.
  ''' </summary>
  Private Sub tdbActiveAlerts_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbActiveAlerts.DoubleClick
    Const sPROCEDURE As String = ""  '"tdbActiveAlerts_Click"

    Dim sNativeStack As String = String.Empty
    Try

      Dim nRow As Integer
      Dim sSymbol As String
      Dim sCountry As String
      Dim sExchange As String
      Dim nPeriodicity As enuPeriodicity
      Dim nCompression As Short
      Dim nSymbolType As enuSymbolType

      If tdbActiveAlerts.SelectedRows.Count > 0 Then
        'Interpret a double click on the single column header as a Click on the row
        nRow = tdbActiveAlerts.SelectedRows.Item(0)

        sSymbol = CStr(mdvActiveAlerts.Item(nRow).Item("Symbol"))

        ' An all-symbols alert has no single symbol to open, so no event is raised for it.
        If sSymbol = CAlertUtil.AllSymbols Then
          Exit Sub
        End If

        sCountry = CStr(mdvActiveAlerts.Item(nRow).Item("Country"))
        sExchange = CStr(mdvActiveAlerts.Item(nRow).Item("Exchange"))
        nSymbolType = mdvActiveAlerts.Item(nRow).Item("SymbolType")
        nPeriodicity = CInt(mdvActiveAlerts.Item(nRow).Item("Periodicity"))
        nCompression = mdvActiveAlerts.Item(nRow).Item("Compression")

        ' The last argument is always True here, because this code runs only when a row is
        ' selected.
        RaiseEvent OnGridDoubleClick(Me, New GridClickEventArgs(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, tdbActiveAlerts.SelectedRows.Count > 0))
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub tdbTrigAlerts_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbTrigAlerts.DoubleClick
    Const sPROCEDURE As String = ""  '"tdbTrigAlerts_Click"

    Dim sNativeStack As String = String.Empty
    Try

      Dim nRow As Integer
      Dim sSymbol As String
      Dim sCountry As String
      Dim sExchange As String
      Dim nPeriodicity As enuPeriodicity
      Dim nCompression As Short
      Dim nSymbolType As enuSymbolType

      If tdbTrigAlerts.SelectedRows.Count > 0 Then
        'Interpret a double click on the single column header as a Click on the row
        nRow = tdbTrigAlerts.SelectedRows.Item(0)

        sSymbol = CStr(mdvTrigAlerts.Item(nRow).Item("Symbol"))

        ' An all-symbols alert has no single symbol to open, so no event is raised for it.
        If sSymbol = CAlertUtil.AllSymbols Then
          Exit Sub
        End If

        sCountry = CStr(mdvTrigAlerts.Item(nRow).Item("Country"))
        sExchange = CStr(mdvTrigAlerts.Item(nRow).Item("Exchange"))
        nSymbolType = mdvTrigAlerts.Item(nRow).Item("SymbolType")
        nPeriodicity = CInt(mdvTrigAlerts.Item(nRow).Item("Periodicity"))
        nCompression = mdvTrigAlerts.Item(nRow).Item("Compression")

        ' The last argument is always True here, because this code runs only when a row is
        ' selected.
        RaiseEvent OnGridDoubleClick(Me, New GridClickEventArgs(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, tdbTrigAlerts.SelectedRows.Count > 0))
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub mnuAddAlert_Click(sender As Object, e As System.EventArgs) Handles mnuAddAlert.Click
    Const sPROCEDURE As String = ""  '"mnuAddAlert_Click"

    Dim sNativeStack As String = String.Empty
    Try

      RaiseEvent OnAddAlert()

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub mnuEditAlert_Click(sender As System.Object, e As System.EventArgs) Handles mnuEditAlert.Click
    Const sPROCEDURE As String = ""  '"mnuEditAlert_Click"

    Dim sNativeStack As String = String.Empty
    Try

      Dim nRow As Integer
      Dim nAlertID As Integer

      'get the selected row, 0 or 1 rows can be selected
      If tdbActiveAlerts.SelectedRows.Count > 0 Then

        nRow = CInt(tdbActiveAlerts.SelectedRows.Item(0))

        'determine the alertID
        nAlertID = CInt(mdvActiveAlerts.Item(nRow).Item("AlertID"))

        RaiseEvent OnEditAlert(nAlertID)

      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  Private Sub mnuDeleteActiveAlert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDeleteActiveAlert.Click
    Const sPROCEDURE As String = ""  '"mnuDeleteActiveAlert_Click"

    Dim sNativeStack As String = String.Empty
    Try

      Dim nRow As Integer
      Dim nAlertID As Integer

      'get the selected row, 0 or 1 rows can be selected
      If tdbActiveAlerts.SelectedRows.Count > 0 Then

        nRow = CInt(tdbActiveAlerts.SelectedRows.Item(0))

        ' Skips a selection left pointing past the end of the view after rows were removed.
        If nRow < mdvActiveAlerts.Count Then
          'determine the alertID
          nAlertID = CInt(mdvActiveAlerts.Item(nRow).Item("AlertID"))

          RaiseEvent OnDeleteAlert(nAlertID)
        End If

      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  ''' <summary>
  ''' All alert IDs are collected before any event is raised. A handler that removes rows shifts
  ''' positions in the view, and reading positions after that would pick the wrong alerts. Positions
  ''' at or beyond Count are skipped.
  ''' </summary>
  Private Sub mnuDeleteTrigAlert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDeleteTrigAlert.Click
    Const sPROCEDURE As String = ""  '"mnuDeleteTrigAlert_Click"

    Dim sNativeStack As String = String.Empty
    Try

      Dim oColl As New Collections.ArrayList
      Dim nSelRows() As Integer
      Dim nRowCount As Integer
      Dim nRow As Integer
      Dim nAlertID As Integer

      'Get the multi-selected rows
      ReDim nSelRows(-1)
      For nRowCount = 0 To tdbTrigAlerts.SelectedRows.Count - 1
        ReDim Preserve nSelRows(nRowCount)
        nSelRows(nRowCount) = tdbTrigAlerts.SelectedRows.Item(nRowCount)
      Next nRowCount

      If Not nSelRows Is Nothing Then
        If nSelRows.Length > 0 Then
          'Deletes backwards
          Array.Reverse(nSelRows)
          For Each nRow In nSelRows
            If nRow < mdvTrigAlerts.Count Then
              'determine the alertID
              nAlertID = CInt(mdvTrigAlerts.Item(nRow).Item("AlertID"))
              oColl.Add(nAlertID)
            End If
          Next nRow

          ' OnDeleteAlert is raised once per selected alert, in descending row position order.
          For Each nAlertID In oColl
            RaiseEvent OnDeleteAlert(nAlertID)
          Next
        End If
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
    End Try

  End Sub

  ''' <summary>
  ''' The order matters. The tables must exist before the views are built on them, and the views
  ''' must exist before InitializeGrids binds the grids to them. The saved sort is applied after
  ''' binding, and the grid headers are then matched to it.
  ''' </summary>
  Friend Sub Initialize(ByVal oINI As CIni)
  
    InitializeDataTables()

    mdvActiveAlerts = New DataView(mdtActiveAlerts)
    mdvTrigAlerts = New DataView(mdtTrigAlerts)

    InitializeGrids(oINI)
    
    ' A saved sort must name existing columns, and assigning an unknown column name throws. [Time]
    ' is valid only for the triggered view.
    mdvActiveAlerts.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_ACTIVE_ALERTS_SORT, "[Symbol] Asc")
    mdvTrigAlerts.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_TRIG_ALERTS_SORT, "[Time] Asc")
   
    'if sorts were not set, set defaults
    If mdvActiveAlerts.Sort Is Nothing OrElse mdvActiveAlerts.Sort.Length = 0 Then
      mdvActiveAlerts.Sort = "[Symbol] Asc"
    End If
    If mdvTrigAlerts.Sort Is Nothing OrElse mdvTrigAlerts.Sort.Length = 0 Then
      mdvTrigAlerts.Sort = "[Time] Asc"
    End If

    'set grid headers compatible with current sort
    CDBUtils.SetSort(mdvActiveAlerts.Sort, tdbActiveAlerts)
    CDBUtils.SetSort(mdvTrigAlerts.Sort, tdbTrigAlerts)

  End Sub

  ''' <summary>
  ''' Clone copies the columns and the AlertID primary key but no rows. Time is added after the
  ''' clone, so only the triggered table has it.
  ''' </summary>
  Private Sub InitializeDataTables()

    ' A one-element array, because the primary key is the single AlertID column.
    Dim oColumns(0) As DataColumn

    'create the active alerts table
    mdtActiveAlerts = New DataTable("ActiveAlerts")
    'id of the alert. i could probably take this column off.
    mdtActiveAlerts.Columns.Add("AlertID", Type.GetType("System.Int32"))
    'corresponds to the symbol of the Alert
    mdtActiveAlerts.Columns.Add("Symbol", Type.GetType("System.String"))
    'contains the the country of the symbol
    mdtActiveAlerts.Columns.Add("Country", Type.GetType("System.String"))
    'exchange that the symbol belongs too.
    mdtActiveAlerts.Columns.Add("Exchange", Type.GetType("System.String"))
    'which type of symbol
    mdtActiveAlerts.Columns.Add("SymbolType", Type.GetType("System.Int16"))
    'corresponds to the periodicity at which the symbol will be checked
    mdtActiveAlerts.Columns.Add("Periodicity", GetType(enuPeriodicity))
    'corresponds to the compression (i.e. 30 minutes, 60 minutes etc.)
    mdtActiveAlerts.Columns.Add("Compression", GetType(Short))
    'corresponds to the alerttype property in the alert
    mdtActiveAlerts.Columns.Add("Item", Type.GetType("System.Int16"))
    'corresponds to the direction of the alert AtOrBelowValue
    mdtActiveAlerts.Columns.Add("Direction", Type.GetType("System.Boolean"))
    ' corresponds to the trigger of the alert.
    mdtActiveAlerts.Columns.Add("Trigger", Type.GetType("System.Single"))
    'value is deprecated.
    mdtActiveAlerts.Columns.Add("Value", Type.GetType("System.Single"))

    'Sets primary key
    oColumns(0) = mdtActiveAlerts.Columns.Item("AlertID")
    mdtActiveAlerts.PrimaryKey = oColumns

    'create a new table by cloning. Same columns as active alerts.
    mdtTrigAlerts = mdtActiveAlerts.Clone
    'Extension of the active alerts column set
    mdtTrigAlerts.Columns.Add("Time", Type.GetType("System.DateTime"))

  End Sub

  Private Sub InitializeGrids(ByVal oINI As CIni)
    'COMMENT: The current methodology for determining default column widths is based solely on which
    '   version of UP the user was upgraded from. Eventually, the widths should maybe be based off of
    '   what the original width(s) were if the user reset the ini file. Perhaps there can be a DEFAULT value
    '   in the ini file containing all the original widths if modifications are made in the future.
    'COMMENT: Default column widths can be saved in the ini file to accommodate having a Reset function
    Dim aryActiveCol() As Integer = {65, 75, 100, 70, 80}
    Dim aryTrigCol() As Integer = {65, 75, 100, 70, 40, 80}

    CGrid.InitGrid(tdbActiveAlerts)
    CGrid.InitGrid(tdbTrigAlerts)

    CGrid.LoadGrid(oINI, tdbActiveAlerts, aryActiveCol)
    CGrid.LoadGrid(oINI, tdbTrigAlerts, aryTrigCol)

    'sorting should be done on the datview/datatable
    moGridActiveAlerts = New CGrid(tdbActiveAlerts, CGrid.enuMultiSelect.enuMultiSelectSimple, True)
    ' The triggered grid allows extended multi-selection, which is why its delete handles several
    ' rows. The pending grid's edit and delete use only the first selected row.
    moGridTrigAlerts = New CGrid(tdbTrigAlerts, CGrid.enuMultiSelect.enuMultiSelectExtended, True)

    moGridActiveAlerts.PageOneRow = True
    moGridTrigAlerts.PageOneRow = True

    ' disable marquee selection
    tdbActiveAlerts.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
    tdbTrigAlerts.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
    ' disable column selection
    tdbActiveAlerts.AllowColSelect = False
    tdbTrigAlerts.AllowColSelect = False
    ' route the display text through the FormatText event
    tdbActiveAlerts.Splits(0).DisplayColumns("Direction").DataColumn.NumberFormat = "FormatText Event"
    tdbTrigAlerts.Splits(0).DisplayColumns("Direction").DataColumn.NumberFormat = "FormatText Event"
    tdbActiveAlerts.Splits(0).DisplayColumns("Item").DataColumn.NumberFormat = "FormatText Event"
    tdbTrigAlerts.Splits(0).DisplayColumns("Item").DataColumn.NumberFormat = "FormatText Event"
    'this allows the grid to retrieve the correct row values during the format event.
    tdbActiveAlerts.FetchRowStyles = True
    tdbTrigAlerts.FetchRowStyles = True

    tdbActiveAlerts.Splits(0).Caption = TL("Pending Alerts")
    tdbTrigAlerts.Splits(0).Caption = TL("Triggered Alerts")

    tdbActiveAlerts.SetDataBinding(mdvActiveAlerts, "", True)
    tdbTrigAlerts.SetDataBinding(mdvTrigAlerts, "", True)

  End Sub

  ''' <summary>
  ''' Grid layout and both sort strings are saved before the views are disposed, because the sort is
  ''' read from them. After this, the tables, views and grid helpers are Nothing until Initialize is
  ''' called again.
  ''' </summary>
  Friend Sub Terminate(ByVal oINI As CIni)

    'saving column widths, positions etc
    CGrid.SaveGrid(oINI, tdbActiveAlerts)
    CGrid.SaveGrid(oINI, tdbTrigAlerts)

    oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_ACTIVE_ALERTS_SORT, mdvActiveAlerts.Sort)
    oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_TRIG_ALERTS_SORT, mdvTrigAlerts.Sort)

    'Disposes and destroys all data tables
    mdtActiveAlerts.Dispose()
    mdtTrigAlerts.Dispose()
    mdvActiveAlerts.Dispose()
    mdvTrigAlerts.Dispose()

    mdtActiveAlerts = Nothing
    mdtTrigAlerts = Nothing
    mdvActiveAlerts = Nothing
    mdvTrigAlerts = Nothing

    moGridActiveAlerts = Nothing
    moGridTrigAlerts = Nothing

  End Sub

  ''' <summary>
  ''' Armed alerts go to the pending table and every other status goes to the triggered table.
  ''' RemoveAlert runs first for two reasons: a status change then moves the row rather than copying
  ''' it, and re-adding an existing ID does not break the AlertID primary key, which would throw on
  ''' Rows.Add.
  ''' </summary>
  Friend Sub AddAlert(ByVal oAlert As IAlert)
    Dim oDR As DataRow

    'clear out the datarow if there is one.
    RemoveAlert(oAlert.AlertID)

    'determine if we have to add the datarow to the active or triggered alerts
    If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active Then
      oDR = mdtActiveAlerts.NewRow
    Else
      oDR = mdtTrigAlerts.NewRow
    End If

    oDR("AlertID") = oAlert.AlertID
    oDR("Symbol") = oAlert.Symbol
    oDR("Country") = oAlert.Country
    oDR("Exchange") = oAlert.Exchange
    oDR("SymbolType") = oAlert.SymbolType
    oDR("Periodicity") = oAlert.Periodicity
    oDR("Compression") = oAlert.Compression
    oDR("Item") = oAlert.RTField
    oDR("Direction") = oAlert.DirectionBelow
    oDR("Trigger") = oAlert.Limit
    oDR("Value") = oAlert.RTValueHit

    If oAlert.Status = IAlertManager.enuAlertStatus.Alert_Active Then
      mdtActiveAlerts.Rows.Add(oDR)
    Else
      ' Time exists only in the triggered table. Setting it on a pending row would throw, so it is
      ' set only in this branch.
      oDR("Time") = oAlert.DateHit
      mdtTrigAlerts.Rows.Add(oDR)
    End If

  End Sub

  ''' <summary>
  ''' A status change can move the row from one grid to the other and shifts row positions in both
  ''' views. Both grids therefore refresh their selections after the row is put back.
  ''' </summary>
  Friend Sub UpdateAlert(ByVal oAlert As IAlert)

    ' update the state of the card
    ' remove the card if it is no longer ready.
    RemoveAlert(oAlert.AlertID)

    ' add the card back
    AddAlert(oAlert)

    moGridActiveAlerts.UpdateRowSelections(True)
    moGridTrigAlerts.UpdateRowSelections(True)

  End Sub

  ''' <summary>
  ''' Both tables are searched because an alert ID lives in at most one of them, and the caller need
  ''' not know which. Each view gets its own filter, so the bound views mdvActiveAlerts and
  ''' mdvTrigAlerts keep their sort and rows. The temporary views are disposed before returning.
  ''' </summary>
  Friend Sub RemoveAlert(ByVal nAlertID As Integer)

    Dim dvActive As DataView
    Dim dvTrig As DataView

    dvActive = New DataView(mdtActiveAlerts)
    dvTrig = New DataView(mdtTrigAlerts)
    'search both datatables for the corresponding alert.

    dvActive.RowFilter = "[AlertID] = " & nAlertID
    dvTrig.RowFilter = dvActive.RowFilter
    'delete the row from the active alert table
    If dvActive.Count > 0 Then
      dvActive.Delete(0)
    End If
    'delete the row from the trigger alert table
    If dvTrig.Count > 0 Then
      dvTrig.Delete(0)
    End If

    dvActive.Dispose()
    dvTrig.Dispose()

  End Sub

End Class
