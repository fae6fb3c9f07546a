Option Strict Off
Option Explicit On

''' <summary>
''' The presses that start a slider drag, and a press elsewhere on the control, which brings the
''' nearer slider to the pressed height.
''' </summary>
Partial Public Class ctlRangeFinder

    ''' <summary>The area the sliders and the range bar are painted in: the whole control.</summary>
    Private ReadOnly Property RefreshRectangle() As Rectangle
        Get
            If mrecRefreshRectangle.IsEmpty Then Return ClientRectangle
            Return mrecRefreshRectangle
        End Get
    End Property

    Private Sub LowerSliderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        mptLowerStartPoint = e.Location
        mbLowerSliderMoved = False
        mbMoveLowerSlider = True
    End Sub

    Private Sub UpperSliderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        mptUpperStartPoint = e.Location
        mbUpperSliderMoved = False
        mbMoveUpperSlider = True
    End Sub

    Private Sub ControlMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return
        ' The press in the control's own coordinates, whichever label or line took it.
        Dim nY As Integer = PointToClient(CType(sender, Control).PointToScreen(e.Location)).Y
        Dim nUpperEdge As Integer = picUpperSlider.Top + picUpperSlider.Height
        Dim nLowerEdge As Integer = picLowerSlider.Top

        If picUpperSlider.Visible AndAlso (Not picLowerSlider.Visible OrElse Math.Abs(nY - nUpperEdge) <= Math.Abs(nY - nLowerEdge)) Then
            MoveUpperSlider(nY - nUpperEdge, True)
            RaiseEvent UpperValueChanged(Me, ValueUpperSlider)
        ElseIf picLowerSlider.Visible Then
            MoveLowerSlider(nY - nLowerEdge, True)
            RaiseEvent LowerValueChanged(Me, ValueLowerSlider)
        Else
            Return
        End If
        RaiseEvent RangeUpdated(Me, New EventArgs())
    End Sub

End Class
