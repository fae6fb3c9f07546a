' Acts as the main window's side of a two-way link with the object stored in goConverted. Menu
' clicks, symbol-box key presses and timer ticks are forwarded to that object, which is set
' through IVTEXE_Init. In the other direction, the object gets this form back from CreateMainForm
' and drives it through IVTMDIMainUI: opening and closing child DirectX windows, showing, closing
' or killing the application, updating toolbar state, and moving, sizing and scaling the form in
' twips. Most handlers wrap their body in a Try whose exception filter passes the native exception
' pointers and sNativeExceptionInfo to FilterNativeException, and a caught exception is sent to
' LogError with that text appended to the stack trace.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.COleConvertor
Imports ZenveLor.modOTError
Imports CyraLia
Imports VelnoMex.modUtilityMain

#End Region 'Imports

Partial Public Class mdiMain
    Inherits frmDirectX
    Implements INSMouseForm
    Implements IVTMDIMainUI
    Implements IVTEXE
    Implements IWindowInfo

#Region "Events"

    Public Sub mnuEditLeadingIndicator_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuEditLeadingIndicator.Click
        Dim sNativeExceptionInfo As String

        ' The string is set before the Try so it already holds a value when the exception filter
        ' receives it and when the log message is built from it.
        sNativeExceptionInfo = String.Empty

        Try

            ' Nothing checks goConverted for Nothing here, so this handler relies on IVTEXE_Init
            ' having run before the menu can be clicked.
            goConverted.mnuEditLeadingIndicatorClick()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub mnuEditNewLeadingIndicator_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEditNewLeadingIndicator.Click
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.mnuEditNewLeadingIndicatorClick()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Public Sub mnuViewPlaybackFeature_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewPlaybackFeature.Click
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.mnuViewPlaybackFeatureClick()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Public Sub mnuViewPatternsFeature_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewPatternsFeature.Click
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.mnuViewPatternsFeatureClick()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Public Sub mnuViewReset_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuViewReset.Click
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.mnuViewResetClick()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub txtSymbol_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSymbol.Click
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            ' Selecting the whole text on click means the next symbol typed replaces the old one
            ' instead of being inserted into it.
            txtSymbol.SelectionStart = 0
            txtSymbol.SelectionLength = Len(txtSymbol.Text)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Public Sub txtSymbol_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtSymbol.KeyPress
        Dim nKeyAscii As Short
        Dim sSymbol As String

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            ' The code is read before the character is upper-cased, so the Enter and Space checks
            ' use the original key. Keys.Enter (13) and Keys.Space (32) equal the carriage-return
            ' and space character codes.
            nKeyAscii = Asc(eventArgs.KeyChar)
            ' Every typed letter is shown upper-case, so a symbol typed as "msft" arrives at
            ' goConverted as "MSFT".
            eventArgs.KeyChar = Char.ToUpper(eventArgs.KeyChar)

            If nKeyAscii = System.Windows.Forms.Keys.Enter Then

                ' Surrounding blanks are trimmed before the symbol is forwarded. The whole text is
                ' then selected, so the box is ready for the next entry, as it is after a click.
                txtSymbol.Text = Trim(txtSymbol.Text)

                sSymbol = txtSymbol.Text

                txtSymbol.SelectionStart = 0
                txtSymbol.SelectionLength = sSymbol.Length

                goConverted.txtSymbolKeyPress(sSymbol)

            ElseIf nKeyAscii = System.Windows.Forms.Keys.Space Then

                ' A space is swallowed when it would replace selected text, or when the caret is
                ' at the start with nothing selected. A symbol therefore never begins with a space
                ' and is never wiped by one, while a space after existing characters is still
                ' typed.
                If txtSymbol.SelectionLength > 0 Or _
                        (txtSymbol.SelectionLength = 0 And txtSymbol.SelectionStart = 0) Then
                    eventArgs.KeyChar = CChar(vbNullChar)
                    eventArgs.Handled = True
                Else
                    'Let as is
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub tmrRender_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrRender.Tick

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.tmrRenderTimer()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub tmrAnimation_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrAnimation.Tick

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.tmrAnimationTimer()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub tmrProcessSymbol_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrProcessSymbol.Tick
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            ' Unlike the other ticks, this one stops silently when goConverted or goGlobals has
            ' not been created yet, or once gbExit is set. KillTheApp sets gbExit, so this tick
            ' forwards nothing during shutdown.
            If goConverted Is Nothing Then
                Exit Sub
            ElseIf goGlobals Is Nothing Then
                Exit Sub
            ElseIf goGlobals.gbExit = False Then
                'Let It Run
            Else
                Exit Sub
            End If

            goConverted.tmrProcessSymbolTimer()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Sub tmrProcessCmds_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrProcessCmds.Tick
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            goConverted.tmrProcessCmdsTimer()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, True)
        End Try

    End Sub

    Private Property INSMouseForm_MousePointer() As ZenveLor.enuMousePointers Implements ZenveLor.INSMouseForm.MousePointer
        Get

            ' Each Case compares against the Cursors instance, and the first match wins.
            ' WaitCursor therefore always reads back as enuArrowHourGlass and SizeAll as
            ' enuSizeAll, so setting enuHourGlass and reading it again gives enuArrowHourGlass.
            ' Any cursor not listed, including one set through MouseIcon, reads as enuCustom.
            Select Case Me.Cursor
                Case Cursors.Arrow : Return enuMousePointers.enuArrow
                Case Cursors.WaitCursor : Return enuMousePointers.enuArrowHourGlass
                Case Cursors.Cross : Return enuMousePointers.enuCrossHair
                Case Cursors.Default : Return enuMousePointers.enuDefault
                Case Cursors.WaitCursor : Return enuMousePointers.enuHourGlass
                Case Cursors.IBeam : Return enuMousePointers.enuIBeam
                Case Cursors.No : Return enuMousePointers.enuNoDrop
                Case Cursors.SizeAll : Return enuMousePointers.enuSizeAll
                Case Cursors.SizeNESW : Return enuMousePointers.enuSizeNESW
                Case Cursors.SizeNS : Return enuMousePointers.enuSizeNS
                Case Cursors.SizeNWSE : Return enuMousePointers.enuSizeNWSE
                Case Cursors.SizeAll : Return enuMousePointers.enuSizePointer
                Case Cursors.SizeWE : Return enuMousePointers.enuSizeWE
                Case Cursors.UpArrow : Return enuMousePointers.enuUpArrow
                Case Else : Return enuMousePointers.enuCustom
            End Select

        End Get
        Set(ByVal value As enuMousePointers)

            ' enuCustom and enuIconPointer leave the cursor unchanged, and enuArrowQuestion falls
            ' back to the plain arrow. Several enum values share one Windows cursor.
            Select Case value
                Case enuMousePointers.enuCustom
                Case enuMousePointers.enuIconPointer
                Case enuMousePointers.enuArrow : Me.Cursor = Cursors.Arrow
                Case enuMousePointers.enuArrowHourGlass : Me.Cursor = Cursors.WaitCursor
                Case enuMousePointers.enuArrowQuestion : Me.Cursor = Cursors.Arrow
                Case enuMousePointers.enuCrossHair : Me.Cursor = Cursors.Cross
                Case enuMousePointers.enuDefault : Me.Cursor = Cursors.Default
                Case enuMousePointers.enuHourGlass : Me.Cursor = Cursors.WaitCursor
                Case enuMousePointers.enuIBeam : Me.Cursor = Cursors.IBeam
                Case enuMousePointers.enuNoDrop : Me.Cursor = Cursors.No
                Case enuMousePointers.enuSizeAll : Me.Cursor = Cursors.SizeAll
                Case enuMousePointers.enuSizeNESW : Me.Cursor = Cursors.SizeNESW
                Case enuMousePointers.enuSizeNS : Me.Cursor = Cursors.SizeNS
                Case enuMousePointers.enuSizeNWSE : Me.Cursor = Cursors.SizeNWSE
                Case enuMousePointers.enuSizePointer : Me.Cursor = Cursors.SizeAll
                Case enuMousePointers.enuSizeWE : Me.Cursor = Cursors.SizeWE
                Case enuMousePointers.enuUpArrow : Me.Cursor = Cursors.UpArrow
            End Select

            ' Setting Cursor.Current as well makes the new pointer show at once, without waiting
            ' for the mouse to move over the form.
            Cursor.Current = Me.Cursor

        End Set
    End Property

    Private Property INSMouseForm_MouseIcon() As stdole.IPictureDisp Implements ZenveLor.INSMouseForm.MouseIcon
        Get
            Return IPictureDispFromCursor(Me.Cursor)
        End Get
        Set(ByVal value As stdole.IPictureDisp)
            ' The cursor is built from the picture's Handle value, so the assigned picture must
            ' carry a handle usable as a cursor handle.
            Me.Cursor = New Cursor(New IntPtr(value.Handle))
            Cursor.Current = Me.Cursor
        End Set
    End Property

    Public Function IVTEXE_CreateMainForm() As ZenveLor.IVTMDIMainUI
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            ' Returns this form itself as the UI object, so the caller works on the same instance
            ' that receives the forwarded events.
            IVTEXE_CreateMainForm = Me

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function

    Public Sub IVTEXE_Init(ByVal oConverted As ZenveLor.IVTMDIMain)
        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            ' Every handler above that forwards to goConverted depends on this assignment.
            goConverted = oConverted

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

    '--- IVTEXE 

    Private Function CreateMainForm() As ZenveLor.IVTMDIMainUI Implements ZenveLor.IVTEXE.CreateMainForm
        ' The private interface members only delegate to the public IVTEXE_ methods, so both paths
        ' behave the same.
        Return IVTEXE_CreateMainForm()
    End Function

    Private Sub Init(ByVal oConverted As ZenveLor.IVTMDIMain) Implements ZenveLor.IVTEXE.Init
        IVTEXE_Init(oConverted)
    End Sub

    '-----IVTMDIMainUI
    Private Function CreateDirectXForm(ByVal nWindowID As Short, ByVal sTitle As String) As ZenveLor.IWindowInfo Implements ZenveLor.IVTMDIMainUI.CreateDirectXForm

        ' Each call makes a new, independent child window; the caller keeps the returned
        ' IWindowInfo to close it later through CloseForm.
        Dim oNewForm As New frmDirectX

        With oNewForm

            ' WindowID is set through the interface cast before the window is shown, and the name
            ' is built from it: window 5 becomes "frmDirectX_5".
            CType(oNewForm, ZenveLor.IWindowInfo).WindowID = nWindowID
            .Name = "frmDirectX_" & nWindowID
            .Text = sTitle
            .Show()

            ' The position is restored only after Show, and the window's current Location and Size
            ' are passed along with it.
            goGlobals.goIni.RestoreFormPosition(oNewForm, .Location, .Size)

            ' A window restored in the minimized state is brought back to normal so the new chart
            ' is visible.
            If .WindowState = FormWindowState.Minimized Then .WindowState = System.Windows.Forms.FormWindowState.Normal

        End With

        Return oNewForm

    End Function

    Private Sub CloseForm(ByVal oFrm As ZenveLor.IWindowInfo) Implements ZenveLor.IVTMDIMainUI.CloseForm
        ' oFrm must really be a Form, because the cast fails otherwise. Its position is saved
        ' first, since it can no longer be read once the form is closed and disposed.
        With CType(oFrm, Form)
            goGlobals.goIni.SaveFormPosition(CType(oFrm, Form))
            .Close()
            .Dispose()
        End With
    End Sub

    Private Sub ShowForm() Implements ZenveLor.IVTMDIMainUI.Show

        '----- Begin CHART REVIEW
        SetToolStripButtonTradeViewEnabled()
        '----- End CHART REVIEW

        Show()
        ' A minimized main window is restored, and it is put in the taskbar before the repaint.
        If WindowState = System.Windows.Forms.FormWindowState.Minimized Then WindowState = System.Windows.Forms.FormWindowState.Normal
        ShowInTaskbar = True
        Refresh()
    End Sub

    Private Sub CloseMe() Implements ZenveLor.IVTMDIMainUI.CloseMe
        Me.Close()
        ' Where File > Exit came in the messages a DoEvents pumps (a feed event's), Mono's DoEvents takes the quit
        ' message that the closed window posted for the application's message loop, which would wait for it on;
        ' the loop waits no more for this window, and a quit is posted until the loop has it.
        My.Application.ApplicationContext.MainForm = Nothing
        ' The timer is enabled as it is created, and it calls ExitThread every 100 ms on the UI
        ' thread until the message loop ends.
        Dim oQuit As New System.Windows.Forms.Timer With {.Interval = 100, .Enabled = True}
        AddHandler oQuit.Tick, Sub() Application.ExitThread()
    End Sub

    Private Sub CloseAllFloatingCharts() Implements ZenveLor.IVTMDIMainUI.CloseAllFloatingCharts

        Dim oFloating As System.Windows.Forms.Form
        Dim oFloating_collection As New List(Of System.Windows.Forms.Form)

        ' Matching forms are first copied into a list. Closing a form removes it from OpenForms,
        ' and closing inside this For Each would change the collection while it is being
        ' enumerated.
        For Each frm As Form In My.Application.OpenForms
            If TypeOf frm Is CyraLia.frmChartFloating Then

                oFloating_collection.Add(frm)

            End If
        Next

        ' The first entry is taken and removed on each pass, so the loop ends once every collected
        ' floating chart has been asked to close.
        While Not oFloating_collection.Count = 0
            oFloating = oFloating_collection(0)
            oFloating_collection.Remove(oFloating)
            oFloating.Close()
        End While

    End Sub

    Private Sub KillTheApp() Implements ZenveLor.IVTMDIMainUI.KillTheApp
        ' The exit flag is raised before Application.Exit so the symbol timer stops forwarding
        ' work while forms close.
        If goGlobals IsNot Nothing Then goGlobals.gbExit = True
        Application.Exit()
    End Sub

    Private Sub UpdateTradeViewUI() Implements ZenveLor.IVTMDIMainUI.UpdateTradeViewUI

        '----- Begin CHART REVIEW (MADE IT A "PROPERTY" OF GLOBALS)
        ToolStripButtonTradeViewEnabled.Checked = goGlobals.TradeViewPublishTrades

        SetToolStripButtonTradeViewEnabled()
        '----- End CHART REVIEW

    End Sub

    Private Sub UpdatePrivoTraUI(ByRef asPrivoTraMethods() As String) Implements ZenveLor.IVTMDIMainUI.UpdatePrivoTraUI

        Dim n As Integer

        ' The drop-down is rebuilt from scratch on each call, so methods missing from the new
        ' array disappear from the menu. An empty array leaves the menu empty.
        ToolStripDropDownSwitchPrivoTra.DropDownItems.Clear()

        For n = 0 To asPrivoTraMethods.Count - 1

            ' Every name except "Throttle" becomes an item, so {"Mean Strength", "Throttle",
            ' "Pulse"} yields two items. The array is only read, despite being passed ByRef.
            If Not asPrivoTraMethods(n) = "Throttle" Then
                ToolStripDropDownSwitchPrivoTra.DropDownItems.Add(asPrivoTraMethods(n))
            End If

        Next n

    End Sub

    Private Sub SelectPrivoTraForProfile() Implements ZenveLor.IVTMDIMainUI.SelectPrivoTraForProfile

        Dim sCurrent As String
        Dim n As Integer

        ' Without a profile there is nothing to select, so the drop-down text is left as it is.
        If goProfileIni Is Nothing Then Exit Sub

        ' Load the current method from the profile GP file.
        sCurrent = goProfileIni.LoadData("PrivoTra", "CurrentMethod", "Mean Strength")

        ' Check to see if there is an item selected in the list.
        For n = 0 To ToolStripDropDownSwitchPrivoTra.DropDownItems.Count - 1
            ' Items are matched by their text against the saved method, which defaults to "Mean
            ' Strength" when the profile has no entry. Only the first matching item is selected
            ' and shown as the drop-down text, and the value is then written back to the profile.
            ' If nothing matches, neither the drop-down nor the profile changes.
            If ToolStripDropDownSwitchPrivoTra.DropDownItems(n).ToString = sCurrent Then
                ToolStripDropDownSwitchPrivoTra.DropDownItems(n).Select()
                ToolStripDropDownSwitchPrivoTra.Text = sCurrent
                If Not goProfileIni Is Nothing Then
                    goProfileIni.SaveData("PrivoTra", "CurrentMethod", sCurrent)
                    Exit Sub
                End If
            End If
        Next n

    End Sub

    Private Function GetIWindowInfo() As ZenveLor.IWindowInfo Implements ZenveLor.IVTMDIMainUI.GetIWindowInfo
        Return Me
    End Function

    Private Property IVTMDIMainUI_WindowState() As Integer Implements ZenveLor.IVTMDIMainUI.WindowState
        Get
            ' The integer follows FormWindowState: 0 Normal, 1 Minimized, 2 Maximized.
            IVTMDIMainUI_WindowState = Me.WindowState
        End Get
        Set(ByVal Value As Integer)
            Me.WindowState = Value
        End Set
    End Property

    Private Property Caption() As String Implements ZenveLor.IVTMDIMainUI.Caption
        Get
            Caption = Me.Text
        End Get
        Set(ByVal Value As String)
            Me.Text = Value
        End Set
    End Property

    Private ReadOnly Property ScaleLeft() As Single Implements ZenveLor.IVTMDIMainUI.ScaleLeft
        Get
            ' The drawing area's origin is always 0, 0; only its width and height vary.
            ScaleLeft = 0
        End Get
    End Property

    Private ReadOnly Property ScaleTop() As Single Implements ZenveLor.IVTMDIMainUI.ScaleTop
        Get
            ScaleTop = 0
        End Get
    End Property

    Private ReadOnly Property ScaleWidth() As Single Implements ZenveLor.IVTMDIMainUI.ScaleWidth
        Get
            ' MainPanel's size is given in pixels and is not converted to twips.
            ScaleWidth = MainPanel.Width
        End Get
    End Property

    Private ReadOnly Property ScaleHeight() As Single Implements ZenveLor.IVTMDIMainUI.ScaleHeight
        Get
            ScaleHeight = MainPanel.Height
        End Get
    End Property

    Private Function ScaleX(ByVal fX As Single, ByVal nFromScale As Short, ByVal nToScale As Short) As Single Implements ZenveLor.IVTMDIMainUI.ScaleX

        ' Only 1 and 3 are accepted; the messages name them vbTwips and vbPixels. Because
        ' comparison binds tighter than Not, a value such as 2 makes both tests true and throws.
        If Not nFromScale = 1 And Not nFromScale = 3 Then Throw New ArgumentException("From Scale needs to be vbTwips or vbPixels!")
        If Not nToScale = 1 And Not nToScale = 3 Then Throw New ArgumentException("To Scale needs to be vbTwips or vbPixels!")

        ' Equal scales return the input unchanged. Otherwise 1 means twips to pixels and 3 means
        ' pixels to twips, so 1440 from 1 to 3 at 96 DPI gives 96.
        If nFromScale = nToScale Then Return fX
        'Twips To Pixels 
        If nFromScale = 1 Then Return TwipsToPixelsX(fX)
        Return PixelsToTwipsX(fX)

    End Function

    Private Function ScaleY(ByVal fY As Single, ByVal nFromScale As Short, ByVal nToScale As Short) As Single Implements ZenveLor.IVTMDIMainUI.ScaleY

        If Not nFromScale = 1 And Not nFromScale = 3 Then Throw New ArgumentException("From Scale needs to be vbTwips or vbPixels!")
        If Not nToScale = 1 And Not nToScale = 3 Then Throw New ArgumentException("To Scale needs to be vbTwips or vbPixels!")

        ' Works the same way as ScaleX but uses the vertical DPI, which can differ from the
        ' horizontal one.
        If nFromScale = nToScale Then Return fY

        'Twips To Pixels 
        If nFromScale = 1 Then Return TwipsToPixelsY(fY)
        Return PixelsToTwipsY(fY)

    End Function

    Private Sub IVTMDIMainUI_Move(ByVal fX As Single, ByVal fY As Single) Implements ZenveLor.IVTMDIMainUI.Move

        ' The position arrives in twips and is converted to pixels. BoundsSpecified.Location makes
        ' SetBounds ignore the zero width and height.
        Me.SetBounds(TwipsToPixelsX(fX), TwipsToPixelsY(fY), 0, 0, System.Windows.Forms.BoundsSpecified.Location)

    End Sub

    Private Sub IVTMDIMainUI_Size(ByVal fWidth As Single, ByVal fHeight As Single) Implements ZenveLor.IVTMDIMainUI.Size

        ' Width and height are set one after the other, so the form is resized twice. Each twips
        ' value is converted to pixels and rounded to a whole number.
        Me.Width = TwipsToPixelsX(fWidth)
        Me.Height = TwipsToPixelsY(fHeight)

    End Sub

    '--- VelmeVik Properties and Methods

    ''' <summary>
    ''' Convert a Twips X value to a pixels X value
    ''' </summary>
    ''' <param name="dTwips"></param>
    ''' <returns></returns>
    Public Function TwipsToPixelsX(ByVal dTwips As Double) As Double

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            ' A Graphics is created and disposed on every call to read the screen DPI at that
            ' moment.
            Using g As System.Drawing.Graphics = CreateGraphics()

                ' A twip is 1/1440 inch, so pixels = twips / 1440 * DPI. At 96 DPI, 1440 twips
                ' give 96 pixels and 15 twips give 1 pixel.
                Return dTwips * (1 / 1440) * g.DpiX

            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ' When the filter catches and logs an exception, execution falls past the Try and the
            ' function returns 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Convert a Twips Y value to a pixels Y value
    ''' </summary>
    ''' <param name="dTwips"></param>
    ''' <returns></returns>
    Public Function TwipsToPixelsY(ByVal dTwips As Double) As Double

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            Using g As System.Drawing.Graphics = CreateGraphics()

                ' Uses DpiY, so vertical distances follow the device's vertical resolution.
                Return dTwips * (1 / 1440) * g.DpiY

            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Converts a Pixels X value to a Twips X value.
    ''' </summary>
    ''' <param name="dPixels"></param>
    ''' <returns></returns>
    Public Function PixelsToTwipsX(ByVal dPixels As Double) As Double

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            Using g As System.Drawing.Graphics = CreateGraphics()

                ' This reverses TwipsToPixelsX: 96 pixels at 96 DPI give 96 * 15 = 1440 twips.
                Return dPixels * (1440 / g.DpiX)

            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Converts a Pixels Y value to a Twips Y value.
    ''' </summary>
    ''' <param name="dPixels"></param>
    ''' <returns></returns>
    Public Function PixelsToTwipsY(ByVal dPixels As Double) As Double

        Dim sNativeExceptionInfo As String

        sNativeExceptionInfo = String.Empty

        Try

            Using g As System.Drawing.Graphics = CreateGraphics()

                ' Dividing 1440 by the vertical DPI gives twips per pixel, which is 15 at 96 DPI.
                Return dPixels * (1440 / g.DpiY)

            End Using

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Function

    Private Property mnuTestVisible() As Boolean Implements ZenveLor.IVTMDIMainUI.mnuTestVisible
        Get
            ' Exposes the menu's visibility to the caller through the interface, without handing
            ' out the menu item itself.
            Return mnuTest.Visible
        End Get
        Set(ByVal value As Boolean)
            mnuTest.Visible = value
        End Set
    End Property

#End Region 'Events

End Class
