' Shared helpers for window and form handling: bringing a window to the foreground and setting a
' window's owner through user32 calls, showing a message box above other applications, measuring
' drawn text width in pixels, and making one color of a button's or radio button's background
' image transparent. The methods keep no state and do not call each other. Each wraps its work in
' the same filtered catch that logs the exception; a function that logs falls through and returns
' its type's default value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor.modOTError

Public Class CFormUtils
    ''' <summary>
    ''' Index -8 passed to SetWindowLong replaces the window's owner (GWL_HWNDPARENT), not its child
    ''' parent.
    ''' </summary>
    Private Const GWW_HWNDPARENT As Integer = (-8)

    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" _
       (ByVal hwnd As Integer, ByVal nIndex As Integer, _
        ByVal dwNewLong As Integer) As Integer

    Private Declare Function SetForegroundWindow Lib "user32" ( _
        ByVal hwnd As IntPtr) As Long

    Public Shared Sub BringToFront(ByVal nHandle As IntPtr)
        Dim sStack As String = String.Empty

        Try
            ' Asks Windows to activate the window and move it to the foreground.
            SetForegroundWindow(nHandle)
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Shared Function SetParentWindow(ByVal nParentHandle As Integer, ByVal nChildHandle As Integer) As Integer
        Dim sStack As String = String.Empty

        Try
            ' Returns the previous owner handle as SetWindowLong reports it; if an exception is
            ' caught and logged, the function returns 0.
            Return SetWindowLong(nChildHandle, GWW_HWNDPARENT, nParentHandle)
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    Public Shared Function TopMostMessageBox(ByVal sMessage As String, ByVal sTitle As String, ByVal nButtons As System.Windows.Forms.MessageBoxButtons) As System.Windows.Forms.DialogResult
        Dim sStack As String = String.Empty

        Try
            ' A tiny form kept out of the taskbar serves as the message box's owner; making it
            ' TopMost lets the owned box appear above windows of other applications.
            Dim MyMsgForm As New Form
            Dim myRectangle As New Rectangle()
            Dim nResult As DialogResult

            myRectangle = System.Windows.Forms.SystemInformation.VirtualScreen
            MyMsgForm.Size = New Size(1, 1)
            MyMsgForm.StartPosition = FormStartPosition.Manual
            ' Places the 1x1 form from the virtual screen's bottom and right edges plus 10 pixels,
            ' a rectangle that spans all monitors.
            MyMsgForm.Location = New System.Drawing.Point(myRectangle.Bottom + 10, myRectangle.Right + 10)
            MyMsgForm.ShowInTaskbar = False
            ' The owner is shown first, then focused, brought forward and made topmost.
            MyMsgForm.Show()
            MyMsgForm.Focus()
            MyMsgForm.BringToFront()
            MyMsgForm.TopMost = True

            ' Blocks until the user closes the box; the owner form is disposed only afterwards,
            ' and on a logged exception the result is DialogResult.None.
            nResult = MessageBox.Show(MyMsgForm, sMessage, sTitle, nButtons)
            MyMsgForm.Dispose()


            Return nResult
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    'returns an integer containing the width of the string sText as drawn by the
    'graphics object oGraphics in the font oFont
    Public Shared Function StringWidth(ByVal oGraphics As Graphics, ByVal oFont As Font, ByVal sText As String) As Integer
        Dim sStack As String = String.Empty

        Try
            Dim oBitmap As Bitmap, oBitmapSize As SizeF, oBitmapGraphics As Graphics, nWidth As Integer
            ' A 32x1 bitmap at the graphics object's resolution acts as a probe: one pixel row and
            ' 32 columns to scan.
            oBitmap = New Bitmap(32, 1, oGraphics)
            ' MeasureString's width includes padding, so it is only a starting estimate that the
            ' scan below trims.
            oBitmapSize = oGraphics.MeasureString(sText, oFont)
            oBitmapGraphics = Graphics.FromImage(oBitmap)
            nWidth = Math.Truncate(oBitmapSize.Width)
            If Not (oBitmapGraphics Is Nothing) Then
                'Clear the bitmap
                oBitmapGraphics.Clear(Color.White)
                'Write the actual string on the bitmap, Display last character placed as
                'the only marker to the right of the last pixel of text told, then
                'Display character to the right so we don't get a false reading on first
                'character pixel.  (Note it is case sensitive so font should be family that
                'is not)
                oBitmapGraphics.DrawString(sText & "|", oFont, Brushes.Black, 32 - nWidth, (-oFont.Height) / 2)
                Dim n As Integer
                ' Scans from the rightmost column leftward, subtracting one per column up to and
                ' including the first non-white pixel. Example: a measured width of 50 with the
                ' first dark pixel at column 28 gives 50 - 4 = 46; if no dark pixel is found, the
                ' result is the measured width minus 32.
                For n = 31 To 0 Step -1
                    nWidth = nWidth - 1
                    ' Only the red channel is tested; any value below 255 counts as ink on the
                    ' white background.
                    If oBitmap.GetPixel(n, 0).R <> 255 Then
                        Exit For
                    End If
                Next
            End If

            'release memory
            oBitmap.Dispose()
            oBitmapGraphics.Dispose()
            Return nWidth
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    Public Shared Sub MakeTransparent(ByVal oButton As Button, ByVal oTransparency As Color)
        Dim sStack As String = String.Empty

        Try
            Dim oBitmap As Bitmap
            ' Works on a copy of the background image, so the button must already have one; the
            ' copy, with the chosen color made transparent, then replaces the original.
            oBitmap = New Bitmap(oButton.BackgroundImage)
            oBitmap.MakeTransparent(oTransparency)
            oButton.BackgroundImage = oBitmap
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the Button overload, for a RadioButton's background image.
    ''' </summary>
    Public Shared Sub MakeTransparent(ByVal oRadio As RadioButton, ByVal oTransparency As Color)
        Dim sStack As String = String.Empty

        Try
            Dim oBitmap As Bitmap
            oBitmap = New Bitmap(oRadio.BackgroundImage)
            oBitmap.MakeTransparent(oTransparency)
            oRadio.BackgroundImage = oBitmap
        Catch exc As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sStack)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

End Class
