' Wraps ctlAdvisorFiltering1 in a dialog derived from frmBase for editing advisor filter settings.
' Initialize hands the caller's values to the control, and GetValues copies the control's current
' values back, so GetValues reflects accepted edits only when it is called after OK. OK closes the
' form with DialogResult.OK only when the control's ValidateInput returns True; Cancel closes it
' without validating. Handler exceptions are logged when the native-exception filter accepts them.
Imports System.Runtime.InteropServices
Imports ZenveLor

Friend Class frmBlockAdvisorFiltering
    Inherits ZenveLor.frmBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub InitializeNSComponents()
        ctlAdvisorFiltering1.SetControlSize(lblctlAdvisorFiltering1)
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Advisor Filter Settings")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim ErrDescription As String = String.Empty
        Try
            If ValidateInput() Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrDescription)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrDescription, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim ErrDescription As String = String.Empty
        Try
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ErrDescription)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ErrDescription, True)
        End Try
    End Sub
    Public Sub Initialize(ByVal nMinAdvisor As Integer, ByVal nCutoffType As CBlockAdvisorFiltering.enuCutoffType, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase, ByVal bReversingSignals As Boolean, ByVal nOptimizeBy As ZenveLor.enuCalculationType)
        ' The control's Initialize takes one more argument than this method, and this method
        ' always passes Nothing for it.
        ctlAdvisorFiltering1.Initialize(nMinAdvisor, nCutoffType, oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy, Nothing)
    End Sub

    ''' <summary>
    ''' The count, cutoff type, reversing flag and calculation type are ByRef and receive the
    ''' control's values. The two stop objects are ByVal, so the control cannot replace the caller's
    ''' references and can only work with the objects passed in.
    ''' </summary>
    Public Sub GetValues(ByRef nMinAdvisor As Integer, ByRef nCutoffType As CBlockAdvisorFiltering.enuCutoffType, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase, ByRef bReversingSignals As Boolean, ByRef nOptimizeBy As ZenveLor.enuCalculationType)
        ctlAdvisorFiltering1.GetValues(nMinAdvisor, nCutoffType, oStopNBar, oStopNPP, bReversingSignals, nOptimizeBy)
    End Sub

    Private Function ValidateInput() As Boolean
        ' The validation rules live entirely in the control; this form adds none of its own.
        ValidateInput = ctlAdvisorFiltering1.ValidateInput
    End Function
End Class
