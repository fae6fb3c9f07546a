' A modal dialog for end-of-day trade submission timing, a start and end time, closing RT trades,
' and a default order type and time-in-force. The caller fills the controls with Init, shows the
' form, and after an OK result reads them back with GetData. Each combo box is paired with a list
' built in the same order, so a selected index maps straight back to an enum value. OK closes the
' form only after both minute fields pass ValidateData, while Cancel closes it without checks.
Imports ZenveLor
Public Class frmThrottleAutoTradeSettings

    ''' <summary>
    ''' Holds the order types in the same order as the combo items, so list index i is the type
    ''' shown at combo index i. Init builds it and GetData reads it.
    ''' </summary>
    Private mlistDefaultOrderTypes As List(Of IOrder.enuOrderType)
    Private mlistDefaultOrderTIFs As List(Of IOrder.enuTimeInForce)

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Trade Settings")
        Me.lblCaption.Text = TL("End-of-day submit trades:")
        Me.lblAfter.Text = TL("minutes after market close.")
        Me.lblbefore.Text = TL("minutes before market open.")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdOK.Text = TL("&OK")

    End Sub
    ''' <summary>
    ''' The combos are filled by appending, with no clearing step, so the index pairing with the
    ''' lists holds for one Init call per form.
    ''' </summary>
    Public Sub Init(ByVal bSubmitBeforeMarketOpen As Boolean, ByVal nSubmitMinutesBefore As Integer, ByVal nSubmitMinutesAfter As Integer, ByVal dStartTime As Date, ByVal dEndTime As Date, ByVal bCloseRTTrades As Boolean, ByVal nDefaultOrderType As IOrder.enuOrderType, ByVal nDefaultOrderTIF As IOrder.enuTimeInForce)

        Dim sErr As String = String.Empty

        Try

            If bSubmitBeforeMarketOpen = True Then
                Me.optBeforeMarketOpen.Checked = True
            Else
                Me.optAfterMarketClose.Checked = True
            End If

            Me.txtNumMinutesBefore.Text = nSubmitMinutesBefore.ToString
            Me.txtNumMinutesAfter.Text = nSubmitMinutesAfter.ToString

            ' Stays hidden until OK is pressed with invalid minutes.
            Me.lblWarning.Visible = False

            Me.dtStartTime.Value = dStartTime
            Me.dtEndTime.Value = dEndTime
            Me.chkCloseRTTrades.Checked = bCloseRTTrades

            'populate order types
            Me.mlistDefaultOrderTypes = New List(Of IOrder.enuOrderType)
            mlistDefaultOrderTypes.Add(IOrder.enuOrderType.enuLimit)
            mlistDefaultOrderTypes.Add(IOrder.enuOrderType.enuLimitOpen)
            mlistDefaultOrderTypes.Add(IOrder.enuOrderType.enuLimitClose)
            mlistDefaultOrderTypes.Add(IOrder.enuOrderType.enuMarket)
            mlistDefaultOrderTypes.Add(IOrder.enuOrderType.enuReserve)

            ' Each new item is the last one, so Items.Count - 1 is its index. For example, a
            ' default of enuMarket, the fourth entry, selects index 3.
            For Each ot As IOrder.enuOrderType In Me.mlistDefaultOrderTypes
                Me.cmbDefaultOrderTypes.Items.Add(COrderUtils.OrderTypeToString(ot))
                If ot = nDefaultOrderType Then
                    Me.cmbDefaultOrderTypes.SelectedIndex = Me.cmbDefaultOrderTypes.Items.Count - 1
                End If
            Next
            ' A default outside the five offered types falls back to index 0 (Limit), so GetData
            ' always finds a valid index.
            If Me.cmbDefaultOrderTypes.SelectedIndex < 0 Then Me.cmbDefaultOrderTypes.SelectedIndex = 0

            'populate tifs
            Me.mlistDefaultOrderTIFs = New List(Of IOrder.enuTimeInForce)
            Me.mlistDefaultOrderTIFs.Add(IOrder.enuTimeInForce.enuDay)
            Me.mlistDefaultOrderTIFs.Add(IOrder.enuTimeInForce.enuGTC)

            For Each tif As IOrder.enuTimeInForce In Me.mlistDefaultOrderTIFs
                Me.cmbDefaultOrderTIF.Items.Add(COrderUtils.OrderTIFToString(tif))
                If tif = nDefaultOrderTIF Then
                    Me.cmbDefaultOrderTIF.SelectedIndex = Me.cmbDefaultOrderTIF.Items.Count - 1
                End If
            Next
            ' A TIF other than Day or GTC falls back to Day in the same way.
            If Me.cmbDefaultOrderTIF.SelectedIndex < 0 Then Me.cmbDefaultOrderTIF.SelectedIndex = 0

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)

        End Try
    End Sub
    ''' <summary>
    ''' Meant to be read after an OK result. CInt on the text relies on ValidateData having passed,
    ''' so text that is not a number makes CInt throw into the filtered handler.
    ''' </summary>
    Public Sub GetData(ByRef bSubmitBeforeMarketOpen As Boolean, ByRef nSubmitMinutesBefore As Integer, ByRef nSubmitMinutesAfter As Integer, ByRef dStartTime As Date, ByRef dEndTime As Date, ByRef bCloseRTTrades As Boolean, ByRef nOrderType As IOrder.enuOrderType, ByRef nOrderTIF As IOrder.enuTimeInForce)

        Dim sErr As String = String.Empty
        Try

            bSubmitBeforeMarketOpen = Me.optBeforeMarketOpen.Checked
            nSubmitMinutesBefore = CInt(Me.txtNumMinutesBefore.Text.Trim)
            nSubmitMinutesAfter = CInt(Me.txtNumMinutesAfter.Text.Trim)

            dStartTime = Me.dtStartTime.Value
            dEndTime = Me.dtEndTime.Value
            bCloseRTTrades = Me.chkCloseRTTrades.Checked

            ' Indexes the list with the combo position, which relies on Init having built both in
            ' the same order.
            nOrderType = Me.mlistDefaultOrderTypes.Item(Me.cmbDefaultOrderTypes.SelectedIndex)
            nOrderTIF = Me.mlistDefaultOrderTIFs.Item(Me.cmbDefaultOrderTIF.SelectedIndex)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)

        End Try
    End Sub

    ''' <summary>
    ''' Checks Minutes After before Minutes Before and returns the first failure's message. "0"
    ''' passes IsNumeric but fails the below-one test. "2.5" passes both tests, because CInt rounds
    ''' it to 2. The start and end times are not checked.
    ''' </summary>
    Private Function ValidateData(ByRef sErrorMsg As String) As Boolean

        If IsNumeric(txtNumMinutesAfter.Text.Trim) = False Then
            sErrorMsg = "Minutes After needs to be a number."
            Return False
        End If
        If CInt(txtNumMinutesAfter.Text.Trim) < 1 Then
            sErrorMsg = "Minutes After needs to be a positive number."
            Return False
        End If
        If IsNumeric(txtNumMinutesBefore.Text.Trim) = False Then
            sErrorMsg = "Minutes Before needs to be a number."
            Return False
        End If
        If CInt(txtNumMinutesBefore.Text.Trim) < 1 Then
            sErrorMsg = "Minutes Before needs to be a positive number."
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' On a validation failure the form stays open and shows the message in lblWarning. Otherwise
    ''' DialogResult is set before Close, so the caller sees OK.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sErr As String = String.Empty
        Try
            Dim sMsg As String
            If ValidateData(sMsg) = False Then
                Me.lblWarning.Text = sMsg
                Me.lblWarning.Visible = True
                Exit Sub
            End If
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, True)

        End Try


    End Sub

    ''' <summary>
    ''' Sets Cancel as the result and closes without validating or reading any fields.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sErr As String = String.Empty
        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, True)

        End Try


    End Sub

End Class
