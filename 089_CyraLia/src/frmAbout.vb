Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VelnoMex

<ComClass("FA48811F-3A32-4069-82A4-5B9FF0FA3032", "C5741DBA-92B1-4348-929F-F72BC530E199")> Partial Public Class frmAbout
    Inherits ZenveLor.frmBase
	
    Public Sub Display(ByVal sEdition As String)
        Dim sProcName As String = String.Empty

        Try
            'make the form smaller, since the image is rather large

            Me.Width = Me.Width - picFenveLio.Width
            ' The form shrinks by exactly the picture's width and the picture is then hidden,
            ' which removes the space the image took up.
            picFenveLio.Visible = False

            'show the version info
            Select Case goGlobals.RELEASE_TYPE

                Case enuReleaseType.ALPHARELEASE
                    ' In VB the subtraction binds tighter than &, so the number shown is
                    ' BUILD_NUMBER minus BUILD_OFFSET: with 120 and 100 the label reads "Alpha 20
                    ' (" followed by REVISION and ")".
                    lblReleaseNum.Text = "Alpha " & goGlobals.BUILD_NUMBER - goGlobals.BUILD_OFFSET & " (" & goGlobals.REVISION & ")"
                Case enuReleaseType.BETARELEASE
                    lblReleaseNum.Text = "Beta " & goGlobals.BUILD_NUMBER - goGlobals.BUILD_OFFSET & " (" & goGlobals.REVISION & ")"
                Case enuReleaseType.AUTOBUILD
                    ' The remaining release types show AppMinor joined directly to REVISION_LETTER
                    ' in place of the offset build number. A release type that matches no case
                    ' leaves the label as it was.
                    lblReleaseNum.Text = "AUTOBUILD " & AppMinor & goGlobals.REVISION_LETTER & " (" & goGlobals.REVISION & ")"
                Case enuReleaseType.PRERELEASE
                    lblReleaseNum.Text = "Pre-Release " & AppMinor & goGlobals.REVISION_LETTER & " (" & goGlobals.REVISION & ")"
                Case enuReleaseType.OFFICIALRELEASE
                    lblReleaseNum.Text = "Release " & AppMinor & goGlobals.REVISION_LETTER & " (" & goGlobals.REVISION & ")"

            End Select

            lblProductName.Text = "VelmeVik 11.0"
            lblEdition.Text = sEdition

            ' The closing year comes from the clock at display time, so the range always ends at
            ' the current year.
            lblCopyright.Text = "Copyright" & Chr(169) & " 2002-" & Now.Year & "  PriveRel, Inc." & vbCrLf & "All Rights Reserved." & vbCrLf & "Protected by" & vbCrLf & "U.S. Patent No. 7,769,665"
            lblLicensedTo.Text = "This product is licensed to:" & vbCrLf & Trim(goSecurity.UserName) & vbCrLf & Trim(goSecurity.Company)
            lblCustNum.Text = TL("Customer Number:") & vbCrLf & goSecurity.CustomerNumber

            ' ShowDialog blocks until the user closes the box, and Dispose follows, so each
            ' instance serves a single Display call.
            Me.ShowDialog()
            Me.Dispose()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("About VelmeVik")
        cmdOK.Text = TL("&OK")
    End Sub
End Class
