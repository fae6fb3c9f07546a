' Hosts a text-editor control for editing one technical formula and passes the edited text to the
' owner through the ApplyTechnicalRuleChange event. Initialize must run first, because it builds
' the editor inside grpTechnicalFormula and lays it out through InitializeEditorControl. Only
' after that can FormulaText be read or set. Setting FormulaText records a baseline copy of the
' text. Apply raises the event and then moves the baseline to the current text, while Close
' compares the trimmed baseline with the trimmed text to decide whether to ask about unapplied
' changes.
Option Strict On

Imports System
Imports System.Windows.Forms

Imports VTNDSServices110
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modAppUtils
Imports Editor

Public Class frmTechFormulaEditor
    Inherits System.Windows.Forms.Form

#Region "Form Declarations"

#End Region

#Region "Form Events"

    ''' <summary>
    ''' Raised synchronously, so every handler finishes before the raising method goes on; it fires
    ''' from Apply and from the Yes answer of the Close prompt, each time carrying the editor's full
    ''' text.
    ''' </summary>
    Public Event ApplyTechnicalRuleChange(ByVal sNewRuleText As String)

    ''' <summary>
    ''' Stays Nothing until Initialize runs, so FormulaText and the focus calls depend on that call
    ''' having been made.
    ''' </summary>
    Private WithEvents txtTechnicalFormulaIDE As TextEditorControl

    Private masTechnicalLanguageDll() As String

#End Region


#Region "Form Implementation"
#Region "FORM VARIABLES/CONTROLS"
    ' 97  - Initial build
    ' 110 - Updated to use TextEditor functionality.

    Private msAppliedFormulaText As String

    Public Property FormulaText() As String
        Get
            Dim sNativeErrInfo As String

            sNativeErrInfo = ""

            ' The When filter means this Catch handles an exception only when
            ' FilterNativeException returns True; any other exception passes on to the caller.
            Try
                ' Assigning to the property name sets the getter's return value, so if this line
                ' throws and the exception is caught, the getter returns Nothing.
                FormulaText = txtTechnicalFormulaIDE.Text
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
            End Try
        End Get
        Set(ByVal value As String)
            ' Setting the baseline together with the text means a freshly loaded formula does not
            ' count as changed at Close, and it gives the Trim in cmdClose_Click a non-Nothing
            ' baseline.
            msAppliedFormulaText = value
            txtTechnicalFormulaIDE.Text = value
        End Set
    End Property
#End Region

#Region "PROPERTIES"


#End Region
#End Region


#Region "Form Methods"

    Private Sub frmTechFormulaEditor_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated

        Dim sNativeErrInfo As String

        sNativeErrInfo = ""

        Try
            txtTechnicalFormulaIDE.Focus()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, True)
        End Try

    End Sub

    Public Sub Initialize()
        Dim sNativeErrInfo As String

        sNativeErrInfo = ""

        Try
            'create the editors:

            If txtTechnicalFormulaIDE Is Nothing Then

                ' The Nothing check makes repeated Initialize calls harmless, because the editor
                ' is built, parented and laid out only on the first call.
                txtTechnicalFormulaIDE = New TextEditorControl(True, AppPath, masTechnicalLanguageDll)

                grpTechnicalFormula.Controls.Add(txtTechnicalFormulaIDE)

                InitializeEditorControl(txtTechnicalFormulaIDE, grpTechnicalFormula)

                txtTechnicalFormulaIDE.Show()

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Sub

    <CLSCompliant(False)> _
    Public Sub InitializeEditorControl(ByRef txtIDEControl As TextEditorControl, ByVal ctlParentControl As System.Windows.Forms.Control)

        Dim sNativeErrInfo As String

        sNativeErrInfo = ""

        Try
            With txtIDEControl

                ' Top, Right, Bottom, and left
                .Anchor = ((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Top) _
                            Or System.Windows.Forms.AnchorStyles.Left) _
                            Or System.Windows.Forms.AnchorStyles.Right
                .IsIconBarVisible = True
                .Location = New System.Drawing.Point(10, 20)
                .ShowVRuler = True
                ' With a 400 by 300 parent, the editor sits at (10, 20) with size 380 by 260,
                ' which leaves 10 pixels at each side and 20 at top and bottom; the four-way
                ' anchor keeps those margins as the group resizes.
                .Size = New System.Drawing.Size(ctlParentControl.Width - 20, ctlParentControl.Height - 40)
                .TabStop = False
                .TextEditorProperties.VerticalRulerRow = 599
                .ShowHRuler = False
                .ShowVRuler = True ' 2/15/2010 9:31:50 PM
                .Intellisense() ' 11/14/2011 2:53:12 PM
                .ShowLineNumbers = False
                .AutoScrollMargin = New System.Drawing.Size(0, 0)
                ' Width / 2 is floating-point division and CInt rounds half to even, so a
                ' 381-pixel editor gives 190.5 and a margin of 190.
                .SetAutoScrollMargin(CInt(.Width / 2), CInt(.Height / 2))

            End With

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, False)
        End Try
    End Sub

#End Region

#Region "CONTROL EVENTS"
    Private Sub cmdApply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdApply.Click

        Dim sNativeErrInfo As String
        Dim lOldWindowHandle As IntPtr

        sNativeErrInfo = ""

        Try
            Cursor.Current = Cursors.WaitCursor
            Try
                ' gnAppWindow is zeroed only while the handlers run; the Finally restores it and
                ' the cursor even when a handler throws.
                lOldWindowHandle = gnAppWindow
                gnAppWindow = System.IntPtr.Zero
                RaiseEvent ApplyTechnicalRuleChange(FormulaText)
            Finally
                gnAppWindow = lOldWindowHandle
                Cursor.Current = Cursors.Default
            End Try

            ' This is reached only when no handler threw, so a failed apply keeps the old baseline
            ' and Close will still prompt.
            msAppliedFormulaText = FormulaText

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, True)
        End Try

    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click

        Dim sNativeErrInfo As String
        Dim iResponse As System.Windows.Forms.DialogResult

        sNativeErrInfo = ""

        Try

            ' Because both sides are trimmed, edits that only touch leading or trailing whitespace
            ' raise no prompt; when nothing differs, this handler sets no DialogResult.
            If msAppliedFormulaText.Trim <> FormulaText.Trim Then

                iResponse = MessageBox.Show(TL("Do you want to apply changes to this formula?"), "Technical Formula Editor", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

                Select Case iResponse
                    Case Windows.Forms.DialogResult.Yes

                        ' Unlike Apply, this branch does not move the baseline after raising the
                        ' event.
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        RaiseEvent ApplyTechnicalRuleChange(FormulaText)

                    Case Windows.Forms.DialogResult.No

                        Me.DialogResult = Windows.Forms.DialogResult.Cancel

                    Case Windows.Forms.DialogResult.Cancel

                        ' None keeps a modal form open past this click, and focus goes back to the
                        ' editor.
                        Me.DialogResult = Windows.Forms.DialogResult.None
                        txtTechnicalFormulaIDE.Focus()

                End Select


            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrInfo, True)
        End Try

    End Sub

#End Region

#Region "OTHER EVENTS" '==========================================================

#End Region


End Class
