Option Strict Off
Option Explicit On

''' <summary>
''' Base of the program's forms. When the form loads, it first places the controls that are
''' created in code (InitializeNSComponents), then sets the captions (TranslateForm).
''' </summary>
Public Class frmBase
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A strategy block's settings dialog shown for a block that may not be changed: the dialog
    ''' shows the settings and keeps them.
    ''' </summary>
    Protected mbBlockReadOnly As Boolean

    Public Property BlockReadOnly() As Boolean
        Get
            Return mbBlockReadOnly
        End Get
        Set(ByVal bValue As Boolean)
            mbBlockReadOnly = bValue
        End Set
    End Property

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
