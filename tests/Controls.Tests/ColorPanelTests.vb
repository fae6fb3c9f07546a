Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

Public Class ColorPanelTests

    ''' <summary>A ColorPanel as a form holds it, clicked where the user clicks.</summary>
    Private Class ClickablePanel
        Inherits NSControls.ColorPanel
        Public Sub ClickAt(ByVal x As Integer, ByVal y As Integer)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub
    End Class

    Private Shared Function NewPanel(ByVal aoColors As Color(), ByVal nTop As Integer) As ClickablePanel
        ' Set up as frmEasySetupChooseColor's designer sets its seven panels.
        Dim oPanel As New ClickablePanel
        oPanel.Color = aoColors(0)
        oPanel.ColorSet = NSControls.ColorSet.Basic
        oPanel.ColorSortOrder = NSControls.ColorSortOrder.ByColor
        oPanel.ColorWellSize = New Size(30, 20)
        oPanel.CustomColors = aoColors
        oPanel.Location = New Point(12, nTop)
        oPanel.Size = New Size(184, 24)
        Return oPanel
    End Function

    ''' <summary>
    ''' A click on a well picks its colour: ColorChanged carries it, and the form's handler clearing
    ''' the other panels (Color = Nothing) raises nothing more. The wells show the custom colours.
    ''' </summary>
    <Fact>
    Public Sub ClickOnAWellRaisesColorChangedWithItsColor()
        Dim oRed As ClickablePanel = NewPanel({Color.Maroon, Color.Red, Color.FromArgb(255, 128, 128)}, 12)
        Dim oBlue As ClickablePanel = NewPanel({Color.Navy, Color.Blue, Color.FromArgb(128, 128, 255)}, 42)
        Dim aoPicked As New List(Of Color)
        Dim oHandler As NSControls.ColorChangedEventHandler =
            Sub(sender As Object, e As NSControls.ColorChangedEventArgs)
                aoPicked.Add(e.Color)
                For Each oPanel As ClickablePanel In {oRed, oBlue}
                    If oPanel IsNot sender Then oPanel.Color = Nothing
                Next
            End Sub
        AddHandler oRed.ColorChanged, oHandler
        AddHandler oBlue.ColorChanged, oHandler

        Using oForm As New Form
            oForm.ClientSize = New Size(208, 80)
            oForm.Controls.AddRange({oRed, oBlue})
            oForm.Show()
            Application.DoEvents()

            ' Three 30-wide wells centred in 184 span x 47..137.
            oBlue.ClickAt(92, 12)

            Assert.Equal({Color.Blue}, aoPicked.ToArray())
            Assert.Equal(Color.Blue, oBlue.Color)
            Assert.True(oRed.Color.IsEmpty)
            Using oBitmap As New Bitmap(184, 24)
                oBlue.DrawToBitmap(oBitmap, New Rectangle(0, 0, 184, 24))
                Assert.Equal(Color.FromArgb(128, 128, 255).ToArgb(), oBitmap.GetPixel(122, 12).ToArgb())
            End Using
        End Using
    End Sub

End Class
