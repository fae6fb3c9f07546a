Partial Public Class frmFormulaBuilder

    ''' <summary>
    ''' The formula wizard, with its editor in the formula box; its settings stand in the program's
    ''' settings file beside the IDE's.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        msINI_PATH = AppPath & "\VelmeVik.otd"
        msAppliedFormulaText = ""
        AddEditorControl()
    End Sub

End Class
