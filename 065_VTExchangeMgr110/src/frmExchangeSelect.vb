' A fixed-size dialog, laid out in code, that lists the exchanges of goTradePeriodMgr as "country
' - exchange" with the manager's default preselected. OK, Enter or a double-click copies the
' chosen entry into Country and Exchange and closes the dialog with OK. Cancel or Escape closes it
' with Cancel and leaves both empty.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Lets the user pick one exchange of the trade period manager (goTradePeriodMgr); Country and
''' Exchange hold the choice once the dialog returns OK.
''' </summary>
Friend Class frmExchangeSelect
    Inherits System.Windows.Forms.Form

    Public WithEvents lstExchanges As New ListBox
    Public WithEvents cmdOK As New Button
    Public WithEvents cmdCancel As New Button

    Private msCountry As String = String.Empty
    Private msExchange As String = String.Empty

    Public Sub New()
        MyBase.New()
        Me.Text = "Select Exchange"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(260, 300)
        lstExchanges.SetBounds(8, 8, 244, 252)
        cmdOK.SetBounds(96, 268, 75, 24)
        cmdOK.Text = "OK"
        cmdCancel.SetBounds(177, 268, 75, 24)
        cmdCancel.Text = "Cancel"
        cmdCancel.DialogResult = DialogResult.Cancel
        ' cmdOK sets no DialogResult of its own, so Enter or OK closes the dialog only once the
        ' handler sets one, and with no selection the dialog stays open.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
        Me.Controls.AddRange(New Control() {lstExchanges, cmdOK, cmdCancel})

        ' Entries are "country|exchange"; the default exchange starts selected.
        Dim sEntry As String
        For Each sEntry In goTradePeriodMgr.ExchangesCountriesList
            lstExchanges.Items.Add(New ListItem(sEntry, sEntry.Replace("|", " - ")))
            ' The comparison ignores case, and when no entry matches, no item starts selected.
            If StrComp(sEntry, goTradePeriodMgr.DefaultCountry & "|" & goTradePeriodMgr.DefaultExchange, CompareMethod.Text) = 0 Then
                lstExchanges.SelectedIndex = lstExchanges.Items.Count - 1
            End If
        Next
    End Sub

    Public ReadOnly Property Country() As String
        Get
            Country = msCountry
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Exchange = msExchange
        End Get
    End Property

    Private Sub cmdOK_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdOK.Click, lstExchanges.DoubleClick
        Dim sNativeInfo As String = String.Empty
        Try
            If lstExchanges.SelectedIndex < 0 Then Exit Sub
            ' The item's data keeps the raw "country|exchange" entry, so splitting it recovers
            ' both parts, and the display text with " - " is never parsed.
            Dim asEntry() As String = CStr(CType(lstExchanges.SelectedItem, ListItem).oData).Split("|"c)
            msCountry = asEntry(0)
            msExchange = asEntry(1)
            ' Setting DialogResult closes a modal dialog, which is also how the double-click path
            ' ends.
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
End Class
