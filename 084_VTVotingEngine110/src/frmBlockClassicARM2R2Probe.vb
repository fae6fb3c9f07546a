' A dialog that shows a voting probe control and an ARM2 R2 probe control, and hands both back to
' whoever constructs it. The caller gets the two control references through the ByRef constructor
' arguments, so it can fill or read them while the form is open. The OK button only closes the
' form.
Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports ZenveLor.modOTError

Friend Class frmBlockClassicARM2R2Probe
    Inherits ZenveLor.frmBase

#Region " Windows Form Designer generated code "
    Public Sub New(ByRef oVotingProbe As ctlBlockVotingProbe, ByRef oArm2R2Probe As ctlBlockARM2R2Probe)

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")


        ' This must come after InitializeComponent, because the designer fields are created there
        ' and would still be Nothing before it.
        oVotingProbe = ctlBlockVotingProbe1
        oArm2R2Probe = ctlBlockARM2R2Probe1
    End Sub

#End Region

    Protected Overrides Sub InitializeNSComponents()

        ctlBlockVotingProbe1.SetControlSize(lblctlBlockVotingProbe1)
        ctlBlockARM2R2Probe1.SetControlSize(lblctlBlockARM2R2Probe1)
    End Sub
#Region " Localization code. "

    '**
    ' Description:
    '   Add any code that is needed to change the captions on your form to be
    '   localized for different international markets.
    Protected Overrides Sub TranslateForm()

        cmdOK.Text = TL("&OK")
        Me.Text = TL("Arm2 R2 Vote Probe")

    End Sub
#End Region

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim SZPROCNAME As String = String.Empty
        Const SZPROCNAME_NO_CONST As String = "cmdOK_Click"

        Try
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), SZPROCNAME)
            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & _
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                     SZPROCNAME, True)
        End Try
    End Sub
End Class
