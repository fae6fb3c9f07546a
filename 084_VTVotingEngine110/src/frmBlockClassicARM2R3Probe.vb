Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports ZenveLor.modOTError

Friend Class frmBlockClassicARM2R3Probe
    Inherits ZenveLor.frmBase

#Region " Windows Form Designer generated code "
    Public Sub New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")

    End Sub

#End Region

    ''' <summary>
    ''' The probe panels are private fields, and these ByRef arguments hand the caller this form's
    ''' own panels, overwriting what was passed in. Unlike New(), this overload sets no form icon.
    ''' </summary>
    Public Sub New(ByRef oBlockVotingProbe As ctlBlockVotingProbe, ByRef oArm2R3Probe As ctlBlockARM2R3Probe)
        MyBase.New()

        'Required for Windows Form Designer support
        InitializeComponent()
        oBlockVotingProbe = ctlBlockVotingProbe1
        oArm2R3Probe = ctlBlockARM2R3Probe1

    End Sub

    Protected Overrides Sub InitializeNSComponents()

        ' Each panel is paired with the hidden label laid out for it in the designer. The voting
        ' label stretches on all sides while the model label stays at the bottom.
        ctlBlockVotingProbe1.SetControlSize(lblctlBlockVotingProbe1)
        ctlBlockARM2R3Probe1.SetControlSize(lblctlBlockARM2R3Probe1)
    End Sub
#Region " Localization code. "

    '**
    ' Description:
    '   Add any code that is needed to change the captions on your form to be
    '   localized for different international markets.
    Protected Overrides Sub TranslateForm()

        cmdOK.Text = TL("&OK")
        Me.Text = TL("Arm2 R3 Vote Probe")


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
