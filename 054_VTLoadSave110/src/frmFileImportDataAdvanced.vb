' Shows a modal dialog for the advanced options of a data file import: the time zone, the number
' symbols, the field separator, the date format and the bar timestamp. The caller runs InitForm
' first, which stores the time zone manager, fills the time zone list and loads either default or
' stored settings. After the dialog closes, the caller calls GetValue. The OK and Cancel handlers
' set a shared flag, and GetValue reads that flag to decide whether to copy the control values
' back into the caller's structure.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Public Class frmFileImportDataAdvanced
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' InitCmbTimeZone reads this, so InitForm must assign it first.
    ''' </summary>
    Private moTimeZoneMgr As INSTimeZoneMgr
    ''' <summary>
    ''' This is True only after OK passes validation. Cancel, the close box and a failed OK all
    ''' leave it False.
    ''' </summary>
    Private mbSaveSettings As Boolean

#Region " Form Events "
    Private Sub InitCmbTimeZone()
        Dim ntzid As enuNSTimeZone
        Dim sDesc As String = String.Empty

        ' Each name is inserted at the index equal to its enum value. GetValue depends on this,
        ' because it casts SelectedIndex straight back to enuNSTimeZone.
        For ntzid = enuNSTimeZone.enuTZFirst To enuNSTimeZone.enuTZLast
            sDesc = moTimeZoneMgr.GetTimeZoneDisplayName(ntzid)
            ' Time zones with an empty display name get no list entry.
            If sDesc.Length > 0 Then
                cmbTimeZone.Items.Insert(ntzid, sDesc)
                ' GMT becomes the default selection until InitForm loads a stored ID.
                If ntzid = enuNSTimeZone.enuTZGMT Then cmbTimeZone.SelectedIndex = ntzid
            End If
        Next
    End Sub

    Friend Sub InitForm(ByVal oTimeZoneMgr As INSTimeZoneMgr, ByVal tSettings As modGeneral.FileImportAdvancedSettings)

        moTimeZoneMgr = oTimeZoneMgr
        InitCmbTimeZone()

        ' Every combo first gets index 0, so a new setup with no stored values still passes
        ' validation.
        Me.cmbGroupSymbol.SelectedIndex = 0 'based on first item
        Me.cmbDelimiter.SelectedIndex = 0 'based on first item
        Me.cmbBarsAt.SelectedIndex = 0 'based on first item
        Me.cmbSeparator.SelectedIndex = 0 'based on first item
        Me.cmbDateFormat.SelectedIndex = 0 'based on first item
        Me.txtFileHeader.Text = tSettings.sFileHeader
        Me.chkAutoDetectDate.Checked = tSettings.bAutoDetectDate

        ' A time zone ID of -1 or below means nothing was stored, so the defaults set above are
        ' kept. The file header and the auto-detect flag are applied in either case.
        If tSettings.nTimeZoneID > -1 Then
            '-Fill Form with stored values
            Me.cmbGroupSymbol.SelectedItem = tSettings.sGroupingSym
            Me.cmbDelimiter.SelectedItem = tSettings.sDecimalDelimiter
            Me.cmbTimeZone.SelectedIndex = tSettings.nTimeZoneID
            Me.cmbSeparator.SelectedItem = tSettings.sSeparator
            Me.cmbDateFormat.SelectedItem = tSettings.sDateFormat
            ' Index 0 must be the "open" entry, because GetValue tests the displayed text for
            ' "open" when it maps this choice back.
            If tSettings.bBarTimeAtOpen Then
                Me.cmbBarsAt.SelectedIndex = 0
            Else
                Me.cmbBarsAt.SelectedIndex = 1
            End If
        End If
    End Sub

    Friend Sub GetValue(ByRef oValue As modGeneral.FileImportAdvancedSettings, ByRef bSaveAdvancedSettings As Boolean)
        '-save stored values

        If mbSaveSettings = False Then
            'The cancel or x button was pressed so don't save or adjust any settings.
            Exit Sub
        End If

        ' On the cancel path neither ByRef argument is written, so the caller's structure and flag
        ' keep whatever values they had before the call.
        bSaveAdvancedSettings = mbSaveSettings
        oValue.sFileHeader = Me.txtFileHeader.Text
        ' The comparison ignores case, so "Open" gives True and any other text gives False.
        oValue.bBarTimeAtOpen = StrComp(Me.cmbBarsAt.Text, "open", vbTextCompare) = 0
        oValue.nTimeZoneID = CType(Me.cmbTimeZone.SelectedIndex, enuNSTimeZone)
        oValue.sDecimalDelimiter = CType(Me.cmbDelimiter.SelectedItem, String)
        oValue.sGroupingSym = CType(Me.cmbGroupSymbol.SelectedItem, String)
        oValue.sSeparator = CType(Me.cmbSeparator.SelectedItem, String)
        oValue.sDateFormat = CType(Me.cmbDateFormat.SelectedItem, String)
        oValue.bAutoDetectDate = Me.chkAutoDetectDate.Checked
    End Sub

    ''' <summary>
    ''' The checks run in a fixed order. Only the first failure is reported, with one message box,
    ''' and the method then returns False.
    ''' </summary>
    Private Function ValidateData() As Boolean
        If cmbTimeZone.SelectedIndex = -1 Then
            MsgBox(TL("Please select a time zone of the source data"), MsgBoxStyle.Exclamation, TL("Select Time Zone"))
            ValidateData = False
            Exit Function
        End If

        If cmbDelimiter.SelectedIndex = -1 Then
            MsgBox(TL("Please select a decimal delimiter of the source data"), MsgBoxStyle.Exclamation, TL("Select Decimal Delimiter"))
            ValidateData = False
            Exit Function
        End If

        If cmbGroupSymbol.SelectedIndex = -1 Then
            MsgBox(TL("Please select a digit grouping symbol of the source data"), MsgBoxStyle.Exclamation, TL("Select Grouping Symbol"))
            ValidateData = False
            Exit Function
        End If

        ' The comparison uses the trimmed text. For example, choosing "," for both the delimiter
        ' and the grouping symbol is rejected, because a number could not be read unambiguously.
        If cmbGroupSymbol.Text.Trim = cmbDelimiter.Text.Trim Then
            MsgBox(TL("Please select different delimiter or grouping symbol of the source data"), MsgBoxStyle.Exclamation, TL("Select different delimiter or grouping symbol"))
            ValidateData = False
            Exit Function
        End If

        If cmbBarsAt.SelectedIndex = -1 Then
            MsgBox(TL("Please select the timeStamp for the bar"), MsgBoxStyle.Exclamation, TL("Select TimeStamp for Bars"))
            ValidateData = False
            Exit Function
        End If

        If cmbSeparator.SelectedIndex = -1 Then
            MsgBox(TL("Please select a file fields separator of the source data"), MsgBoxStyle.Exclamation, TL("Select File Fields Separator"))
            ValidateData = False
            Exit Function
        End If

        If cmbDateFormat.SelectedIndex = -1 Then
            MsgBox(TL("Please select a date field format of the source data"), MsgBoxStyle.Exclamation, TL("Select Date Field Format"))
            ValidateData = False
            Exit Function
        End If

        ValidateData = True
    End Function

    ''' <summary>
    ''' Translates form.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Advanced Settings for File Import Data")
        lblBarsAt.Text = TL("Data Bars Timestamp At :")
        lblDelimiter.Text = TL("Data Decimal Delimiter :")
        lblGroupSymbol.Text = TL("Data Digit Group Symbol :")
        lblTimeZone.Text = TL("Data TimeZone :")
        lblSeparator.Text = TL("File Fields Separator :")
        lblDateFormat.Text = TL("Date Field Format :")
        cmdCancel.Text = TL("&Cancel")
        cmdOK.Text = TL("&OK")
        ' Unlike the labels and captions, the tooltip strings are passed as literals without going
        ' through TL.
        ToolTip1.SetToolTip(cmdOK, "OK")
        ToolTip1.SetToolTip(cmdCancel, "Cancel")
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNatStack As String = String.Empty

        Try


            ' Clearing the flag before closing makes GetValue leave the caller's settings
            ' unchanged.
            mbSaveSettings = False

            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)

            ' LogError receives the managed stack trace with the native stack text from the
            ' exception filter appended to it.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)
        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNatStack As String = String.Empty

        Try
            ' The form stays open when validation fails so the input can be corrected; callers
            ' rely on the flag GetValue returns.
            mbSaveSettings = False

            If ValidateData() Then
                mbSaveSettings = True
                Me.Close()
            Else
                ' Setting the DialogResult back to None cancels the close that the button's own
                ' DialogResult would trigger on a modal form, so the dialog stays open for
                ' correction.
                Me.DialogResult = System.Windows.Forms.DialogResult.None
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)
        End Try
    End Sub

    Private Sub chkAutoDetectDate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutoDetectDate.CheckedChanged
        Dim sNatStack As String = String.Empty

        Try

            ' The date format combo is only disabled here, not cleared. ValidateData still
            ' requires a selection in it, and GetValue still reads its value.
            cmbDateFormat.Enabled = Not chkAutoDetectDate.Checked

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatStack, True)
        End Try
    End Sub
#End Region

End Class
