' Modal dialog that asks the user to pick a source table or worksheet, and then one of its fields
' or columns, for a symbol import. Display stores the importer, fills the table list and selects
' its first entry. That selection raises the table handler, which asks the stored importer for the
' table's fields and refills the field list. When the dialog closes with OK, the chosen names go
' back through the ByRef arguments.
Imports ZenveLor
Imports System.Runtime.InteropServices
<ComClass("6FCC2CBC-1C61-409E-9D3C-2E734C7BD309", "AAB0812B-FA62-4957-8F82-A5C937D638C4")> _
Public Class frmSelectSymbolLoc
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Display sets this before any table is added, because LoadFields reads it whenever the table
    ''' selection changes.
    ''' </summary>
    Private moSymImport As CSymbolImport

    Private Sub cmbTables_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbTables.SelectedIndexChanged
        Dim sMsg As String = String.Empty

        Try

            ' The combo holds table names as strings, so the selected item names the table whose
            ' fields are loaded.
            LoadFields(CStr(cmbTables.SelectedItem))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Public Function Display(ByVal oSymbolImporter As CSymbolImport,
                            ByVal nImportType As enuImportType,
                            ByRef sSelectedTable As String,
                            ByRef sSelectedField As String) As Boolean

        Dim sMsg As String = String.Empty

        Try

            If oSymbolImporter Is Nothing Then Return False
            ' For a source with no fields, Display returns True at once without showing the dialog
            ' and leaves both ByRef names unchanged.
            If oSymbolImporter.HasFields(nImportType) = False Then
                Return True
            End If

            ' set the symbol import var
            moSymImport = oSymbolImporter


            ' load the tables in the list
            Dim oTableNames As SortedList(Of String, String) = oSymbolImporter.ReadTables(nImportType)
            If oTableNames Is Nothing Then Return False

            ' changed for excel
            If oSymbolImporter.IsWorksheet(nImportType) = True Then
                lblTitle.Text = TL("Select the worksheet and column name you would like to import symbols from.")
                lblTable.Text = TL("Worksheet:")
                lblField.Text = TL("Column:")
            Else
                lblTitle.Text = TL("Select the table and field name you would like to import symbols from.")
                lblTable.Text = TL("Table:")
                lblField.Text = TL("Field:")
            End If

            ' copy the list entries into the combo box
            For Each sEntry As String In oTableNames.Values
                cmbTables.Items.Add(sEntry)
            Next sEntry
            ' Moving the selection to index 0 fires cmbTables_SelectedIndexChanged, so the field
            ' list is filled before the dialog is shown.
            cmbTables.SelectedIndex = 0

            ' display the form as a modal dialog because we want it
            ' to be on top when it is displayed so the user must handle it
            ' before proceeding back to the user's called to put the dialog up
            ' and display this form.
            Me.ShowDialog()

            ' Any result other than OK, such as closing the dialog, returns False and leaves the
            ' ByRef names unchanged.
            If MyBase.DialogResult = Windows.Forms.DialogResult.OK Then
                ' get the user selected table and field
                sSelectedTable = CStr(cmbTables.SelectedItem)
                sSelectedField = CStr(cmbFields.SelectedItem)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, False)
        End Try
    End Function

    Private Sub LoadFields(ByVal sTableName As String)
        ' Clearing first keeps the previous table's fields out of the list.
        cmbFields.Items.Clear()
        Dim oFields As SortedList(Of String, String) = moSymImport.ReadFields(sTableName)
        Dim sFieldName As String
        For Each sFieldName In oFields.Values
            cmbFields.Items.Add(sFieldName)
        Next
        ' A table with no fields leaves the field list empty with no selection.
        If cmbFields.Items.Count > 0 Then
            cmbFields.SelectedIndex = 0
        End If
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Select Symbol Location")
        ' This is the table wording; Display sets either the worksheet or the table wording itself
        ' for the current source.
        lblTitle.Text = TL("Select the table and field name you would like to import symbols from.")
        lblTable.Text = TL("Table:")
        lblField.Text = TL("Field:")
        fraLocation.Text = TL("Symbol Location")
    End Sub

End Class
