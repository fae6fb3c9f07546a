Partial Public Class frmBlockGASignalsAssistant

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>The assistant of the GA Signals block sUniqueID of the strategy sPath: what its GA found.</summary>
    Public Sub New(ByVal sPath As String, ByVal sUniqueID As String)
        Me.New()
        SetupInfo(sPath, sUniqueID)
    End Sub

End Class
