Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

''' <summary>
''' Keeps every message ever added so the display can be rebuilt whenever a filter changes. The
''' newest message is shown at the top.
''' </summary>
Public Class frmLog
    Private Delegate Sub DelegateCloseForm()
    ''' <summary>
    ''' Guards mcolText, mcolGXisIB and mnMsg. AddMessage may be called from threads other than the
    ''' UI thread.
    ''' </summary>
    Private moColLock As New ReaderWriterLockSlim
    ''' <summary>
    ''' Keyed by arrival number 0 to mnMsg-1, with the same keys as mcolGXisIB. These lists are
    ''' never trimmed, unlike the text box.
    ''' </summary>
    Private mcolText As New SortedList(Of Integer, String)
    Private mcolGXisIB As New SortedList(Of Integer, Boolean)
    Private mnMsg As Integer

    ''' <summary>
    ''' Marshals the close onto the thread that owns the form.
    ''' </summary>
    Public Sub CloseForm()
        Dim sProcName As String = "CloseForm"
        Dim oDel As DelegateCloseForm
        Dim sNativeStackInfo As String = String.Empty

        Try
            'If you get an error trying to update this form from a delegate,
            'you are not running the thread that SetParentWindow is running
            'on when calling CloseForm or AppendText.
            If Me.InvokeRequired Then
                oDel = New DelegateCloseForm(AddressOf Me.Close)
                Me.Invoke(oDel)
            Else
                Me.Close()
            End If
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
            Exit Sub
        End Try
    End Sub

    Public Sub AddMessage(ByVal sText As String, ByVal bGXisIB As Boolean)
        Dim sNativeStackInfo As String = String.Empty

        Try
            ' track our indexes and messages.
            moColLock.EnterWriteLock()
            Try
                ' Stored even when the filters will hide it, so unticking a filter brings it back.
                mcolText.Add(mnMsg, sText)
                mcolGXisIB.Add(mnMsg, bGXisIB)
                mnMsg += 1
            Finally
                moColLock.ExitWriteLock()
            End Try

            ' then let's update the top screen.
            AppendText(txtLog, sText, bGXisIB)
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, False)
            Exit Sub
        End Try
    End Sub

    Private Delegate Sub DelegateAppendText(ByVal oTextBox As TextBox, ByVal sText As String, ByVal bGXisIB As Boolean)
    Private Sub AppendText(ByVal oTextBox As TextBox, ByVal sText As String, ByVal bGXisIB As Boolean)
        Dim oBuf As New System.Text.StringBuilder
        Dim oDel As DelegateAppendText
        Dim asTemp() As String
        Dim asTagAndValue() As String
        Dim sMsgType As String
        Dim oMsg As CMessage = Nothing

        ' If you get an error when trying to write to this textbox, it's 
        ' because you don't have a windows message processing thread running, 
        ' see earlier comments on SetParentWindow().

        ' have to use a delegate, so that the main form's thread handles the textbox's
        ' GUI window.
        If oTextBox.InvokeRequired Then
            oDel = New DelegateAppendText(AddressOf AppendText)
            Me.Invoke(oDel, New Object() {oTextBox, sText, bGXisIB})
        Else
            ' Make sure we can add to the textbox (e.g. visible)
            If oTextBox.IsHandleCreated Then

                ' don't let it get too long, or we'll run out of memory...
                If oTextBox.Text.Length > 200000 Then
                    oTextBox.Text = oTextBox.Text.Substring(0, 190000)
                End If

                'create a message object
                asTemp = sText.Split(Chr(1))
                If asTemp.Length > 6 Then
                    asTagAndValue = asTemp(6).Split("="c)
                    If asTagAndValue.Length = 2 Then
                        sMsgType = asTagAndValue(1)
                        oMsg = CMessage.GetMsgObj(sMsgType, sText, True, bGXisIB)
                    End If
                End If

                'if we want to, suppress the heartbeat
                If chkHeartBeat.Checked = False Then
                    ' Only parsed heartbeats can be hidden. An unparsed one is still shown.
                    If TypeOf oMsg Is CMessage0_Heartbeat Then Exit Sub
                End If

                'if we want to suppress the SEND messages
                If chkSend.Checked = False Then
                    If asTemp.Length > 1 Then
                        ' Direction comes from the second field and is compared without regard to
                        ' case.
                        If StrComp(asTemp(1), "SEND", CompareMethod.Text) = 0 Then Exit Sub
                    End If
                End If

                'if we want to suppress the RCVD
                If chkReceived.Checked = False Then
                    If asTemp.Length > 1 Then
                        If StrComp(asTemp(1), "RCVD", CompareMethod.Text) = 0 Then Exit Sub
                    End If
                End If

                'if we want to suppress the raw message
                If chkRaw.Checked = False Then
                    If Not oMsg Is Nothing Then
                        ' A non-Nothing oMsg means asTemp has at least seven fields, so indexes 0
                        ' and 1 exist.
                        sText = asTemp(0) & " " & asTemp(1) & ": " & oMsg.ToString
                    End If
                End If

                'insert the text at the beginning
                oBuf.Append(sText & vbCrLf)
                oBuf.Append(oTextBox.Text)
                oTextBox.Text = oBuf.ToString
                oTextBox.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles all four filters by replaying the full history. Messages are replayed oldest first
    ''' and each is prepended, so the newest ends up on top.
    ''' </summary>
    Private Sub chkRaw_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRaw.CheckedChanged, _
                                                                                                         chkHeartBeat.CheckedChanged, _
                                                                                                         chkSend.CheckedChanged, _
                                                                                                         chkReceived.CheckedChanged
        Dim I As Integer
        Dim sNativeStackInfo As String = String.Empty

        Try
            'clear the screen
            txtLog.Text = ""

            'track our indexes and messages.
            moColLock.EnterReadLock()
            Try
                For I = 0 To mnMsg - 1
                    ' Item(I) is a lookup by key, which is valid because keys run from 0 with no
                    ' gaps.
                    AppendText(txtLog, mcolText.Item(I), mcolGXisIB(I))
                Next I
            Finally
                moColLock.ExitReadLock()
            End Try
            Exit Sub

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackInfo, True)
            Exit Sub
        End Try
    End Sub
End Class
