' Shows a fixed-layout assistant window that reports what a genetic-algorithm solver finds in its
' knowledge bases for a given path and name. SetupInfo asks the solver for its info, parameter and
' message text and puts it into the information label. AdjustLabelHeight word-wraps a label's text
' against a given width, counting the lines it would need, and sizes the label to that count.
' Captions are set through TL on translation, and the OK button closes the window, logging any
' failure.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class frmBlockGASignalsAssistant
    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Walks the caption word by word, keeping the current line in sBuffer, and counts lines in
    ''' iNewLine, which starts at one for the first line.
    ''' </summary>
    Private Sub AdjustLabelHeight(ByVal fAreaWidth As Single, ByVal oLabel As Label)
        Dim oGraphicsObj As System.Drawing.Graphics = CreateGraphics
        Dim oSizeInfo As SizeF
        Dim sCaption As String = oLabel.Text
        Dim sBuffer As String = ""
        Dim sSpaceBuff As String = ""
        Dim sCR As String = ""
        Dim iNewLine As Integer = 1
        Dim iSpacePos As Integer = 0
        Dim iCRPos As Integer = 0
        Dim i As Integer
        Dim sNewCaption() As String = New String(0) {}

        ' Empty text gets a zero height, and the graphics object is released before the early
        ' exit.
        If Len(oLabel.Text) = 0 Then
            oLabel.Height = 0
            oGraphicsObj.Dispose()
            Exit Sub
        End If

        ' The height of one sample line in the label's font is the unit for the final height.
        oSizeInfo = oGraphicsObj.MeasureString("TEST STRING", oLabel.Font)

        Do Until sCaption = ""
            sSpaceBuff = ""
            iSpacePos = InStr(sCaption, " ")
            iCRPos = InStr(sCaption, vbCrLf)

            ' A space that comes before any CRLF (or with no CRLF left) ends a word, and the space
            ' stays attached to it.
            If iSpacePos <> 0 And (iSpacePos < iCRPos Or iCRPos = 0) Then
                sSpaceBuff = Mid(sCaption, 1, iSpacePos)
                sCaption = Mid(sCaption, iSpacePos + 1)
            Else
                ' A hard break always starts a new line, and adds one more if the line before it
                ' would be wider than the area.
                If iCRPos <> 0 And (iCRPos < iSpacePos Or iSpacePos = 0) Then
                    iNewLine = iNewLine + 1
                    ReDim Preserve sNewCaption(sNewCaption.GetLength(0))
                    sNewCaption(sNewCaption.GetLength(0) - 1) = sBuffer

                    If oGraphicsObj.MeasureString(sBuffer & Mid(sCaption, 1, iCRPos - 1), oLabel.Font).Width > fAreaWidth Then
                        iNewLine = iNewLine + 1
                    End If

                    sBuffer = ""
                    sSpaceBuff = ""
                    ' Skips both characters of the CRLF pair.
                    sCaption = Mid(sCaption, iCRPos + 2)
                Else
                    ' With no space or break left, the rest of the caption is the last word.
                    sSpaceBuff = sCaption
                    sCaption = ""
                End If
            End If

            ' RTrim keeps a trailing space from counting against the width.
            If oGraphicsObj.MeasureString(RTrim(sBuffer & sSpaceBuff), oLabel.Font).Width <= fAreaWidth Then
                'Current measured string fits on current line
                'Add next word to current string
                sBuffer = sBuffer & sSpaceBuff
            Else
                If oGraphicsObj.MeasureString(RTrim(sSpaceBuff), oLabel.Font).Width > fAreaWidth Then
                    'The word alone is wider than the line. Put each letter in the buffer until new line is required.
                    sCR = ""

                    ' Adds one character at a time, and when the piece overflows, ends the line
                    ' before that character and restarts from it.
                    For i = 0 To sSpaceBuff.Length - 1
                        sCR = sCR & sSpaceBuff.Chars(i)

                        If oGraphicsObj.MeasureString(RTrim(sCR), oLabel.Font).Width > fAreaWidth Then
                            ReDim Preserve sNewCaption(sNewCaption.GetLength(0))
                            sNewCaption(sNewCaption.GetLength(0) - 1) = Mid$(sCR, 1, Len(sCR) - 1)
                            iNewLine = iNewLine + 1
                            sCR = sSpaceBuff.Chars(i)
                        End If
                    Next

                    ' The part of the long word that fits becomes the start of the next line.
                    sBuffer = sCR
                Else
                    'Current measured string is too long
                    'Writing the current string to the buffer and add the next word to a new line.
                    ReDim Preserve sNewCaption(sNewCaption.GetLength(0))
                    sNewCaption(sNewCaption.GetLength(0) - 1) = sBuffer
                    iNewLine = iNewLine + 1
                    sBuffer = sSpaceBuff
                End If
            End If
        Loop

        ' For example, three counted lines with a 13-pixel sample height give a height of 39.
        oLabel.Height = iNewLine * oSizeInfo.Height
        oGraphicsObj.Dispose()
    End Sub
    Private Sub SetupInfo(ByVal sPath As String, ByVal sUniqueID As String)
        Dim bKBIDs As Boolean
        Dim bKBPossibleOutcomes As Boolean
        Dim bKBParams As Boolean
        Dim oExpert As New VTGeneticAlgorithmSolver110.CGeneticAlgorithm
        Dim sMsg As String
        Dim sInfo As String = ""
        Dim sParams As String = ""
        sMsg = ""

        oExpert.Path = sPath
        oExpert.Name = sUniqueID
        ' After the call only the info, parameter and message strings are read. When the info and
        ' parameter text are both empty, the not-run text is shown instead.
        oExpert.CheckKBs(Nothing, bKBIDs, bKBPossibleOutcomes, bKBParams, sInfo, sParams, sMsg)

        If (sInfo.Length = 0) And (sParams.Length = 0) Then
            lblInformation.Text = TL("The Genetic Algorithm was not run yet.")
        Else
            lblInformation.Text = sInfo & vbCrLf & vbCrLf & sParams & vbCrLf & sMsg
        End If
    End Sub
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Assistant for Genetic Algorithm")
        lblTitle.Text = TL("Genetic Algorithm")
        Me.cmdOK.Text = TL("&OK")
    End Sub
    Private Sub cmdOK_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sCurrentErrorState As String = String.Empty

        Try
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sCurrentErrorState)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCurrentErrorState, True)
        End Try
    End Sub
End Class
