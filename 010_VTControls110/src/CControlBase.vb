' Holds the state and behaviour shared by the drawn controls: position, size, caption, colours,
' font, alignment, docking and the mouse, tooltip and blink flags. It exposes these through the
' IVTControls interface and the IOTGraph graph interface. Most IVTControls setters that change
' what is drawn call SetDirty, which raises one dirty flag and records a reason; both Dirty
' members read that flag back. IOTGraph's Initialize, Terminate, Draw and mouse calls are
' forwarded to MustOverride members, so each derived control supplies its own drawing and hit
' handling. The scroll, double-click, key, drop, slide and selection hooks default to doing
' nothing or returning False. Advise must be called before Reset can hide a tooltip, because Reset
' reports through the stored client.
Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Derived classes pass their control type and texture style to the protected constructor and
''' implement the six MustOverride members. The interface members are Private, so outside code
''' reaches them only through an IVTControls or IOTGraph reference.
''' </summary>
Public MustInherit Class CControlBase
    Implements IVTControls
    Implements IOTGraph

    ''' <summary>
    ''' Returned by IOTGraph.PictureObject. Nothing in this class assigns it, and the picture handed
    ''' to IOTGraph.Initialize goes only to the derived Initialize override.
    ''' </summary>
    Protected moPicture As IOTPicture
    Protected mlBuffer As Int32
    Protected mlTexture As Int32

    'DLL
    Protected moClient As IVTControlsClient

    'ENUMS
    Protected mnControlType As IVTControls.enuControlTypes
    Protected mnStyle As IVTControls.enuTextureID

    'IVTControls
    Protected msName As String
    Protected moParent As IVTControls

    ''' <summary>
    ''' The constructor does not set these, so both start at the Boolean default False: a new
    ''' control reports Visible and Enabled as False until a caller sets them.
    ''' </summary>
    Protected mbVisible As Boolean
    Protected mbEnabled As Boolean

    ''' <summary>
    ''' The Left, Top, Width and Height setters and Move truncate values toward zero with Fix before
    ''' storing them here.
    ''' </summary>
    Protected mfX As Single
    Protected mfY As Single
    Protected mfWidth As Single
    Protected mfHeight As Single

    Protected msToolTip As String
    Protected msCaption As String
    Protected moFont As stdole.Font
    Protected mnAlignment As IVTControls.enuAlignment

    ''' <summary>
    ''' Held as a DockStyle but exposed by IVTControls.Align as a Short; changing it does not mark
    ''' the control dirty.
    ''' </summary>
    Protected mnAlign As System.Windows.Forms.DockStyle
    Protected moDockedControl As IVTControls
    ''' <summary>
    ''' Starts as Restored. This class only reads it, through the read-only SlidingState property,
    ''' and the default Slide leaves it unchanged.
    ''' </summary>
    Protected mnSlidingState As IVTControls.enuSlidingState = IVTControls.enuSlidingState.enuSlidingStateRestored

    Protected mlBackColor As Int32
    Protected mlForeColor As Int32

    ''' <summary>
    ''' SetDirty overwrites msReason on each call, so only the latest reason survives. No member of
    ''' this class sets mbDirty back to False.
    ''' </summary>
    Protected mbDirty As Boolean
    Protected msReason As String

    'DRAWN 
    Protected mbClicked As Boolean
    ''' <summary>
    ''' Reset reports on and clears this flag together with mbClicked. mbTooltip marks a displayed
    ''' tooltip, and mdTooltipTime records when Reset last hid one.
    ''' </summary>
    Protected mbMouseOver As Boolean
    Protected mbTooltip As Boolean
    Protected mdTooltipTime As Date

    'BLINKING
    Protected mbBlinking As Boolean
    ''' <summary>
    ''' Holds the last state requested through Blink. A change triggers a redraw only while
    ''' mbBlinking is True, and nothing in this class sets mbBlinking.
    ''' </summary>
    Protected mbBlink As Boolean

#Region "Dirty handling"
    ''' <summary>
    ''' Every dirty mark in the class passes through here. The reason string is what
    ''' IVTControls.Dirty later reports next to the control name.
    ''' </summary>
    Protected Sub SetDirty(ByVal sReason As String)
        mbDirty = True
        msReason = sReason
    End Sub
#End Region

#Region "MustOverride"
    ''' <summary>
    ''' The IOTGraph adapters further down forward to these members after dropping the arguments the
    ''' overrides do not take: the graph manager, the data object, the record range, and the width
    ''' and height of the mouse events.
    ''' </summary>
    Friend MustOverride Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)

    Friend MustOverride Sub Terminate()

    Friend MustOverride Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)

    Friend MustOverride Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

    Friend MustOverride Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

    Friend MustOverride Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

