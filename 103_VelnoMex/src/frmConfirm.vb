' Shows a confirmation message and turns each of its two buttons into a configurable result.
' YesDefault and NoDefault hold the VB codes vbYes, vbNo or vbCancel for the OK and Cancel
' buttons. Each click handler maps its code to a DialogResult in mResponse, sets Cancelled for
' vbCancel, and hides the form, which ends the modal ShowDialog. ShowDialog then returns mResponse
' instead of the base result.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class frmConfirm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts as Cancel, so closing the window without a button, or a code outside the three
    ''' handled, returns Cancel on the first showing.
    ''' </summary>
    Private mResponse As DialogResult = Windows.Forms.DialogResult.Cancel
    Private mbCancelled As Boolean
    Private mnYesDef As Integer
    Private mnNoDef As Integer
    Public Property NoDefault() As Integer
        Get
            NoDefault = mnNoDef
        End Get
        Set(ByVal value As Integer)
            mnNoDef = value
        End Set
    End Property
    Public Property YesDefault() As Integer
        Get
            YesDefault = mnYesDef
        End Get
        Set(ByVal value As Integer)
            mnYesDef = value
        End Set
    End Property

    Public Property Cancelled() As Boolean

        Get

            Cancelled = mbCancelled

        End Get
        Set(ByVal value As Boolean)
            mbCancelled = value
        End Set
    End Property

    Public Overloads Property Text() As String
        Get
            Text = txtMessage.Text
        End Get
        Set(ByVal Value As String)
            txtMessage.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' Hides the base ShowDialog for callers typed as frmConfirm, so they get the button mapping
    ''' rather than the form's own DialogResult.
    ''' </summary>
    Public Overloads Function ShowDialog() As DialogResult
        MyBase.ShowDialog()

        ShowDialog = mResponse

    End Function

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Select Case mnNoDef
            Case vbCancel
                mResponse = Windows.Forms.DialogResult.Cancel
                ' The handlers only ever set Cancelled to True and never clear it, so it stays
                ' True on later showings unless the caller resets it.
                mbCancelled = True
            Case vbYes
                mResponse = Windows.Forms.DialogResult.Yes
            Case vbNo
                mResponse = Windows.Forms.DialogResult.No
        End Select
        ' Hiding the form ends the modal ShowDialog call and keeps the form and its settings for
        ' reuse.
        Me.Hide()
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Select Case mnYesDef
            Case vbCancel
                mResponse = Windows.Forms.DialogResult.Cancel
                mbCancelled = True
            Case vbYes
                mResponse = Windows.Forms.DialogResult.Yes
            Case vbNo
                mResponse = Windows.Forms.DialogResult.No
        End Select

        Me.Hide()
    End Sub
End Class
