' Lets the user pick one MarketScans list and name a group for it, returning both choices through
' ByRef arguments. GetMarketScan fills the combo from goMarketScans, seeds the group name with the
' first caption, and shows the form modally. The closing handler blocks OK while the name is
' blank, and each selection change overwrites the name with that list's caption.
Imports ZenveLor
Imports VelnoMex
Imports VTNDSServices110
<ComClass("ADB5DFC4-9153-4959-9738-385DBD970BA6", "CAC4983A-B50D-4A42-9D9D-0814AEB69E21", "C926BFD8-7D54-4D65-BAA2-372BE7C22DC6")> _
Public Class frmAddMarketScansGroup

    ''' <summary>
    ''' Returns True only on an OK close, and the three outputs are assigned only on that path. A
    ''' filtered exception is logged and the function ends with its default result, False.
    ''' </summary>
    Public Function GetMarketScan( _
                         ByRef sGroupName As String, _
                         ByRef sScanName As String, _
                         ByRef sScanId As String) As Boolean
        Dim saID() As String
        Dim saCaption() As String
        Dim nNumScans As Integer
        Dim x As Integer
        Dim sNatErrInfo As String = String.Empty
        Try

            If goMarketScans.IsInstalled() = False Then
                MsgBox("MarketScans is not installed.", MsgBoxStyle.Exclamation, TL("MarketScans not Installed"))
                GetMarketScan = False
                Exit Function
            End If

            ' GetLists fills two parallel arrays and returns their count, so index x of saCaption
            ' and saID describes the same list.
            nNumScans = goMarketScans.GetLists(saCaption, saID)
            If nNumScans = 0 Then
                MsgBox("No MarketScans lists available.", MsgBoxStyle.Exclamation, TL("No MarketScans Lists"))
                GetMarketScan = False
                Exit Function
            End If

            cmbMarketScan.Items.Clear()
            For x = 0 To nNumScans - 1
                cmbMarketScan.Items.Add(New ListItem(saID(x), saCaption(x)))
            Next x
            ' Selecting index 0 raises SelectedIndexChanged, which already copies that caption
            ' into the group name.
            cmbMarketScan.SelectedIndex = 0
            txtGroupName.Text = saCaption(0)

            If Me.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then
                GetMarketScan = False
                Exit Function
            End If

            ' Each entry holds the id in oData and the caption in sCaption, so both outputs come
            ' from the same selected item.
            sScanName = CType(cmbMarketScan.Items(cmbMarketScan.SelectedIndex), ListItem).sCaption
            sScanId = CStr(CType(cmbMarketScan.Items(cmbMarketScan.SelectedIndex), ListItem).oData)
            sGroupName = txtGroupName.Text

            GetMarketScan = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
        End Try
    End Function

    Private Sub frmAddMarketScansGroup_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim sNatErrInfo As String = String.Empty
        Try

            ' A name of only spaces counts as empty. Cancelling keeps the dialog open, so
            ' ShowDialog has not returned yet.
            If Me.DialogResult = System.Windows.Forms.DialogResult.OK AndAlso txtGroupName.Text.Trim() = String.Empty Then
                MsgBox(TL("Please Enter a Group Name"), MsgBoxStyle.Exclamation, "No Group Name")
                e.Cancel = True
                Exit Sub
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, True)
        End Try
    End Sub

    Private Sub cmbMarketScan_SelectedIndexChanged _
                (ByVal sender As System.Object, ByVal e As System.EventArgs) _
                Handles cmbMarketScan.SelectedIndexChanged
        Dim sNatErrInfo As String = String.Empty
        Try

            ' This replaces anything the user typed, so a custom name must be entered after
            ' choosing the list.
            txtGroupName.Text = CType(cmbMarketScan.Items(cmbMarketScan.SelectedIndex), ListItem).sCaption

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, True)
        End Try
    End Sub

End Class