#End Region

    ''' <summary>
    ''' Sets the defaults each control starts with: left-justified text, no docking, and an 8-point,
    ''' non-bold MS Sans Serif font. A new StdFont is created for each instance, so controls share a
    ''' font object only if a caller assigns the same Font to several of them.
    ''' </summary>
    Protected Sub New(ByVal nControlType As IVTControls.enuControlTypes, ByVal nStyle As IVTControls.enuTextureID)

        mnControlType = nControlType
        mnStyle = nStyle
        mnAlignment = IVTControls.enuAlignment.vbLeftJustify
        mnAlign = System.Windows.Forms.DockStyle.None

        moFont = New OleAut.StdFont
        moFont.Name = "MS Sans Serif"
        moFont.Size = CDec(8)
        moFont.Bold = False
    End Sub

#Region "IVTControls Implementation"
    Private Property IVTControls_Name() As String Implements IVTControls.Name
        Get
            IVTControls_Name = msName
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Private ReadOnly Property IVTControls_ControlType() As IVTControls.enuControlTypes Implements IVTControls.ControlType
        Get
            IVTControls_ControlType = mnControlType
        End Get
    End Property

    Private Property IVTControls_Style() As IVTControls.enuTextureID Implements IVTControls.Style
        Get
            IVTControls_Style = mnStyle
        End Get
        Set(ByVal Value As IVTControls.enuTextureID)
            ' Comparing before assigning means that setting the current style again leaves the
            ' dirty flag untouched.
            If mnStyle <> Value Then
                mnStyle = Value

                SetDirty("IVTControls_Style")
            End If
        End Set
    End Property

    Private Property IVTControls_Parent() As IVTControls Implements IVTControls.Parent
        Get
            IVTControls_Parent = moParent
        End Get
        Set(ByVal Value As IVTControls)
            ' Unlike most setters, there is no equality check here, so assigning the same parent
            ' again still marks the control dirty.
            moParent = Value

            SetDirty("IVTControls_Parent")
        End Set
    End Property

    Private Property IVTControls_Left() As Single Implements IVTControls.Left
        Get
            IVTControls_Left = mfX
        End Get
        Set(ByVal Value As Single)
            ' Fix truncates toward zero, so 10.7 becomes 10 and -3.6 becomes -3. The comparison
            ' uses the truncated value, so setting 10.7 on a control already at 10 does not dirty
            ' it.
            Value = Fix(Value)

            If mfX <> Value Then
                mfX = Value

                SetDirty("IVTControls_Left")
            End If
        End Set
    End Property

    Private Property IVTControls_Top() As Single Implements IVTControls.Top
        Get
            IVTControls_Top = mfY
        End Get
        Set(ByVal Value As Single)
            Value = Fix(Value)

            If mfY <> Value Then
                mfY = Value

                SetDirty("IVTControls_Top")
            End If
        End Set
    End Property

    Private Property IVTControls_Width() As Single Implements IVTControls.Width
        Get
            IVTControls_Width = mfWidth
        End Get
        Set(ByVal Value As Single)
            Value = Fix(Value)

            If mfWidth <> Value Then
                mfWidth = Value

                SetDirty("IVTControls_Width")
            End If
        End Set
    End Property

    Private Property IVTControls_Height() As Single Implements IVTControls.Height
        Get
            IVTControls_Height = mfHeight
        End Get
        Set(ByVal Value As Single)
            Value = Fix(Value)

            If mfHeight <> Value Then
                mfHeight = Value

                SetDirty("IVTControls_Height")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Truncates all four values with Fix, as the single setters do. It updates them together and
    ''' raises one dirty mark with reason IVTControls_Move when any of them differs, rather than one
    ''' mark per property.
    ''' </summary>
    Private Sub IVTControls_Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements IVTControls.Move
        fX = Fix(fX)
        fY = Fix(fY)
        fWidth = Fix(fWidth)
        fHeight = Fix(fHeight)

        If (mfX <> fX) OrElse (mfY <> fY) OrElse (mfWidth <> fWidth) OrElse (mfHeight <> fHeight) Then
            '=== Refresh properties
            mfX = fX
            mfY = fY
            mfWidth = fWidth
            mfHeight = fHeight

            '=== Redraw
            SetDirty("IVTControls_Move")
        End If
    End Sub

    ''' <summary>
    ''' The requested state is stored even while blinking is off, so the latest request is always
    ''' kept. The control is dirtied only when blinking is active and the state actually flips, for
    ''' example from False to True.
    ''' </summary>
    Private Sub IVTControls_Blink(ByVal bActive As Boolean) Implements IVTControls.Blink
        If (mbBlinking = True) Then
            If (mbBlink <> bActive) Then
                SetDirty("IVTControls_Blink")
            End If
        End If

        mbBlink = bActive
    End Sub

    ''' <summary>
    ''' Returns the flag. Only when the flag is set does it write the name followed by the reason in
    ''' parentheses into sName, e.g. a control named Grid last moved gives "Grid
    ''' (IVTControls_Left)". When the control is clean, sName keeps whatever the caller passed in.
    ''' </summary>
    Private Function IVTControls_Dirty(ByRef sName As String) As Boolean Implements IVTControls.Dirty
        If (mbDirty = True) Then
            sName = msName & " (" & msReason & ")"
        End If

        IVTControls_Dirty = mbDirty
    End Function

    Private Property IVTControls_Visible() As Boolean Implements IVTControls.Visible
        Get
            IVTControls_Visible = mbVisible
        End Get
        Set(ByVal Value As Boolean)
            If mbVisible <> Value Then
                mbVisible = Value

                SetDirty("IVTControls_Visible")
            End If
        End Set
    End Property

    Private Property IVTControls_Enabled() As Boolean Implements IVTControls.Enabled
        Get
            IVTControls_Enabled = mbEnabled
        End Get
        Set(ByVal Value As Boolean)
            If mbEnabled <> Value Then
                mbEnabled = Value

                SetDirty("IVTControls_Enabled")
            End If
        End Set
    End Property

