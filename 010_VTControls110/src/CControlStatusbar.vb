' Implements a statusbar control that keeps an array of panel records, lays them out left to right
' across the control's width on every draw, and renders each panel's fill, border, optional
' texture and text on the picture surface. Draw runs CalculatePanelWidths and then DrawStatusbar,
' so panel widths are recomputed before every paint. Initialize must run before Draw, because
' drawing and text measuring go through moPicture. The mouse handlers share the mbClicked,
' mbMouseOver, mbTooltip and mdTooltipTime flags: MouseDown arms a click, MouseMove handles hover
' and delayed tooltips, and MouseUp finds the panel under the cursor, records it and raises Click.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError

<ComClass("91A1F1AE-82A0-459F-973A-0BE0CEACACC5", "F01EBFED-2991-4813-BD0A-7FF78C5FEF8B", "0775F946-6FC6-4CFE-B8DC-57DAF0EB253A")> _
Public Class CControlStatusbar
    Inherits CControlBase

    ''' <summary>
    ''' Passes the statusbar control type and its texture ID to the base constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsStatusbar, IVTControls.enuTextureID.enuTextureRTStatus)
    End Sub

    ''' <summary>
    ''' Per-panel record. The fTU/fTV texture coordinates are used only when bImage is set, and
    ''' fWidth is either set by the caller or overwritten during layout.
    ''' </summary>
    Private Structure tPanel
        Dim lBackColor As Integer
        Dim sText As String
        Dim sToolTip As String
        Dim nAlignment As IVTControls.enuAlignment
        Dim bTime As Boolean
        Dim bImage As Boolean
        Dim fWidth As Single
        Dim fMinWidth As Single
        Dim bSizeForContent As Boolean
        Dim fTU1 As Single
        Dim fTV1 As Single
        Dim fTU2 As Single
        Dim fTV2 As Single
    End Structure

    Event Click()

    ''' <summary>
    ''' matPanels is sized only by the NumPanels setter, so its length stays equal to mnNumPanels.
    ''' </summary>
    Private matPanels() As tPanel
    Private mnNumPanels As Integer

    Private mnSpringPanel As Integer ' The panel to be resized to fill the statusbar
    ''' <summary>
    ''' Holds the index recorded by the last MouseUp. If a release hits no panel, it keeps its
    ''' previous value, which starts at 0.
    ''' </summary>
    Private mnClickedPanel As Integer

    ''' <summary>
    ''' Last draw origin, which Draw compares against to mark the control dirty when it moves.
    ''' </summary>
    Private x As Single
    Private y As Single

    ''' <summary>
    ''' The catch block runs only when FilterNativeException returns True, and then logs native
    ''' details; other exceptions propagate. The same pattern wraps every getter below.
    ''' </summary>
    Public ReadOnly Property VTControls() As IVTControls
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                VTControls = Me
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public ReadOnly Property VTGraph() As IOTGraph
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                VTGraph = Me
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Property NumPanels() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                NumPanels = mnNumPanels
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal Value As Integer)

            ' Runs outside any Try. A value of 0 yields an empty array, while existing panels keep
            ' their other fields through Preserve.
            mnNumPanels = Value

            ReDim Preserve matPanels(mnNumPanels - 1)

            Dim nPanel As Integer
            ' Every panel, including ones that already existed, has its back color reset to the
            ' control's mlBackColor.
            For nPanel = 0 To mnNumPanels - 1
                matPanels(nPanel).lBackColor = mlBackColor
            Next nPanel

        End Set
    End Property

    Public Property SpringPanel() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                SpringPanel = mnSpringPanel
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal nSpringPanel As Integer)

            ' Not range-checked here. CalculatePanelWidths ignores an index outside 0 to
            ' NumPanels-1, which also turns off spring sizing. The default of 0 makes panel 0
            ' spring.
            mnSpringPanel = nSpringPanel

        End Set

    End Property

    ''' <summary>
    ''' Like the other panel properties, nPanel must be below NumPanels. The setters have no Try, so
    ''' a bad index throws to the caller.
    ''' </summary>
    Public Property PanelBackColor(ByVal nPanel As Short) As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelBackColor = matPanels(nPanel).lBackColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal lBackColor As Integer)

            matPanels(nPanel).lBackColor = lBackColor

        End Set
    End Property


    Public Property PanelText(ByVal nPanel As Short) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelText = matPanels(nPanel).sText
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sPanelText As String)

            ' Marks the control dirty only when the text really changes. StrComp here compares
            ' case-sensitively, so a change of case counts as a change.
            If StrComp(matPanels(nPanel).sText, sPanelText) <> 0 Then
                matPanels(nPanel).sText = sPanelText
                mbDirty = True
            End If

        End Set
    End Property

    Public Property PanelToolTip(ByVal nPanel As Short) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelToolTip = matPanels(nPanel).sToolTip
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sPanelToolTip As String)

            ' Does not set mbDirty, because tooltips are read only when MouseMove shows them.
            matPanels(nPanel).sToolTip = sPanelToolTip

        End Set

    End Property

    Public Property PanelWidth(ByVal nPanel As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelWidth = matPanels(nPanel).fWidth
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fPanelWidth As Single)

            ' Kept as-is only for a non-spring panel without size-for-content. Otherwise the next
            ' layout pass overwrites it, as does the equal-width fallback.
            matPanels(nPanel).fWidth = fPanelWidth

        End Set
    End Property


    Public Property PanelMinimumWidth(ByVal nPanel As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelMinimumWidth = matPanels(nPanel).fMinWidth
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fPanelMinimumWidth As Single)

            ' Applied only to panels with bSizeForContent set.
            matPanels(nPanel).fMinWidth = fPanelMinimumWidth

        End Set
    End Property


    Public Property PanelAlignment(ByVal nPanel As Short) As IVTControls.enuAlignment
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelAlignment = matPanels(nPanel).nAlignment
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal nPanelAlignment As IVTControls.enuAlignment)

            matPanels(nPanel).nAlignment = nPanelAlignment

        End Set
    End Property


    Public Property PanelSizeForContent(ByVal nPanel As Short) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelSizeForContent = matPanels(nPanel).bSizeForContent
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal bPanelSizeForContent As Boolean)

            matPanels(nPanel).bSizeForContent = bPanelSizeForContent

        End Set
    End Property


    Public Property PanelTime(ByVal nPanel As Short) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                PanelTime = matPanels(nPanel).bTime
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal bPanelTime As Boolean)

            ' When set, the panel's text is replaced by the current short time on every layout
            ' pass.
            matPanels(nPanel).bTime = bPanelTime

        End Set
    End Property


    Public Sub PanelSetTextureCoordinates(ByVal nPanel As Short, ByVal fTU1 As Single, ByVal fTV1 As Single, ByVal fTU2 As Single, ByVal fTV2 As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Nothing in this class clears bImage again, so a panel keeps drawing its texture once
            ' coordinates are given.
            With matPanels(nPanel)
                .bImage = True
                .fTU1 = fTU1
                .fTV1 = fTV1
                .fTU2 = fTU2
                .fTV2 = fTV2
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    ''' <summary>
    ''' Starts from the control width, subtracts every non-spring panel, and gives the remainder to
    ''' the spring panel. Example: width 400 with spring 1, panel 0 fixed at 100, and panel 2
    ''' content-sized with a text width of 50 (56, raised to a minimum of 80) leaves 400-100-80 =
    ''' 220 for panel 1.
    ''' </summary>
    Private Sub CalculatePanelWidths()
        Dim fWidth As Single
        Dim nPanel As Integer

        fWidth = mfWidth

        For nPanel = 0 To mnNumPanels - 1

            With matPanels(nPanel)

                ' The time text is refreshed before measuring, so content sizing fits the current
                ' string.
                If .bTime Then .sText = Format(Now, "Short Time")

                If nPanel <> mnSpringPanel Then
                    If .bSizeForContent Then
                        ' The extra 6 matches the 3-unit text inset on each side used in
                        ' DrawStatusbar.
                        .fWidth = moPicture.TextWidth(.sText) + 6
                        If .fWidth < .fMinWidth Then .fWidth = .fMinWidth
                    End If
                    fWidth = fWidth - .fWidth
                End If

            End With

        Next nPanel

        ' Once a valid spring panel takes the remainder, fWidth becomes 0, so the fallback below
        ' never runs. If fixed panels total 450 on a width of 400, the spring panel gets -50.
        If mnSpringPanel >= 0 AndAlso mnSpringPanel < mnNumPanels Then
            matPanels(mnSpringPanel).fWidth = fWidth
            fWidth = 0
        End If

        ' give up and set equal sizes
        If fWidth < 0 Then
            ' Reached only without a valid spring panel and when panels overflow. Without a spring
            ' panel, leftover width simply stays empty.
            For nPanel = 0 To mnNumPanels - 1
                matPanels(nPanel).fWidth = mfWidth / mnNumPanels
            Next nPanel
        End If
    End Sub


    ''' <summary>
    ''' fX and fY arrive as the parent origin, and the control's own offset is added. Panels are
    ''' then placed left to right, each starting where the previous one ended.
    ''' </summary>
    Private Sub DrawStatusbar(ByVal fX As Single, ByVal fY As Single)

        Dim eAlign As ZenveLor.enuTextFormat
        Dim nPanel As Integer

        fX = fX + mfX
        fY = fY + mfY

        ' cleanup any 3D affects:
        moPicture.Line(enuLineFlags.BF, fX, fY, fX + mfWidth, fY + mfHeight, mlBackColor)

        For nPanel = 0 To mnNumPanels - 1
            With matPanels(nPanel)
                ' draw header
                moPicture.Line(enuLineFlags.BF, fX, fY, fX + .fWidth, fY + mfHeight, .lBackColor)
                ' Draws the outline over the fill just drawn, in a fixed color rather than the
                ' panel color.
                moPicture.Line(enuLineFlags.B, fX, fY, fX + .fWidth, fY + mfHeight, &HFF000000)
                ' The texture is inset 1 unit horizontally and 3 from the top, and is tinted with
                ' the panel's back color.
                If .bImage Then moPicture.Texture(mlTexture, .lBackColor, .fTU1, .fTV1, .fTU2, .fTV2, 0, 0, fX + 1, fY + 3, .fWidth - 2, mfHeight - 3)
                ' Whitespace-only text is skipped entirely.
                If Len(Trim$(.sText)) > 0 Then
                    ' eAlign is declared outside the loop, so an alignment matching no Case reuses
                    ' the previous panel's format, or 0 for the first panel.
                    Select Case .nAlignment
                        ' Only centred text is also centred vertically, while the other alignments
                        ' keep the default vertical placement.
                        Case IVTControls.enuAlignment.vbCenter : eAlign = enuTextFormat.enuTextFormatHCenter Or enuTextFormat.enuTextFormatVCenter Or enuTextFormat.enuTextFormatNoPrefix Or enuTextFormat.enuTextFormatWordEllipsis
                        Case IVTControls.enuAlignment.vbRightJustify : eAlign = enuTextFormat.enuTextFormatRight Or enuTextFormat.enuTextFormatNoPrefix Or enuTextFormat.enuTextFormatWordEllipsis
                        Case IVTControls.enuAlignment.vbLeftJustify : eAlign = enuTextFormat.enuTextFormatLeft Or enuTextFormat.enuTextFormatNoPrefix Or enuTextFormat.enuTextFormatWordEllipsis
                    End Select
                    moPicture.Text(.sText, fX + 3, fY + 2, .fWidth - 6, mfHeight - 4, mlForeColor, moFont, eAlign)
                End If
                fX = fX + .fWidth
            End With
        Next nPanel

        ' Cleared after each full repaint. Property setters and mouse handlers set the flag again
        ' on changes.
        mbDirty = False

    End Sub


    ''' <summary>
    ''' Click carries no arguments, so handlers call this to learn which panel was released on.
    ''' </summary>
    Public Function GetClickedPanel() As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            GetClickedPanel = mnClickedPanel
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Layout and painting run on every visible call, not just when dirty, which keeps time panels
    ''' current. Only a changed origin sets mbDirty here.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        If Not (mbVisible) Then Exit Sub
        If fX <> x Or fY <> y Then mbDirty = True
        x = fX
        y = fY
        CalculatePanelWidths()
        DrawStatusbar(fX, fY)
    End Sub

    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        moPicture = oPicture
        ' Loads the shared texture that image panels sample through their fTU/fTV coordinates.
        mlTexture = moPicture.LoadTexture(gsTexturePath, 256, -65281)
    End Sub

    Friend Overrides Sub Terminate()
        ' After this, Initialize must run again before Draw, since drawing dereferences moPicture.
        moPicture = Nothing
        mlTexture = 0
    End Sub

    Friend Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, _
                                        ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

        ' Bounds are inclusive on both edges. It returns True only for a press inside while
        ' enabled and visible, otherwise the default False.
        If fX >= (mfX + fOriX) And fX <= (mfX + fOriX + mfWidth) Then
            If fY >= (mfY + fOriY) And fY <= mfY + fOriY + mfHeight Then
                If mbEnabled And mbVisible Then
                    mbClicked = True
                    mbDirty = True
                    mbMouseOver = False
                    mbTooltip = False
                    ' Resetting the timer restarts the 3-second tooltip delay after a press.
                    mdTooltipTime = Now()
                    moClient.HideToolTip(Me)
                    MouseDown = True
                End If
            End If
        End If

    End Function

    Friend Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, _
                                        ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean
        Dim fThisPanelStart As Single
        Dim nPanel As Integer

        ' The hit test is the same inclusive rectangle as MouseDown, but the enabled and visible
        ' checks are folded in, so a disabled bar behaves like the mouse is outside it.
        If mbEnabled And mbVisible And (fX >= (mfX + fOriX) And fX <= (mfX + fOriX + mfWidth)) And (fY >= (mfY + fOriY) And fY <= mfY + fOriY + mfHeight) Then
            If Not (mbMouseOver) Then
                mbMouseOver = True
                mbDirty = True
            End If
            MouseMove = True

            ' Tooltips
            fThisPanelStart = mfX + fOriX
            For nPanel = 0 To mnNumPanels - 1
                ' Edges are inclusive, so an x exactly on a boundary matches both neighbours, and
                ' the right-hand panel's tooltip is shown last.
                If (fX >= (fThisPanelStart) And fX <= (fThisPanelStart + matPanels(nPanel).fWidth)) Then
                    ' The first tooltip needs no button held and at least 3 seconds since
                    ' mdTooltipTime. After that, the tooltip follows the cursor from panel to
                    ' panel without another delay.
                    If nButton = enuMouseButtons.enuNoButton And Not (mbTooltip) And Now().Subtract(mdTooltipTime).TotalSeconds >= 3 Then
                        mbTooltip = True
                        moClient.ShowToolTip(matPanels(nPanel).sToolTip, fX, fY)
                    ElseIf mbTooltip Then
                        moClient.ShowToolTip(matPanels(nPanel).sToolTip, fX, fY)
                    End If
                End If
                fThisPanelStart = fThisPanelStart + matPanels(nPanel).fWidth
            Next nPanel
        Else
            ' Leaving the bar hides the tooltip and restarts the timer, so the next hover waits
            ' the full 3 seconds again.
            If mbMouseOver Then
                mbTooltip = False
                mdTooltipTime = Now()
                moClient.HideToolTip(Me)

                mbMouseOver = False
                mbDirty = True
            End If
        End If
    End Function

    Friend Overrides Function MouseUp(ByVal nButton As enuMouseButtons, ByVal nShift As enuKeyMasks, _
                                      ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

        Dim fThisPanelStart As Single
        Dim nPanel As Integer

        ' Needs mbClicked from an earlier MouseDown on this control. A release outside the bounds
        ' leaves mbClicked set.
        If mbClicked And mbEnabled And mbVisible Then
            If fX >= (mfX + fOriX) And fX <= (mfX + fOriX + mfWidth) Then
                If fY >= (mfY + fOriY) And fY <= mfY + fOriY + mfHeight Then
                    mbTooltip = False
                    mdTooltipTime = Now()
                    moClient.HideToolTip(Me)
                    fThisPanelStart = mfX + fOriX
                    For nPanel = 0 To mnNumPanels - 1
                        ' The first matching panel wins, so a release exactly on a boundary goes
                        ' to the left panel, unlike the tooltip lookup.
                        If fX >= fThisPanelStart And fX <= fThisPanelStart + matPanels(nPanel).fWidth Then
                            mnClickedPanel = nPanel
                            Exit For
                        End If
                        fThisPanelStart = fThisPanelStart + matPanels(nPanel).fWidth
                    Next nPanel
                    mbClicked = False
                    mbDirty = True

                    ' Raised even when no panel matched, in which case GetClickedPanel still
                    ' reports the earlier index.
                    RaiseEvent Click()

                    MouseUp = True
                End If
            End If
        End If
    End Function

End Class
