' Handles the events of a settings control that shows the settings of one of two neural networks,
' long or short, at a time, chosen with lstShowSettings. Switching sides first validates and saves
' the inputs and then updates mbShowLong before the settings are redrawn. Edit handlers set
' mbDirty, which is read back through Dirty. When mdelAddParam is set, mouse-up on a setting
' reports that setting's name and field type through the delegate, and lstExtraLayer is pinned to
' the network's stored value. Each handler catches only exceptions that FilterNativeException
' accepts, and logs them with the native details it gathers.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError
Imports VelnoMex.modUtility
Imports ZenveLor.ctlBase.enuShowReason
Imports ZenveLor.enuFieldType
Imports VelnoMex.Parsing

Partial Public Class ctlNNSettings
    Inherits ZenveLor.ctlBase
    ''' <summary>
    ''' Network behind the "Long" side; its Inputs go to SaveSettings and its ExtraLayer drives
    ''' lstExtraLayer while the delegate is set.
    ''' </summary>
    Private moLongNN As CNeuralNetwork
    ''' <summary>
    ''' Network behind the "Short" side, used the same way as moLongNN when lstShowSettings is not
    ''' at index 0.
    ''' </summary>
    Private moShortNN As CNeuralNetwork
    ''' <summary>
    ''' True when index 0 of lstShowSettings was the last side accepted by validation; it changes
    ''' only after a successful save.
    ''' </summary>
    Private mbShowLong As Boolean
    ''' <summary>
    ''' Until this is True, changing lstShowSettings skips validation and saving and only redraws.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' When Nothing, the control edits settings directly; when set, mouse-up handlers pass a
    ''' parameter description to it instead, and extra-layer changes are undone.
    ''' </summary>
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter
    ''' <summary>
    ''' Set by the extra-layer and rescale handlers; no member here resets it.
    ''' </summary>
    Private mbDirty As Boolean

    ''' <summary>
    ''' Switching sides validates first, so an invalid entry leaves mbShowLong pointing at the side
    ''' still being edited. SaveSettings runs before the flag changes, so it still sees the side
    ''' that was on screen. DisplaySettings runs whether or not validation passed.
    ''' </summary>
    Private Sub lstShowSettings_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstShowSettings.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty

        Try

            If mbInitialized Then
                If ValidateNNSettings(False) Then
                    SaveSettings(moLongNN.Inputs, moShortNN.Inputs)
                    mbShowLong = (lstShowSettings.SelectedIndex = 0)
                End If
            End If

            DisplaySettings()

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ' Reached only when the When filter returns True; FilterNativeException fills
            ' sNativeInfo from the exception pointers, and exceptions it rejects are not caught
            ' here and travel up to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' In direct edit mode, index 0 turns on the extra-layer neuron box and seeds it from the main
    ''' hidden-neuron count; other indexes clear it to zero. With a delegate set, the list is forced
    ''' back to the stored ExtraLayer of the side chosen in lstShowSettings, so the user cannot
    ''' change it.
    ''' </summary>
    Private Sub lstExtraLayer_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstExtraLayer.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then
                If ((lstExtraLayer.SelectedIndex = 0)) Then
                    txtHiddenNeuronsEL.Enabled = True
                    ' Two thirds of the main count, rounded by CInt: 30 gives 20, and 10 gives
                    ' 6.67, which becomes 7. Non-numeric text in txtHiddenNeurons makes CInt
                    ' throw.
                    txtHiddenNeuronsEL.Text = CInt(CInt(txtHiddenNeurons.Text) * 2 / 3)
                Else
                    txtHiddenNeuronsEL.Enabled = False
                    txtHiddenNeuronsEL.Text = "0"
                End If
                mbDirty = True
            Else
                ' The side is taken from the list index, not from mbShowLong, so it follows the
                ' list even when the last validation failed.
                If ((lstShowSettings.SelectedIndex = 0)) Then
                    ' Index 0 means an extra layer is present and index 1 means none, matching the
                    ' edit-mode branch above.
                    lstExtraLayer.SelectedIndex = IIf(moLongNN.ExtraLayer, 0, 1)
                Else
                    lstExtraLayer.SelectedIndex = IIf(moShortNN.ExtraLayer, 0, 1)
                End If
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Samples Out of Range only applies to the rescale method at index 1, so the box is enabled
    ''' for that choice only.
    ''' </summary>
    Private Sub cmbRescaleMethod_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRescaleMethod.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty

        Try

            txtSamplesOutOfRange.Enabled = (cmbRescaleMethod.SelectedIndex = 1)

            mbDirty = True

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Both option buttons report one shared parameter, "Symbol Network", as a string field. The
    ''' empty first branch means mouse-up does nothing without a delegate.
    ''' </summary>
    Private Sub optSymbol_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optAllSymbols.MouseUp, optOneSymbol.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else
                ' Only the third slot of the name array is filled. Option groups reported as
                ' strings all pass True, -1, 0, 1 after the field type.
                mdelAddParam(New String() {Nothing, Nothing, "Symbol Network"}, enuFieldType.enuFieldTypeString, True, -1, 0, 1)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Static and Dynamic report one shared "Dynamic Network" string parameter with the same
    ''' trailing arguments as the symbol group.
    ''' </summary>
    Private Sub optDynamic_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optStatic.MouseUp, optDynamic.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else
                mdelAddParam(New String() {Nothing, Nothing, "Dynamic Network"}, enuFieldType.enuFieldTypeString, True, -1, 0, 1)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reported as a Long field with trailing arguments 0, 4, 1, unlike the plain text boxes, which
    ''' pass 0, 0, 0.
    ''' </summary>
    Private Sub lstDynamicStep_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstDynamicStep.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Dynamic Step"}, enuFieldType.enuFieldTypeLong, False, 0, 4, 1)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Individual and Cluster report one shared "Cluster Network" string parameter.
    ''' </summary>
    Private Sub optCluster_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optIndividual.MouseUp, optCluster.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Cluster Network"}, enuFieldType.enuFieldTypeString, True, -1, 0, 1)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' The numeric text boxes from here to txtIterations each report a fixed name as a Long field
    ''' with False, 0, 0, 0 and do not depend on the long or short side.
    ''' </summary>
    Private Sub txtNumIndividuals_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtNumIndividuals.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Number of Individuals"}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub txtBarsPriorTo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtBarsPriorTo.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Number of Bars"}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reported whether or not the box is enabled by the rescale choice.
    ''' </summary>
    Private Sub txtSamplesOutOfRange_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtSamplesOutOfRange.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Samples Out of Range"}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub txtIterations_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtIterations.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Iterations"}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' All three precision buttons report one Long parameter "Precision" with trailing arguments 0,
    ''' 2, 1.
    ''' </summary>
    Private Sub optLowMediumHigh_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles optLow.MouseUp, optMedium.MouseUp, optHigh.MouseUp
        Dim sNativeInfo As String = String.Empty

        Try

            If mdelAddParam Is Nothing Then

            Else: mdelAddParam(New String() {Nothing, Nothing, "Precision"}, enuFieldType.enuFieldTypeLong, False, 0, 2, 1)
            End If

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Per-network settings get a side prefix from lstShowSettings, so the same list reports
    ''' different parameters. With index 1 selected this sends "Short Transfer Function". The early
    ''' Exit Sub replaces the empty-branch pattern used above.
    ''' </summary>
    Private Sub lstTransferFunction_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstTransferFunction.MouseUp
        Dim sNativeInfo As String = String.Empty
        Dim sText As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            If lstShowSettings.SelectedIndex = 0 Then
                sText = "Long"
            Else
                sText = "Short"
            End If
            sText = sText & " Transfer Function"
            mdelAddParam(New String() {Nothing, Nothing, sText}, enuFieldType.enuFieldTypeString, True, -1, 0, 1)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same side prefix as the transfer function, reported as a Long field, such as "Long Hidden
    ''' Neurons" at index 0.
    ''' </summary>
    Private Sub txtHiddenNeurons_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtHiddenNeurons.MouseUp
        Dim sNativeInfo As String = String.Empty
        Dim sText As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            If lstShowSettings.SelectedIndex = 0 Then
                sText = "Long"
            Else
                sText = "Short"
            End If
            sText = sText & " Hidden Neurons"
            mdelAddParam(New String() {Nothing, Nothing, sText}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports "Long Max Samples" or "Short Max Samples" as a Long field, so each side's sample
    ''' limit is a separate parameter.
    ''' </summary>
    Private Sub txtMaxSamples_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtMaxSamples.MouseUp
        Dim sNativeInfo As String = String.Empty
        Dim sText As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            If lstShowSettings.SelectedIndex = 0 Then
                sText = "Long"
            Else
                sText = "Short"
            End If
            sText = sText & " Max Samples"
            mdelAddParam(New String() {Nothing, Nothing, sText}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' The EL suffix keeps the extra-layer neuron count apart from the main hidden-neuron parameter
    ''' of the same side.
    ''' </summary>
    Private Sub txtHiddenNeuronsEL_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtHiddenNeuronsEL.MouseUp
        Dim sNativeInfo As String = String.Empty
        Dim sText As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            If lstShowSettings.SelectedIndex = 0 Then
                sText = "Long"
            Else
                sText = "Short"
            End If
            sText = sText & " Hidden Neurons EL"
            mdelAddParam(New String() {Nothing, Nothing, sText}, enuFieldType.enuFieldTypeLong, False, 0, 0, 0)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' The mouse-up report still runs while SelectedIndexChanged pins the list, so the user can
    ''' pick the extra layer as a parameter even though its value stays fixed.
    ''' </summary>
    Private Sub lstExtraLayer_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lstExtraLayer.MouseUp
        Dim sNativeInfo As String = String.Empty
        Dim sText As String

        Try

            If mdelAddParam Is Nothing Then Exit Sub

            If lstShowSettings.SelectedIndex = 0 Then
                sText = "Long"
            Else
                sText = "Short"
            End If
            sText = sText & " Extra Layer"
            mdelAddParam(New String() {Nothing, Nothing, sText}, enuFieldType.enuFieldTypeString, True, -1, 0, 1)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Reports whether extra-layer or rescale edits happened.
    ''' </summary>
    Public ReadOnly Property Dirty() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                Return mbDirty

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                ' If this catch runs, the Get ends without a Return, so the property yields False,
                ' the Boolean default.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
End Class