#Region "IVTControls Colors"
    Private Property IVTControls_BackColor() As Int32 Implements IVTControls.BackColor
        Get
            IVTControls_BackColor = mlBackColor
        End Get
        Set(ByVal Value As Int32)
            ' For Int32, Equals is the same value test as <>, so setting a colour that is already
            ' current leaves the control clean.
            If mlBackColor.Equals(Value) = False Then
                mlBackColor = Value

                SetDirty("IVTControls_BackColor")
            End If
        End Set
    End Property

    Private Property IVTControls_ForeColor() As Int32 Implements IVTControls.ForeColor
        Get
            IVTControls_ForeColor = mlForeColor
        End Get
        Set(ByVal Value As Int32)
            If mlForeColor.Equals(Value) = False Then
                mlForeColor = Value

                SetDirty("IVTControls_ForeColor")
            End If
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Stores the caller's font reference without comparing, so every assignment dirties the
    ''' control. Nothing here notices later changes made to that object's properties.
    ''' </summary>
    Private Property IVTControls_Font() As stdole.Font Implements IVTControls.Font
        Get
            IVTControls_Font = moFont
        End Get
        Set(ByVal Value As stdole.Font)
            moFont = Value

            SetDirty("IVTControls_Font")
        End Set
    End Property

    ''' <summary>
    ''' Text only; setting it never marks the control dirty.
    ''' </summary>
    Private Property IVTControls_ToolTip() As String Implements IVTControls.ToolTip
        Get
            IVTControls_ToolTip = msToolTip
        End Get
        Set(ByVal Value As String)
            msToolTip = Value
        End Set
    End Property

#Region "IVTControls Caption"
    Private Property IVTControls_Caption() As String Implements IVTControls.Caption
        Get
            IVTControls_Caption = msCaption
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing and the empty string as equal, so switching
            ' between the two does not dirty the control.
            If msCaption <> Value Then
                msCaption = Value

                SetDirty("IVTControls_Caption")
            End If
        End Set
    End Property

    Private Property IVTControls_Alignment() As IVTControls.enuAlignment Implements IVTControls.Alignment
        Get
            IVTControls_Alignment = mnAlignment
        End Get
        Set(ByVal Value As IVTControls.enuAlignment)
            If mnAlignment <> Value Then
                mnAlignment = Value

                SetDirty("IVTControls_Alignment")
            End If
        End Set
    End Property
#End Region

    Private Property IVTControls_Align() As Short Implements IVTControls.Align
        Get
            IVTControls_Align = CShort(mnAlign)
        End Get
        Set(ByVal Value As Short)
            ' The Short is converted straight to DockStyle, and the getter converts it back. A
            ' value such as 5 (Fill) is therefore stored and returned as is, with no redraw.
            mnAlign = CType(Value, System.Windows.Forms.DockStyle)
        End Set
    End Property

    Private Property IVTControls_DockedControl() As IVTControls Implements IVTControls.DockedControl
        Get
            IVTControls_DockedControl = moDockedControl
        End Get
        Set(ByVal Value As IVTControls)
            ' A plain reference store that triggers no redraw.
            moDockedControl = Value
        End Set
    End Property

    Private ReadOnly Property IVTControls_SlidingState() As IVTControls.enuSlidingState Implements IVTControls.SlidingState
        Get
            IVTControls_SlidingState = mnSlidingState
        End Get
    End Property

    Private Sub IVTControls_Advise(ByVal oClient As IVTControlsClient) Implements IVTControls.Advise
        ' Reset calls this client to hide a tooltip, so it must be set before any Reset that finds
        ' a tooltip showing.
        moClient = oClient
    End Sub

    Private Function IVTControls_DropSupported(ByVal fX As Single, ByVal fY As Single) As Boolean Implements IVTControls.DropSupported
        ' The interface members from here on delegate to Friend Overridable methods. Derived
        ' controls can replace that behaviour while the interface mapping stays in this class.
        IVTControls_DropSupported = DropSupported(fX, fY)
    End Function

    Private Sub IVTControls_Slide(ByVal bIn As Boolean) Implements IVTControls.Slide
        Slide(bIn)
    End Sub

    Private Function IVTControls_Reset() As Boolean Implements IVTControls.Reset
        IVTControls_Reset = Reset()
    End Function

    Private Sub IVTControls_ResetSelection(ByVal oSource As IVTControls) Implements IVTControls.ResetSelection
        ResetSelection(oSource)
    End Sub

    Private Sub IVTControls_ClearOptionGroup(ByVal oControlClicked As IVTControls) Implements IVTControls.ClearOptionGroup
        ClearOptionGroup(oControlClicked)
    End Sub
#End Region

    Friend Overridable Function DropSupported(ByVal fX As Single, ByVal fY As Single) As Boolean
        ' By default, no point of the control accepts a drop.
        DropSupported = False
    End Function

    Friend Overridable Sub Slide(ByVal bIn As Boolean)
    End Sub

#Region "Control handling (drop down, pop up, ...)"
    ''' <summary>
    ''' Returns True and dirties the control only if it was clicked or hovered; otherwise the result
    ''' keeps its default, False. The tooltip test runs before the flags are cleared. A hovered
    ''' control with a tooltip therefore returns True on the first call and hides the tooltip only
    ''' on the next call, when both flags are already False.
    ''' </summary>
    Friend Overridable Function Reset() As Boolean
        If (mbClicked = True) OrElse (mbMouseOver = True) Then
            Reset = True

            SetDirty("IVTControls_Reset")
        End If

        If (mbTooltip = True) AndAlso (mbMouseOver = False) AndAlso (mbClicked = False) Then
            '=== The tooltip is displayed and the control will no longer be clicked or overed
            mbTooltip = False
            mdTooltipTime = Now
            moClient.HideToolTip(Me)
        End If

        mbClicked = False
        mbMouseOver = False
    End Function

    ''' <summary>
    ''' These are empty defaults; a derived control overrides them when it needs to act on oSource
    ''' or oControlClicked.
    ''' </summary>
    Friend Overridable Sub ResetSelection(ByVal oSource As IVTControls)

    End Sub

    Friend Overridable Sub ClearOptionGroup(ByVal oControlClicked As IVTControls)

    End Sub
#End Region

#Region "IOTGraph Implementation"
    ''' <summary>
    ''' These read the same name and dirty flag as IVTControls, but IOTGraph.Dirty returns only the
    ''' flag, without the reason text.
    ''' </summary>
    Private ReadOnly Property IOTGraph_Name() As String Implements ZenveLor.IOTGraph.Name
        Get
            IOTGraph_Name = msName
        End Get
    End Property

    Private ReadOnly Property IOTGraph_Dirty() As Boolean Implements ZenveLor.IOTGraph.Dirty
        Get
            IOTGraph_Dirty = mbDirty
        End Get
    End Property

    Private ReadOnly Property IOTGraph_Type() As enuGraphType Implements ZenveLor.IOTGraph.Type
        Get
        End Get
    End Property

    Private Sub IOTGraph_Refresh() Implements ZenveLor.IOTGraph.Refresh
        ' A graph refresh only marks the control dirty with reason IOTGraph_Refresh; it does not
        ' draw anything itself.
        SetDirty("IOTGraph_Refresh")
    End Sub

    Private ReadOnly Property IOTGraph_IsEmpty() As Boolean Implements ZenveLor.IOTGraph.IsEmpty
        Get

        End Get
    End Property

    Private Function IOTGraph_IsOutdated(ByVal oDP As ZenveLor.IOTDP, ByVal dMinX As Date, ByVal dMaxX As Date, ByVal fY1 As Single, ByVal fX1 As Single, ByVal fX2 As Single, ByVal fY2 As Single) As Boolean Implements ZenveLor.IOTGraph.IsOutdated

    End Function

    Private ReadOnly Property IOTGraph_PictureObject() As IOTPicture Implements ZenveLor.IOTGraph.PictureObject
        Get
            IOTGraph_PictureObject = moPicture
        End Get
    End Property

    ''' <summary>
    ''' Only the picture reaches the derived control; the graph manager and the data object are
    ''' dropped.
    ''' </summary>
    Private Sub IOTGraph_Initialize(ByVal oPicture As ZenveLor.IOTPicture, ByVal oGraphManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.IOTDP) Implements ZenveLor.IOTGraph.Initialize
        '=== IOTObject Interface Member.
        Initialize(oPicture)
    End Sub

    Private Sub IOTGraph_Terminate() Implements ZenveLor.IOTGraph.Terminate
        '=== IOTObject Interface Member.
        Terminate()
    End Sub

    ''' <summary>
    ''' The record range lStartRec to lEndRec is not passed on; the override receives only the
    ''' rectangle.
    ''' </summary>
    Private Sub IOTGraph_Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal lStartRec As Integer, ByVal lEndRec As Integer) Implements ZenveLor.IOTGraph.Draw
        '=== IOTObject Interface Member.
        Draw(fX, fY, fWidth, fHeight)
    End Sub

    ''' <summary>
    ''' The mouse adapters drop the width and height arguments and pass the button, key mask, point
    ''' and origin through unchanged, returning the override's result.
    ''' </summary>
    Private Function IOTGraph_MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements ZenveLor.IOTGraph.MouseDown
        '=== IOTObject Interface Member.
        IOTGraph_MouseDown = MouseDown(nButton, nShift, fX, fY, fOriX, fOriY)
    End Function

    Private Function IOTGraph_MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements ZenveLor.IOTGraph.MouseMove
        '=== IOTObject Interface Member.
        IOTGraph_MouseMove = MouseMove(nButton, nShift, fX, fY, fOriX, fOriY)
    End Function

    Private Function IOTGraph_MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements ZenveLor.IOTGraph.MouseUp
        '=== IOTObject Interface Member.
        IOTGraph_MouseUp = MouseUp(nButton, nShift, fX, fY, fOriX, fOriY)
    End Function

    ''' <summary>
    ''' Scroll, double-click and key events go to the overridable methods at the end of the class,
    ''' which return False unless a derived control overrides them.
    ''' </summary>
    Private Function IOTGraph_MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean Implements ZenveLor.IOTGraph.MouseScroll
        '=== IOTObject Interface Member.
        IOTGraph_MouseScroll = MouseScroll(bScrollUp, nKey, fX, fY, fOriX, fOriY)
    End Function

    Private Function IOTGraph_DblClick(ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean Implements ZenveLor.IOTGraph.DblClick
        '=== IOTObject Interface Member.
        IOTGraph_DblClick = DoubleClick(fX, fY, fOriX, fOriY)
    End Function

    Private Function IOTGraph_KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean Implements ZenveLor.IOTGraph.KeyDown
        '=== IOTObject Interface Member.
        IOTGraph_KeyDown = KeyDown(nKeyCode, nShift)
    End Function

    Private Property IOTGraph_DataObject() As IOTDP Implements ZenveLor.IOTGraph.DataObject
        Get
            Throw New NotImplementedException("CControlBase.IOTGraph_DataObject (Get): not implemented (" & msName & ").")
        End Get
        Set(ByVal value As ZenveLor.IOTDP)
            Throw New NotImplementedException("CControlBase.IOTGraph_DataObject (Set): not implemented (" & msName & ").")
        End Set
    End Property

    Private Property IOTGraph_GraphScale() As Integer Implements ZenveLor.IOTGraph.GraphScale
        Get
            Throw New NotImplementedException("CControlBase.IOTGraph_GraphScale (Get): not implemented (" & msName & ").")
        End Get
        Set(ByVal value As Integer)
            Throw New NotImplementedException("CControlBase.IOTGraph_GraphScale (Set): not implemented (" & msName & ").")
        End Set
    End Property

    Private Property IOTGraph_Selected() As Boolean Implements ZenveLor.IOTGraph.Selected
        Get
            Throw New NotImplementedException("CControlBase.IOTGraph_Selected (Get): not implemented (" & msName & ").")
        End Get
        Set(ByVal value As Boolean)
            Throw New NotImplementedException("CControlBase.IOTGraph_Selected (Set): not implemented (" & msName & ").")
        End Set
    End Property

    Private Function IOTGraph_Delete(ByVal X As Single, ByVal Y As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean Implements ZenveLor.IOTGraph.Delete
        Throw New NotImplementedException("CControlBase.IOTGraph_Delete: not implemented (" & msName & ").")
    End Function

    Private Function IOTGraph_DoSettings(ByVal Parent As Object) As Boolean Implements ZenveLor.IOTGraph.DoSettings
        Throw New NotImplementedException("CControlBase.IOTGraph_DoSettings: not implemented (" & msName & ").")
    End Function

    Private Sub IOTGraph_Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single) Implements ZenveLor.IOTGraph.Move
        Throw New NotImplementedException("CControlBase.IOTGraph_Move: not implemented (" & msName & ").")
    End Sub

    Private Function IOTGraph_GetProperties(ByVal PropId As Short) As Object Implements ZenveLor.IOTGraph.GetProperties
        Throw New NotImplementedException("CControlBase.IOTGraph_GetProperties: not implemented (" & msName & ").")
    End Function

    Private Sub IOTGraph_SetProperties(ByVal PropId As Short, ByVal RHS As Object) Implements ZenveLor.IOTGraph.SetProperties
        Throw New NotImplementedException("CControlBase.IOTGraph_SetProperties: not implemented (" & msName & ").")
    End Sub

    Private Function IOTGraph_GetSettings() As Object Implements ZenveLor.IOTGraph.GetSettings
        Throw New NotImplementedException("CControlBase.IOTGraph_GetSettings: not implemented (" & msName & ").")
    End Function

    Private Sub IOTGraph_SetSettings(ByVal RHS As Object) Implements ZenveLor.IOTGraph.SetSettings
        Throw New NotImplementedException("CControlBase.IOTGraph_SetSettings: not implemented (" & msName & ").")
    End Sub

    Private Function IOTGraph_GetTag() As Object Implements ZenveLor.IOTGraph.GetTag
        Throw New NotImplementedException("CControlBase.IOTGraph_GetTag: not implemented (" & msName & ").")
    End Function

    Private Sub IOTGraph_SetTag(ByVal RHS As Object) Implements ZenveLor.IOTGraph.SetTag
        Throw New NotImplementedException("CControlBase.IOTGraph_SetTag: not implemented (" & msName & ").")
    End Sub

    ''' <summary>
    ''' Each default hook returns False and changes no state.
    ''' </summary>
    Friend Overridable Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        MouseScroll = False
    End Function

    Friend Overridable Function DoubleClick(ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        DoubleClick = False
    End Function

    Friend Overridable Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
        KeyDown = False
    End Function
#End Region
End Class
