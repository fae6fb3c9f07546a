' Draws a clickable text label into its own draw buffer and turns mouse input into Click and
' DblClick events. Initialize must run before Draw so that moPicture, mlBuffer and mlTexture
' exist, and Terminate releases them. Draw records the last origin and marks the label dirty when
' it moves. DrawLabel rebuilds the buffer, background then caption, only while dirty, and replays
' it on every call. The mouse handlers share one rectangle hit test with inclusive edges, and
' mbClicked links a press to the release that raises Click.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

<ComClass(CControlLabel.ClassId, CControlLabel.InterfaceId, CControlLabel.EventsId)> _
Public Class CControlLabel
    Inherits CControlBase

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsLabel, IVTControls.enuTextureID.enuTextureWhiteSquare)
    End Sub

#Region "ClassInfo"
    Public Const ClassId As String = "CC1AA988-419C-4D34-9012-8FAB3860E0B5"
    Public Const InterfaceId As String = "F0B821A2-54EF-4952-8868-9EA624F0C460"
    Public Const EventsId As String = "F909433B-084E-4AE9-A9AA-AE0470B723E0"

#End Region

#Region "Events"
    ''' <summary>
    ''' MouseUp raises Click only after a press that began inside the label, while DoubleClick
    ''' raises DblClick with no prior press needed.
    ''' </summary>
    Public Event Click()
    Public Event DblClick()
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the control itself through its IVTControls interface. Only exceptions for which
    ''' FilterNativeException returns True are caught, and they are logged with the native details
    ''' it writes into sDummy.
    ''' </summary>
    ReadOnly Property VTControls() As IVTControls
        Get
            Dim sDummy As String = ""
            Try
                VTControls = Me
            Catch ex As Exception When (FilterNativeException(Marshal.GetExceptionPointers(), sDummy) = True)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sDummy, False)
            End Try
        End Get
    End Property
#End Region

#Region "Private method"
    Private Sub DrawLabel(ByVal fX As Single, ByVal fY As Single)
        Dim nFormat As enuTextFormat

        ' The buffer content is rebuilt only when something has marked the label dirty; otherwise
        ' the previously recorded buffer is replayed below.
        If (mbDirty = True) Then
            moPicture.EnableBuffer(mlBuffer, True, 0)
            moPicture.ClearBuffer(mlBuffer)
            ' fX and fY arrive as the parent's origin, and adding the label's own offset gives its
            ' drawing position.
            fX = fX + mfX
            fY = fY + mfY
            With gaoTexture(mnStyle)
                ' The same pair of texel positions is used for U and V and divided by the bitmap
                ' size. With a bitmap size of 256 the sampled range is 7/256 ≈ 0.027 to 135/256 ≈
                ' 0.527, stretched over the full width and height.
                moPicture.Texture(mlTexture, mlBackColor, 7 / .nBitmapSize, 135 / .nBitmapSize, 7 / .nBitmapSize, 135 / .nBitmapSize, 0, 0, fX, _
                                  fY, mfWidth, mfHeight)
            End With
            ' Trim makes a caption of only spaces count as empty, so no text call is made for it.
            If (Len(Trim(msCaption)) > 0) Then
                ' Centre alignment centres the text both ways, while left and right alignment pin
                ' it to the top. Any other value leaves nFormat at zero.
                Select Case mnAlignment
                    Case IVTControls.enuAlignment.vbCenter : nFormat = enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatNoClip
                    Case IVTControls.enuAlignment.vbRightJustify : nFormat = enuTextFormat.enuTextFormatRight Or enuTextFormat.enuTextFormatTop Or enuTextFormat.enuTextFormatNoClip
                    Case IVTControls.enuAlignment.vbLeftJustify : nFormat = enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatTop Or enuTextFormat.enuTextFormatNoClip
                End Select
                moPicture.Text(msCaption, fX, fY, mfWidth, mfHeight, mlForeColor, moFont, nFormat)
            End If
        End If
        ' Runs on every Draw, dirty or not, so the label stays on screen between rebuilds.
        moPicture.DrawBuffer(mlBuffer)
        moPicture.EnableBuffer(0, True, 0)
        mbDirty = False
    End Sub

#End Region

#Region "Friend method"
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        ' Static locals keep the last origin for each instance across calls, starting at 0,0.
        Static mfDrawLeft As Single
        Static mfDrawTop As Single

        ' A hidden label only has its buffer emptied, and mbDirty is left as it was.
        If (mbVisible = False) Then
            moPicture.ClearBuffer(mlBuffer)
            Exit Sub
        End If
        If (fX <> mfDrawLeft) Or (fY <> mfDrawTop) Then mbDirty = True
        mfDrawLeft = fX
        mfDrawTop = fY

        DrawLabel(fX, fY)
    End Sub

    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        moPicture = oPicture
        mlBuffer = moPicture.CreateBuffer(Me, enuZOrder.enuZOrderFront, msName)
        mlTexture = moPicture.LoadTexture(gsTexturePath, &H100, -65281)
    End Sub

    Friend Overrides Sub Terminate()
        moPicture.DestroyBuffer(mlBuffer)
        mlBuffer = 0
        mlTexture = 0
        moPicture = Nothing
    End Sub

    Friend Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' The hit test has inclusive edges: with mfX 10, fOriX 100 and mfWidth 50, X from 110
        ' through 160 counts as inside. Any mouse button is accepted.
        If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) And mbEnabled = True And mbVisible = True Then

            mbClicked = True
            mbDirty = True
            MouseDown = True

        End If
    End Function

    Friend Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        If (mbEnabled = True And mbVisible = True) Then
            If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) Then MouseMove = True
        End If
    End Function

    Friend Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' The press must have been recorded by MouseDown. A release outside the label leaves
        ' mbClicked set.
        If (mbClicked = True And mbEnabled = True And mbVisible = True) Then
            If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) Then

                mbClicked = False
                mbDirty = True

                RaiseEvent Click()

                MouseUp = True

            End If
        End If
    End Function

    Friend Overrides Function DoubleClick(ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        ' Unlike MouseUp, no prior press is required, and mbClicked is cleared so a pending press
        ' cannot later raise Click.
        If (mbEnabled = True And mbVisible = True) Then
            If (fX >= mfX + fOriX And fX <= mfX + fOriX + mfWidth And fY >= mfY + fOriY And _
            fY <= mfY + fOriY + mfHeight) Then

                mbClicked = False
                mbDirty = True

                RaiseEvent DblClick()

                DoubleClick = True

            End If
        End If
    End Function

#End Region

End Class
