' Splash screen sized to a fixed 384 by 256 pixels and raised 100 pixels above its initial
' position. It shows the version text and, when the security check allows, a background bitmap.
' After Initialize starts the timer, each tick gives the form focus again while it is visible,
' which keeps it in front during startup.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Friend Class frmSplash
#Region "Form Events"
    Sub Initialize(ByVal sEdition As String, ByVal sVersion As String)

        Me.Size = New System.Drawing.Size(384, 256)

        ' The background bitmap loads only when goSecurity.AuthorizedDalveDex returns True;
        ' otherwise the form keeps its designer background.
        If (goSecurity.AuthorizedDalveDex() = True) Then
            Me.BackgroundImage = Image.FromFile(AppPath() & "\Bitmaps\SplashScreen110TKE.bmp")
        End If

        Me.lblVersion.Text = sVersion
        ' Starts the ticks that keep pulling focus back to the splash.
        Me.tmrForeGround.Enabled = True
    End Sub
#End Region

#Region "Form Events"
    '************************************************************************************
    'frmSplash_Load
    '
    '
    '************************************************************************************
    Private Sub frmSplash_Load(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles Me.Load

        Dim sNative As String

        sNative = String.Empty
        Try
            ' Shifts the form 100 pixels up from where it would otherwise appear.
            Me.Top = Me.Top - 100
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

    '************************************************************************************
    'tmrForeGround_Tick
    '
    '
    '************************************************************************************
    Private Sub tmrForeGround_Tick(ByVal sender As System.Object, _
            ByVal e As System.EventArgs) Handles tmrForeGround.Tick

        Dim sNative As String

        sNative = String.Empty
        Try
            ' Focus is taken only while visible, so ticks after the splash is hidden do nothing.
            If Me.Visible = True Then
                Me.Focus()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, True)
        End Try
    End Sub

#End Region
End Class
