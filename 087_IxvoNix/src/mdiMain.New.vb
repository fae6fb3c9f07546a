' Declares the form's timers, builds its controls when constructed, and on disposal frees its
' component container before the base form cleans up.
Partial Public Class mdiMain
    Inherits frmDirectX
    Implements ZenveLor.INSMouseForm, ZenveLor.IVTMDIMainUI, ZenveLor.IVTEXE, ZenveLor.IWindowInfo

#Region " Timers "
    ''' <summary>
    ''' WithEvents lets this class handle each timer's Tick through a Handles clause.
    ''' </summary>
    Public WithEvents tmrProcessCmds As System.Windows.Forms.Timer
    Public WithEvents tmrProcessSymbol As System.Windows.Forms.Timer
    Public WithEvents tmrEODUpdate As System.Windows.Forms.Timer
    Public WithEvents tmrTesting As System.Windows.Forms.Timer
    Public WithEvents tmrExit As System.Windows.Forms.Timer
    Public WithEvents tmrAnimation As System.Windows.Forms.Timer
    Public WithEvents tmrRender As System.Windows.Forms.Timer
#End Region

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Components are freed only when Disposing is True, not on a finalizer pass.
        If Disposing Then
            If Not components Is Nothing Then components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

End Class
