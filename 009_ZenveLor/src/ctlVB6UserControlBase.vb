' A Windows Forms control base that can sit under a native parent window while keeping Tab
' navigation and focus drawing working. Initialize collects tab-stopped controls and radio buttons
' from the whole child tree, sorts them by TabIndex with the class's own IComparer, hooks Paint
' and GotFocus on each, optionally reparents through user32 SetParent, and shows the control.
' GotFocus and Paint then draw focus on buttons, check boxes and radio buttons, while
' ProcessKeyPreview routes Tab and those controls' keys through dialog-key handling. Most methods
' send exceptions accepted by FilterNativeException to LogError.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Security.Permissions

''' <summary>
''' Implementing IComparer lets Initialize pass the instance itself to Array.Sort; the Guid
''' attribute fixes the class's COM identity.
''' </summary>
<Guid("267FF6F7-759C-40D0-A777-D8EC7C30FF7C"), PermissionSet(SecurityAction.Demand, Name:="FullTrust"), System.Security.SecuritySafeCritical()> Public Class ctlVB6UserControlBase
	Inherits ctlBase
	Implements IComparer

	Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
	Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
	Public Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
	Private Declare Function SetParentAPI Lib "user32" Alias "SetParent" (ByVal hWndChild As Integer, ByVal hWndNewParent As Integer) As Integer

    Private Const GWL_EXSTYLE As Integer = (-20)
    Private Const GWL_ID As Integer = (-12)
    Private Const GWL_HWNDPARENT As Integer = (-8)
    Private Const WS_EX_CONTROLPARENT As Integer = &H10000
    Private Const WM_NEXTDLGCTL As Integer = &H28
    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    'UPGRADE_NOTE: WC_CHAR was upgraded to WM_CHAR. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="A9E4979A-37FA-4718-9994-97DD76ED70A7"'
    Private Const WM_CHAR As Integer = &H102

    ''' <summary>
    ''' Starts as an empty array rather than Nothing so the first AddTabControls call reads Length
    ''' as 0; nothing clears it, so entries accumulate across Initialize calls.
    ''' </summary>
    Private maoControls() As Control = New Control() {}

    Public Property Visible() As Boolean
        Get
            Const PROCNAME As String = "Visible"

            Dim sFunctionStack As String = ""
            Try

                Visible = MyBase.Visible

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFunctionStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunctionStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            'UPGRADE_ISSUE: UserControl property UserControl.Visible does not support custom property grants. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="92AFBB76-09D4-46BC-82B6-E4B30AD55F01"'
            MyBase.Visible = Value
        End Set
    End Property

	Public Sub Initialize(ByVal nWndParent As IntPtr)
		Const PROCNAME As String = "Initialize"
		
		Dim nIndex As Integer
		Dim oCtl As Control
		Dim sFunctionStack As String = ""
		
		Try
			
			'Add all tabstopped controls...
			AddTabControls(Controls)
			For	Each oCtl In Controls
				AddControls(oCtl)
			Next oCtl

			'Sort the controls into tab order...
			Array.Sort(maoControls, Me)
			' Handlers go only on collected controls, so focus rectangles and focus repaints apply
			' just to tab-stopped controls and radio buttons.
			For nIndex = 0 To maoControls.Length - 1
				AddHandler maoControls(nIndex).Paint, AddressOf PaintEvent
				AddHandler maoControls(nIndex).GotFocus, AddressOf GotFocusEvent
			Next 

			' IntPtr.Zero keeps the current parent; reparenting happens before Show so the window
			' first appears under the new parent.
			If nWndParent <> IntPtr.Zero Then
				SetParent(Handle, nWndParent)
			End If

            Show()
		
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFunctionStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunctionStack, False)
		End Try
		
	End Sub
	
	Public Sub SetPosition(ByVal nLeft As Integer, ByVal nTop As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer)
		Const PROCNAME As String = "SetPosition"
		
		Dim sFunctionStack As String = ""
		
		Try
			
			MyBase.Location = New Point(nLeft, nTop)
			MyBase.Size = New Size(nWidth, nHeight)
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFunctionStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunctionStack, False)
		End Try
		
	End Sub
	
	Public Overloads Sub Dispose()
		Const PROCNAME As String = "Dispose"

		Dim sFunctionStack As String = ""

		Try

			' Overloads hides rather than overrides the base Dispose, so this Hide step runs only
			' when the call is made through this class's type, not through IDisposable or a
			' Control reference.
			Hide()
			MyBase.Dispose()
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFunctionStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunctionStack, False)
		End Try
		
	End Sub
	
	Public Sub SetFocus()
		Const PROCNAME As String = "SetFocus"
		
		Dim sFunctionStack As String = ""
		
		Try
			
			'UPGRADE_WARNING: Control method UserControl.SetFocus has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6BA9B8D2-2A32-4B6E-8D36-44949974A5B4"'
			Focus()
			
		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sFunctionStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sFunctionStack, False)
		End Try
		
	End Sub
	
	Private Sub SetParent(ByVal nWndChild As IntPtr, ByVal nWndParent As IntPtr)
		
		' ToInt32 throws OverflowException when a handle value does not fit in 32 bits.
		SetParentAPI(nWndChild.ToInt32, nWndParent.ToInt32)
		
	End Sub

    Private Function IsControlTabHandled(ByVal oCtl As Control) As Boolean

        Return TypeOf oCtl Is Button _
            Or TypeOf oCtl Is CheckBox _
            Or TypeOf oCtl Is RadioButton

    End Function

    Private Sub AddControls(ByVal oCtlRoot As Control)
		'Recursively add all controls...

        If oCtlRoot.Controls.Count = 0 Then
            Exit Sub
        End If

        AddTabControls(oCtlRoot.Controls)

        Dim oCtl As Control
        For Each oCtl In oCtlRoot.Controls
            AddControls(oCtl)
        Next oCtl

    End Sub

    Private Sub AddTabControls(ByVal oControls As Control.ControlCollection)
        'Add all tab controls...

        Dim nControl As Integer
        Dim oCtl As Control
        nControl = maoControls.Length
        ' Grows to the worst case, then trims to what was kept. For example, with 3 entries and 4
        ' children of which 2 qualify, the array grows to 7 slots, fills slots 3 and 4, and is cut
        ' back to 5. ReDim (-1) leaves a zero-length array.
        ReDim Preserve maoControls(nControl + oControls.Count - 1)

        For Each oCtl In oControls
            If oCtl.TabStop Or TypeOf oCtl Is RadioButton Then
                maoControls(nControl) = oCtl
                nControl = nControl + 1
            End If
        Next oCtl

        ReDim Preserve maoControls(nControl - 1)
    End Sub

    Protected Overrides Sub TranslateForm()
    End Sub

	Protected Overrides Function ProcessKeyPreview(ByRef msg As Message) As Boolean
		' Only WM_KEYDOWN gets special handling; every other message goes straight to
		' ProcessKeyEventArgs.
		Select Case msg.Msg
			Case WM_KEYDOWN
				If msg.WParam.ToInt32 <> Keys.Tab Then
                    ' FromHandle returns Nothing for a window that is not a managed control, and
                    ' TypeOf on Nothing is False, so such keys take the ordinary path.
                    Dim oCtl As Control = Control.FromHandle(msg.HWnd)
					If Not IsControlTabHandled(oCtl) Then
                        Return MyBase.ProcessKeyEventArgs(msg)
                    End If
                End If

                ' Reached for Tab on any control, or for any key on a button, check box or radio
                ' button. The wParam holds only the virtual-key code, so KeyData carries no Shift,
                ' Ctrl or Alt bits. Unconsumed keys fall through below.
                Dim KeyData As Keys = CType(msg.WParam.ToInt32, Keys)
                If MyBase.ProcessDialogKey(KeyData) Then Return True

        End Select

        Return MyBase.ProcessKeyEventArgs(msg)

    End Function

    Private Sub PaintEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Const PROCNAME As String = "PaintEvent"

        Dim oCtl As Control
        Dim oRC As System.Drawing.Rectangle
        Dim sStack As String = ""

        Try
            oCtl = CType(sender, Control)
            ' Drawn over the control's own painting, and only when GetFocusRect returns True with
            ' a rectangle for it.
            If oCtl.Focused Then
                If GetFocusRect(oCtl, e.Graphics, oRC) Then ControlPaint.DrawFocusRectangle(e.Graphics, oRC)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try

    End Sub

    Private Sub GotFocusEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        Const PROCNAME As String = "GotFocusEvent"

        Dim sStack As String = ""

        Try
            ' Refresh repaints immediately, so PaintEvent runs while Focused is already True and
            ' draws the rectangle.
            If IsControlTabHandled(CType(sender, Control)) Then
                CType(sender, Control).Refresh()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try

    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Const PROCNAME As String = "Compare"

        Dim oCtl1, oCtl2 As Control
        Dim sStack As String = ""

        Try

            'Get the controls...
            oCtl1 = CType(x, Control)
            oCtl2 = CType(y, Control)

            'Return the result...
            Compare = oCtl1.TabIndex.CompareTo(oCtl2.TabIndex)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try

    End Function
End Class
