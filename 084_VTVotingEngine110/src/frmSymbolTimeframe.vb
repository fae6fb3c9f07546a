' A dialog for choosing whether to run on the current symbol or on a typed symbol, and a timeframe
' offset from -3 to +3 relative to the current one. The caller fills it with Initialize, shows it,
' and after OK reads the choices back with GetValues. OK sets DialogResult to OK, while Cancel
' only closes the form. Both methods convert between offset and list position as 3 minus the
' value, so they depend on the same item order.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modGlobals
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Friend Class frmSymbolTimeframe
    Inherits ZenveLor.frmBase
    
    Public Sub New()
        MyBase.New()

        'Required by the Windows Form Designer
        InitializeComponent()
        ' Loads the icon from the Bitmaps folder under the application path, so construction fails
        ' if that file is absent.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\" & "VelmeVik.ico")
    End Sub
    
    Protected Overloads Overrides Sub TranslateForm()
        Me.Text = TL("Symbol & Timeframe")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        lblHelp.Text = TL("Select symbol and relative timeframe to run on.")
        lblSymbol.Text = TL("Symbol:")
        lblTimeFrame.Text = TL("Timeframe:")
        optCurrent.Text = TL("C&urrent")
        
        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmbTimeframe, TL("Select the timeframe to run in. Used for advanced confirmation techniques."))
        ToolTip1.SetToolTip(optCurrent, TL("Run on the current symbol"))
        ToolTip1.SetToolTip(optSymbol, TL("Run on the specified symbol. Used for advanced confirmation techniques."))
        ToolTip1.SetToolTip(txtSymbol, TL("Enter the symbol to run on. Used for advanced confirmation techniques."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Const sPROC As String = "cmdOK_Click"
        Dim sMsg As String = String.Empty

        Try
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const sPROC As String = "cmdCancel_Click"
        Dim sMsg As String = String.Empty

        Try
            ' Closing a modal dialog without setting DialogResult makes ShowDialog report Cancel.
            Me.Close()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Private Sub optCurrent_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optCurrent.CheckedChanged
        Const sPROC As String = "optCurrent_CheckedChanged"
        Dim sMsg As String = String.Empty

        Try

            ' The symbol box is editable only while the specified-symbol option is checked.
            txtSymbol.Enabled = optSymbol.Checked

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMsg, True)
        End Try
    End Sub

    Friend Sub Initialize(ByVal sSymbol As String, ByVal nTimeFrame As Integer)
        sSymbol = Trim(sSymbol)
        
        txtSymbol.Text = sSymbol

        ' A blank or whitespace-only symbol selects the current-symbol option.
        optCurrent.Checked = (Len(sSymbol) = 0)
        optSymbol.Checked = Not optCurrent.Checked

        cmbTimeframe.Items.Clear()
        
        ' Items run from +3 down to -3, so the index is 3 minus the offset. For example, offset 1
        ' gives index 2 ("Current +1"), and -3 gives 6. An offset outside -3..3 yields an invalid
        ' index.
        cmbTimeframe.Items.Add(TL("Current +3"))
        cmbTimeframe.Items.Add(TL("Current +2"))
        cmbTimeframe.Items.Add(TL("Current +1"))
        cmbTimeframe.Items.Add(TL("Current"))
        cmbTimeframe.Items.Add(TL("Current -1"))
        cmbTimeframe.Items.Add(TL("Current -2"))
        cmbTimeframe.Items.Add(TL("Current -3"))

        cmbTimeframe.SelectedIndex = 3 - nTimeFrame
    End Sub
    
    Friend Sub GetValues(ByRef sSymbol As String, ByRef nTimeFrame As Integer)
        If optCurrent.Checked Then
            ' An empty symbol means the current symbol, which is the same rule Initialize uses.
            sSymbol = ""
        Else
            sSymbol = Trim(txtSymbol.Text)
        End If

        ' This is the inverse of Initialize, so index 5 gives -2. With no selection (-1), it
        ' yields 4.
        nTimeFrame = 3 - cmbTimeframe.SelectedIndex
    End Sub
End Class
