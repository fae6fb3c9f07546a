Option Strict Off
Option Explicit On

''' <summary>
''' Base of the program's forms. When the form loads, it first places the controls that are
''' created in code (InitializeNSComponents), then sets the captions (TranslateForm).
''' </summary>
Public Class frmBase
    Inherits System.Windows.Forms.Form

    Protected Overridable Sub InitializeNSComponents()
    End Sub

    Protected Overridable Sub TranslateForm()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        InitializeNSComponents()
        TranslateForm()
        MyBase.OnLoad(e)
    End Sub
End Class
