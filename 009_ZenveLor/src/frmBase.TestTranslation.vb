Option Strict On
Option Explicit On

Partial Public Class frmBase

    ''' <summary>Translates the form's captions again (089 CyraLia's self-test checks every caption after it).</summary>
    Public Sub TestTranslation()
        TranslateForm()
    End Sub

End Class
