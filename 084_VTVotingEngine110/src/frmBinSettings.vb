' Lets the user edit one set of binning settings. The caller loads a TypeBinSettings with
' Initialize and shows the form. OK closes the form with DialogResult.OK only after ValidateUI
' passes. The caller then reads the edited values back with GetValues. GetValues converts text
' with CInt and CSng without checking it, so it relies on that validation having run first.
Imports ZenveLor
Imports VelnoMex.modAIConstants
Imports VelnoMex.modAITypes

Friend Class frmBinSettings
    Inherits ZenveLor.frmBase

    Private moTradeScope As CTradeScope

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.Icon = New Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

    Protected Overrides Sub InitializeNSComponents()
        'No NonStandard Components
    End Sub

    Protected Overrides Sub TranslateForm()
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
    End Sub

    ''' <summary>
    ''' An invalid form returns early without closing, so the user can correct the entry.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeErrorInfo As String = String.Empty

        Try
            'Test for input values
            If ValidateUI() = False Then
                Exit Sub
            End If

            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' DialogResult is not set to OK here, so the caller treats the dialog as cancelled.
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, True)
        End Try
    End Sub

    Public Sub Initialize(ByVal tBinSettings As TypeBinSettings, ByVal bOutput As Boolean)
        ' There is no Case Else, so an unrecognised method leaves the option buttons as they were
        ' designed.
        Select Case tBinSettings.nBinningMethod
            Case modAITypes.enuBinningMethod.enuEqualSamples
                optEqualSamples.Checked = True
            Case modAITypes.enuBinningMethod.enuEqualSize
                optEqualSize.Checked = True
            Case modAITypes.enuBinningMethod.enuCustomBoundaries
                optCustomBoundaries.Checked = True
        End Select
        txtNumBinsSamples.Text = tBinSettings.nNumBinsSamples.ToString
        txtMin.Text = tBinSettings.fMinBin.ToString
        txtMax.Text = tBinSettings.fMaxBin.ToString
        txtNumBinsSize.Text = tBinSettings.nNumBinsSize.ToString
        txtCustomBoundaries.Text = tBinSettings.sCustomBoundaries

        ' In output mode both count labels read "No of Segments", and the title changes to match.
        If bOutput = True Then
            Me.Text = TL("Segmentation")
            lblNoOfBins.Text = TL("No of Segments")
            lblSegments.Text = TL("No of Segments")
        End If
    End Sub

    Public Sub GetValues(ByRef tBinSettings As TypeBinSettings)
        ' Select Case True takes the first checked option. If none is checked, the ByRef structure
        ' keeps its existing nBinningMethod.
        Select Case True
            Case optEqualSamples.Checked
                tBinSettings.nBinningMethod = modAITypes.enuBinningMethod.enuEqualSamples
            Case optEqualSize.Checked
                tBinSettings.nBinningMethod = modAITypes.enuBinningMethod.enuEqualSize
            Case optCustomBoundaries.Checked
                tBinSettings.nBinningMethod = modAITypes.enuBinningMethod.enuCustomBoundaries
        End Select

        ' CInt rounds rather than truncates. For example "2.5" becomes 2 and "3.5" becomes 4.
        tBinSettings.nNumBinsSamples = CInt(txtNumBinsSamples.Text)
        tBinSettings.fMinBin = CSng(txtMin.Text)
        tBinSettings.fMaxBin = CSng(txtMax.Text)
        tBinSettings.nNumBinsSize = CInt(txtNumBinsSize.Text)
        tBinSettings.sCustomBoundaries = txtCustomBoundaries.Text

    End Sub

    Private Function ValidateUI() As Boolean
        'True means the UI is valid
        'False means the UI is NOT valid

        If IsNumeric(txtNumBinsSamples.Text) = True Then
            ' Both counts must round to 2 through 100, whichever method is selected. For example
            ' "100.4" passes as 100, while "100.6" rounds to 101 and fails.
            If CInt(txtNumBinsSamples.Text) <= 1 OrElse CInt(txtNumBinsSamples.Text) > 100 Then GoTo BinsErr
        Else
            GoTo BinsErr
        End If

        If IsNumeric(txtNumBinsSize.Text) = True Then
            If CInt(txtNumBinsSize.Text) <= 1 OrElse CInt(txtNumBinsSize.Text) > 100 Then GoTo BinsErr
        Else
            GoTo BinsErr
        End If

        If IsNumeric(txtMin.Text) = False Then
            MsgBox(TL("Minimum Bin must be a numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid Min Bin"))
            Return False
        End If

        If IsNumeric(txtMax.Text) = False Then
            MsgBox(TL("Maximum Bin must be a numeric value!"), MsgBoxStyle.Exclamation, TL("Invalid Max Bin"))
            Return False
        End If

        ' Equal values are rejected, so Max must be strictly greater than Min.
        If CSng(txtMax.Text) <= CSng(txtMin.Text) Then
            MsgBox(TL("Maximum Bin value must be greater than Minimum Bin value!"), MsgBoxStyle.Exclamation, TL("Invalid Min/Max Bins"))
            Return False
        End If

        ' Split always returns at least one element. An empty box gives one empty string, which
        ' IsNumeric rejects, so some boundary text is required for every method.
        Dim sValues() As String = txtCustomBoundaries.Text.Split(",".ToCharArray)
        Dim fLast As Single
        If sValues.Length > 0 Then
            Dim i As Integer
            For i = 0 To sValues.Length - 1
                If IsNumeric(sValues(i)) = False Then
                    MsgBox(TL("Custom Boundaries must be numeric!"), MsgBoxStyle.Exclamation, TL("Invalid Custom Boundary"))
                    Return False
                Else
                    ' fLast holds the previous value, so the boundaries must strictly increase.
                    ' For example "1,5,5" fails at the third entry, and "1,5,3" fails too.
                    If i > 0 AndAlso (CSng(sValues(i)) <= fLast) Then
                        MsgBox(TL("Custom Boundaries must be expressed in ascending numerical order!"), MsgBoxStyle.Exclamation, TL("Invalid Custom Boundaries"))
                        Return False
                    End If
                    fLast = CSng(sValues(i))
                End If
            Next i
        End If

        Return True

' Both count checks jump here, so they share a single message.
BinsErr:
        MsgBox(TL("Number of Bins must be a numeric value between 2 and 100!"), MsgBoxStyle.Exclamation, TL("Invalid Bins"))
        Return False
    End Function

End Class
