' Shows the formula building blocks of the shared CFormulaBuildingBlocksMgr in a list, filtered by
' a category box and by the user type, and builds the text to insert for the selected block.
' Initialize must run first: it sets the user type and insert options, fills the manager, restores
' both column widths from the ini file and fills the categories; SaveSettings writes the widths
' back. Every change of category, of the long-name option or of the added blocks goes through
' CheckColumnSettings, which rebuilds the list and puts each CFormulaBuildingBlock in its row's
' Tag, where InsertText reads it back. The host hears of category changes through CategoryChanged
' and of double clicks through InsertSelectedBlock.
Imports System.Runtime.InteropServices
Imports VelnoMex

''' <summary>
''' The list of formula building blocks (CFormulaBuildingBlocksMgr): a category box and the blocks
''' of the category that the user type may use. InsertText is the selected block's text with the
''' long names, parameters and code-only choices; a double click asks to insert it.
''' </summary>
Public Class ctlFormulaBuildingBlocks
    Inherits UserControl

    ''' <summary>
    ''' Raised only on a double click with a row selected; the host then reads InsertText to get the
    ''' text.
    ''' </summary>
    Public Event InsertSelectedBlock(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' FillCategories stores msCategory before selecting it, so refilling the box never raises
    ''' this, while SetCategory with a listed, different name does.
    ''' </summary>
    Public Event CategoryChanged(ByVal sNewCategory As String)

    ''' <summary>
    ''' Ini section under which the two column widths are loaded and saved.
    ''' </summary>
    Private Const msSECTION As String = "FormulaBuildingBlocks"

    Private WithEvents cmbCategory As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private WithEvents lvwBlocks As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False}
    Private moBlocksMgr As CFormulaBuildingBlocksMgr
    ''' <summary>
    ''' Starts at the all category; SetCategory may store a name that is not in the box yet.
    ''' </summary>
    Private msCategory As String = CFormulaBuildingBlocksMgr.ALL_CATEGORY

    ''' <summary>
    ''' These public fields do not refresh the list when changed; only InsertLongNames does, until
    ''' CheckColumnSettings runs.
    ''' </summary>
    Public InsertParameters As Boolean
    Public InsertCodeOnly As Boolean
    Public UserType As Editor.Enums.UserType
    Private mbInsertLongNames As Boolean

    Public Sub New()
        ' Column 0 and 1 are the indices Initialize and SaveSettings use for the stored widths.
        lvwBlocks.Columns.Add(TL("Name"), 110)
        lvwBlocks.Columns.Add(TL("Formula"), 200)
        ' The list goes in first and the combo box last, so the box keeps the top strip and the
        ' list fills the rest.
        Controls.Add(lvwBlocks)
        Controls.Add(cmbCategory)
    End Sub

    ''' <summary>Whether the long names are inserted (and listed).</summary>
    Public Property InsertLongNames As Boolean
        Get
            Return mbInsertLongNames
        End Get
        Set(ByVal bValue As Boolean)
            mbInsertLongNames = bValue
            ' Rebuilds the list so the Name column and the formula text switch between long and
            ' short names.
            CheckColumnSettings()
        End Set
    End Property

    Public ReadOnly Property Category As String
        Get
            Return msCategory
        End Get
    End Property

    ''' <summary>The selected block's text; "" with none selected.</summary>
    Public ReadOnly Property InsertText As String
        Get
            If lvwBlocks.SelectedItems.Count = 0 Then Return ""
            ' Uses the same GetBlockText call as the Formula column, so the inserted text matches
            ' what the row shows.
            Return CType(lvwBlocks.SelectedItems(0).Tag, CFormulaBuildingBlock).GetBlockText(InsertLongNames, InsertParameters, InsertCodeOnly, InsertParameters)
        End Get
    End Property

    ''' <summary>
    ''' Builds the blocks (operators, language functions, price data, criteria library as asked)
    ''' and lists the categories the user type may use, with sCategory selected.
    ''' </summary>
    Public Sub Initialize(ByVal sCategory As String, ByVal bInsertLongNames As Boolean, ByVal bInsertParameters As Boolean, ByVal sIniPath As String,
                          ByVal bAddOperators As Boolean, ByVal bAddLanguageKeywords As Boolean, ByVal bAddPriceData As Boolean, ByVal bAddNamedFormulas As Boolean,
                          ByVal enuUserType As Editor.Enums.UserType)
        ' FilterNativeException fills this with native exception details for the log.
        Dim sNativeError As String = String.Empty

        Try
            UserType = enuUserType
            InsertParameters = bInsertParameters
            ' The field is set, not the property, so no rebuild runs here; FillCategories rebuilds
            ' the list once at the end.
            mbInsertLongNames = bInsertLongNames
            moBlocksMgr = CFormulaBuildingBlocksMgr.GetInstance()
            moBlocksMgr.Initialize(bAddOperators, bAddLanguageKeywords, bAddPriceData, bAddNamedFormulas)

            ' The current widths from New are passed to LoadData as the values to fall back on.
            Using oIni As New CIni(sIniPath, "INI")
                lvwBlocks.Columns(0).Width = oIni.LoadData(msSECTION, "NameWidth", lvwBlocks.Columns(0).Width)
                lvwBlocks.Columns(1).Width = oIni.LoadData(msSECTION, "FormulaWidth", lvwBlocks.Columns(1).Width)
            End Using
            ' Runs after the options are set, since it rebuilds the list with them.
            FillCategories(sCategory)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    ''' <summary>Adds blocks (CFormulaBuildingBlock) to the list; False when a name was taken.</summary>
    Public Function AddBuildingBlocks(ByRef colFormulaBuildingBlocks As SortedList) As Boolean
        ' Before Initialize there is no manager, so nothing is added and False is returned.
        If moBlocksMgr Is Nothing Then Return False
        AddBuildingBlocks = moBlocksMgr.AddBuildingBlocks(colFormulaBuildingBlocks)
        ' Refills the box, keeping the current category if it is still listed, otherwise falling
        ' back to the all category.
        FillCategories(msCategory)
    End Function

    Public Sub SetCategory(ByVal sCategory As String)
        ' A listed name is selected, which rebuilds the list and raises CategoryChanged through
        ' SelectedIndexChanged; an unlisted one is only stored, with no rebuild.
        If cmbCategory.Items.Contains(sCategory) Then
            cmbCategory.SelectedItem = sCategory
        Else
            msCategory = sCategory
        End If
    End Sub

    Public Sub SaveSettings(ByVal sIniPath As String)
        Using oIni As New CIni(sIniPath, "INI")
            oIni.SaveData(msSECTION, "NameWidth", lvwBlocks.Columns(0).Width)
            oIni.SaveData(msSECTION, "FormulaWidth", lvwBlocks.Columns(1).Width)
        End Using
    End Sub

    ''' <summary>Lists the category's blocks under the names they insert.</summary>
    Public Sub CheckColumnSettings()
        lvwBlocks.BeginUpdate()
        lvwBlocks.Items.Clear()
        ' With no manager yet, or no collection for the category, the list is left empty.
        Dim colBlocks As SortedList = If(moBlocksMgr Is Nothing, Nothing, moBlocksMgr.GetBlockCollection(msCategory))
        If colBlocks IsNot Nothing Then
            For Each oBlock As CFormulaBuildingBlock In colBlocks.Values
                ' A block is hidden when its excluded types share any flag with UserType: excluded
                ' 6 (flags 2 and 4) with UserType 4 gives 4, so it is skipped.
                If (oBlock.enuExcludedUserTypes And UserType) <> 0 Then Continue For
                ' A block with no long name shows its short name even with long names on.
                Dim oItem As ListViewItem = lvwBlocks.Items.Add(If(InsertLongNames AndAlso oBlock.LongName.Length > 0, oBlock.LongName, oBlock.ShortName))
                oItem.SubItems.Add(oBlock.GetBlockText(InsertLongNames, InsertParameters, InsertCodeOnly, InsertParameters))
                ' InsertText reads the block back from here.
                oItem.Tag = oBlock
            Next
        End If
        lvwBlocks.EndUpdate()
    End Sub

    Private Sub FillCategories(ByVal sCategory As String)
        cmbCategory.Items.Clear()
        ' Needs Initialize to have set moBlocksMgr; the all category is always offered, the others
        ' only if allowed for UserType.
        For Each sName As String In moBlocksMgr.Categories
            If sName = CFormulaBuildingBlocksMgr.ALL_CATEGORY OrElse moBlocksMgr.IsCategoryAvailableForUserType(sName, UserType) Then cmbCategory.Items.Add(sName)
        Next
        msCategory = If(cmbCategory.Items.Contains(sCategory), sCategory, CFormulaBuildingBlocksMgr.ALL_CATEGORY)
        cmbCategory.SelectedItem = msCategory
        CheckColumnSettings()
    End Sub

    Private Sub cmbCategory_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbCategory.SelectedIndexChanged
        ' Ignores a cleared selection and a re-pick of the current category, which is how
        ' FillCategories avoids raising the event.
        If cmbCategory.SelectedItem Is Nothing OrElse CStr(cmbCategory.SelectedItem) = msCategory Then Exit Sub
        msCategory = CStr(cmbCategory.SelectedItem)
        CheckColumnSettings()
        RaiseEvent CategoryChanged(msCategory)
    End Sub

    Private Sub lvwBlocks_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles lvwBlocks.DoubleClick
        If lvwBlocks.SelectedItems.Count > 0 Then RaiseEvent InsertSelectedBlock(Me, EventArgs.Empty)
    End Sub

End Class
