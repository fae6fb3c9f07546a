' Declares the contract between a chart graph and its host. Initialize hands the graph its
' picture, manager and data object, and Terminate ends that pairing. Between the two calls the
' host calls Draw and forwards mouse, scroll, double-click, key and delete events, each of which
' returns a Boolean. Settings, tags and properties keyed by id travel as Object, so the caller and
' the implementation must agree on the concrete types. The Guid attribute fixes the COM interface
' identity, so changing it or reordering members changes the binary contract seen by COM clients.
Imports System.Runtime.InteropServices

<Guid("83F9BCC6-555A-4B8C-B594-C6DF8E338121")> _
Public Interface IOTGraph

    ''' <summary>
    ''' The picture and the manager are handed over only here, because no other member accepts them.
    ''' The data object can later be swapped through the read-write DataObject property, while
    ''' PictureObject is read-only.
    ''' </summary>
    Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture, ByVal oGraphManager As ZenveLor.IOTGraphManager, ByVal oDP As ZenveLor.IOTDP)
    Sub Terminate()
    Sub Draw(ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
    ''' <summary>
    ''' MouseDown, MouseMove, MouseUp, DblClick and Delete receive an origin plus width and height
    ''' with the point. MouseScroll receives only an origin, and KeyDown receives no position at
    ''' all.
    ''' </summary>
    Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
    Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
    Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
    Function MouseScroll(ByVal bScrollUp As Boolean, ByVal nKey As Short, ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single) As Boolean
    Function DblClick(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
    Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
    Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal Ori_X As Single, ByVal Ori_Y As Single, ByVal Width As Single, ByVal Height As Single) As Boolean
    Function DoSettings(ByVal oParent As Object) As Boolean
    Sub Refresh()
    ''' <summary>
    ''' IsOutdated takes its own IOTDP argument, so it can be asked about a data object other than
    ''' the one held in DataObject. It also takes a DateTime range and two coordinate pairs.
    ''' </summary>
    Function IsOutdated(ByVal oDP As ZenveLor.IOTDP, ByVal dMinX As System.DateTime, ByVal dMaxX As System.DateTime, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fYy As Single) As Boolean
    Function GetProperties(ByVal nPropId As Short) As Object
    Sub SetProperties(ByVal nPropId As Short, ByVal oValue As Object)
    ReadOnly Property [Type]() As enuGraphType
    Property GraphScale() As Integer
    ReadOnly Property Dirty() As Boolean
    Property Selected() As Boolean
    Property DataObject() As ZenveLor.IOTDP
    ReadOnly Property PictureObject() As ZenveLor.IOTPicture
    Function GetSettings() As Object
    Sub SetSettings(ByVal oValue As Object)
    ReadOnly Property IsEmpty() As Boolean
    Function GetTag() As Object
    Sub SetTag(ByVal oValue As Object)
    ReadOnly Property Name() As String
    Sub Move(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
End Interface
