Partial Class frmIDE

    ''' <summary>The IDE window, with its editor in the middle pane and no file open.</summary>
    Public Sub New()
        InitializeComponent()
        moFilePathTable = New SortedList
        msSelectedNode = ""
        msFileName = ""
        msCode = ""
        msDebugMsg = New System.Text.StringBuilder
        InitializeEditorControl()
    End Sub

End Class
