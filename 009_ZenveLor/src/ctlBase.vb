Option Strict Off
Option Explicit On

''' <summary>
''' Base of the program's user controls. When the control loads, it first places the controls
''' that are created in code (InitializeNSComponents), then sets the captions (TranslateForm).
''' </summary>
Public Class ctlBase
    Inherits System.Windows.Forms.UserControl

    Protected Overridable Sub InitializeNSComponents()
    End Sub

    Protected Overridable Sub TranslateForm()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        InitializeNSComponents()
        TranslateForm()
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Takes the place of oControl, a placeholder drawn in the designer: same parent, anchor,
    ''' size, location and dock.
    ''' </summary>
    Public Sub SetControlSize(ByVal oControl As System.Windows.Forms.Control)
        SetControlSize(Me, oControl)
    End Sub

    Public Shared Sub SetControlSize(ByVal oTarget As System.Windows.Forms.Control, ByVal oControl As System.Windows.Forms.Control)
        oTarget.Parent = oControl.Parent
        oTarget.Anchor = oControl.Anchor
        oTarget.Size = oControl.Size
        oTarget.Location = oControl.Location
        oTarget.Dock = oControl.Dock
    End Sub
End Class
