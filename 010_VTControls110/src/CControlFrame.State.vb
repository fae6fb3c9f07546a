Option Explicit On

Imports System.Windows.Forms
Imports ZenveLor

Partial Public Class CControlFrame

    ''' <summary>
    ''' The child controls (AddControl), keyed by name; they are drawn and get the mouse first.
    ''' </summary>
    Private mcolControls As New Collection

    ''' <summary>
    ''' The child that took the last press; it gets the moves and the release.
    ''' </summary>
    Private moActiveControl As IOTGraph

    ''' <summary>
    ''' How far a docked frame has slid (0 restored to 0.95 minimized) and when the slide began.
    ''' </summary>
    Private mfSlidePercent As Single
    Private mdSlideStartTime As Date

    ''' <summary>
    ''' A frame drawn as a form: its caption bar, with the buttons it shows, and its window state.
    ''' </summary>
    Private mbIsForm As Boolean
    Private mbCloseButton As Boolean
    Private mbMinimizeButton As Boolean
    Private mbMaximizeButton As Boolean
    Private mnWindowState As FormWindowState = FormWindowState.Normal

    ''' <summary>
    ''' The parent origin of the last Draw.
    ''' </summary>
    Private m As Single
    Private n As Single

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsFrame, IVTControls.enuTextureID.enuTextureFrame)
    End Sub

End Class
