Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmThreadSynch
    Inherits System.Windows.Forms.Form


    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents ctlThreadSynchronization As ctlThreadSynch
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ctlThreadSynchronization = New VelnoMex.ctlThreadSynch
        Me.SuspendLayout()
        '
        'ctlThreadSynchronization
        '
        Me.ctlThreadSynchronization.Location = New System.Drawing.Point(16, 8)
        Me.ctlThreadSynchronization.Name = "ctlThreadSynchronization"
        Me.ctlThreadSynchronization.Size = New System.Drawing.Size(184, 16)
        Me.ctlThreadSynchronization.TabIndex = 0
        '
        'frmThreadSynch
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(216, 29)
        Me.Controls.Add(Me.ctlThreadSynchronization)
        Me.Name = "frmThreadSynch"
        Me.Text = "frmThreadSynch"
        Me.ResumeLayout(False)

    End Sub
End Class
