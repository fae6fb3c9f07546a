' Defines the COM contract each control implements: placement and size, text, colours and font,
' parent and docking links, and actions such as reset, blink, slide, move and drop testing. Advise
' hands the control the IVTControlsClient that receives its callbacks. Style takes an
' enuTextureID, whose value indexes the shared texture table in CVTControlsLib. The nested enums
' give the allowed values for alignment, control type, sliding state and texture.
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The Guid from modGUIDs fixes this interface's COM identity, so changing it breaks existing
''' clients.
''' </summary>
<Guid(IVTControls_GUID)>
Public Interface IVTControls

    Sub Advise(ByVal oClient As IVTControlsClient)

    ReadOnly Property ControlType() As enuControlTypes

    Property Left() As Single
    Property Top() As Single
    Property Width() As Single
    Property Height() As Single
    Property Name() As String
    Property Parent() As IVTControls
    Property Caption() As String
    Property ToolTip() As String
    Property Visible() As Boolean
    Property Enabled() As Boolean

    Property Font() As stdole.Font
    Property BackColor() As Integer
    Property ForeColor() As Integer
    Property Alignment() As enuAlignment
    Property Style() As enuTextureID

    Property Align() As Short
    Property DockedControl() As IVTControls

    ReadOnly Property SlidingState() As enuSlidingState

    Function Reset() As Boolean
    Sub ResetSelection(ByVal oSource As IVTControls)
    Sub Blink(ByVal bActive As Boolean)
    Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
    ''' <summary>
    ''' sName is passed ByRef, so an implementation can hand a name back as well as return the flag.
    ''' </summary>
    Function Dirty(ByRef sName As String) As Boolean
    Sub Slide(ByVal bIn As Boolean)
    Function DropSupported(ByVal fX As Single, ByVal fY As Single) As Boolean
    Sub ClearOptionGroup(ByVal oControlClicked As IVTControls)

    Enum enuAlignment
        vbLeftJustify = 0
        vbRightJustify = 1
        vbCenter = 2
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so 0 is not a valid control type, and each later member counts up
    ''' from there.
    ''' </summary>
    Enum enuControlTypes
        enuControlsButton = 1
        enuControlsToolTip
        enuControlsLabel
        enuControlsHScrollbar
        enuControlsVScrollbar
        enuControlsCheckbox
        enuControlsComboBox
        enuControlsOptionButton
        enuControlsFrame
        enuControlsStatusbar
        enuControlsGrid
        enuControlsClock
        enuControlsDisplayColors
        enuControlsWorldGrid
        enuControlsAlerts
        enuControlsChartBook
        enuControlsFL
        enuControlsLayout
    End Enum

    ''' <summary>
    ''' The values run 0 to 3 in order: restored, minimizing, minimized, restoring.
    ''' </summary>
    Enum enuSlidingState
        enuSlidingStateRestored
        enuSlidingStateMinimizing
        enuSlidingStateMinimized
        enuSlidingStateRestoring
    End Enum

    ''' <summary>
    ''' The values start at 0 and index gaoTexture directly, and the trailing comments give those
    ''' numbers. New styles must be added before nMaxTexture.
    ''' </summary>
    Enum enuTextureID
        enuTextureButtonPlain 'square button with rounded corners (0)
        enuTextureButtonRound 'circular button (1)
        enuTextureCloseButton 'closing cross  (2)
        enuTextureToolTip 'tooltip (3)
        enuTextureHScrollbar 'horizontal scrollbar (4)
        enuTextureVScrollbar 'vertical scrollbar (5)
        enuTextureCheckBox ' (6)
        enuTextureCheckboxRound 'circular checkbox  (7)
        enuTextureCheckMark 'just a checkmark (8)
        enuTextureOptionButton '(9)
        enuTextureOptionButtonRound '(10)
        enuTextureComboBox '(11)
        enuTextureFrame ' frame (12)
        enuTextureFrameThin
        enuTextureWhiteSquare
        enuTextureRTStatus
        enuTextureMarker
        enuTextureLocks
        enuTextureVolume
        enuTextureToolbarButtonRight
        enuTextureToolbarButtonLeft
        enuTextureToolbarButtonTop
        enuTextureToolbarButtonBottom

        enuTexturePencil

        ''' <summary>
        ''' nMaxTexture is 24, one past enuTexturePencil at 23. Because it also sets the array
        ''' bound, the table has 25 slots.
        ''' </summary>
        nMaxTexture
    End Enum

End Interface
