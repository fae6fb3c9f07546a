' Callbacks a control makes to the host that passed this object to IVTControls.Advise: showing and
' hiding tooltips, clock clicks with their mouse and key masks, and named click, Slience and
' drag-start notices.
Option Explicit On

Imports System.Runtime.InteropServices

<Guid(IVTControlsClient_GUID)>
Public Interface IVTControlsClient
    
    ' tooltip
    Sub ShowToolTip(ByVal sToolTipText As String, ByVal fX As Single, ByVal fY As Single)
    Sub HideToolTip(ByVal oControl As IVTControls)
    
    ' clock
    Sub SetClickedClock(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal sName As String, ByVal bAlertActive As Boolean, ByVal bAlertsEnabled As Boolean, ByVal bAlertsVisible As Boolean, ByVal bShowChart As Boolean)
    
    ' controls
    Sub Click(ByVal sName As String)
    Sub Slience(ByVal sName As String)
    Sub DragDropStart(ByVal sName As String)
    
End Interface
