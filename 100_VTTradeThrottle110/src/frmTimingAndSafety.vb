' Loads and saves three text fields and three scroll-bar positions under one INI section on behalf
' of the base throttle form, and keeps a label beside each scroll bar showing its current value.
' Settings flow from the INI through LoadCustomSettings into the controls and back out through
' SaveCustomSettings under the same six keys. Each method wraps its work in a Try whose Catch runs
' only when FilterNativeException accepts the exception, then logs it together with the
' sNativeStack text.
#Region " Imports "

Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports ZenveLor.modOTError
Imports ZenveLor.modVTBase
Imports ZenveLor.modVTDatabase
Imports VelnoMex.modVTUtility
Imports VelnoMex.frmThrottleBase
Imports VelnoMex.ctlThrottleSettings

#End Region

Public Class frmTimingAndSafety
    Inherits VelnoMex.frmThrottleBase

#Region "Methods"
    ''' <summary>
    ''' Fills the controls from the given INI section; text keys default to an empty string and
    ''' scroll keys default to 5 when absent.
    ''' </summary>
    Public Overrides Sub LoadCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)

        Dim sFnName As String = NameOf(LoadCustomSettings)
        Dim sNativeStack As String = String.Empty

        Try

            txtVBATiming.Text = oIni.LoadData(sSection, "VBATiming", "")
            txtVBASafety.Text = oIni.LoadData(sSection, "VBASafety", "")
            txtVBATrend.Text = oIni.LoadData(sSection, "VBATrend", "")

            ' Assigning a ScrollBar Value outside its Minimum..Maximum range throws
            ' ArgumentOutOfRangeException, so a bad stored number stops the remaining assignments
            ' and leaves the labels unset.
            hscSafety.Value = oIni.LoadData(sSection, "hscSafety", 5)
            hscTiming.Value = oIni.LoadData(sSection, "hscTiming", 5)
            hscTrend.Value = oIni.LoadData(sSection, "hscTrend", 5)

            ' Setting Value from code does not raise the Scroll event, so the labels must be
            ' synced explicitly here rather than by the handlers below.
            lblSafety.Text = hscSafety.Value.ToString
            lblTiming.Text = hscTiming.Value.ToString
            lblTrend.Text = hscTrend.Value.ToString

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Writes under exactly the keys LoadCustomSettings reads, so a save followed by a load
    ''' restores the same text and scroll positions.
    ''' </summary>
    Public Overrides Sub SaveCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)

        Dim sFnName As String = NameOf(SaveCustomSettings)
        Dim sNativeStack As String = String.Empty

        Try

            oIni.SaveData(sSection, "VBATiming", Me.txtVBATiming.Text)
            oIni.SaveData(sSection, "VBASafety", Me.txtVBASafety.Text)
            oIni.SaveData(sSection, "VBATrend", Me.txtVBATrend.Text)


            oIni.SaveData(sSection, "hscSafety", hscSafety.Value)
            oIni.SaveData(sSection, "hscTiming", hscTiming.Value)
            oIni.SaveData(sSection, "hscTrend", hscTrend.Value)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Sub

    ''' <summary>
    ''' Clears sErrorMsg and reports success for any control contents, so this form never blocks the
    ''' base form's validation.
    ''' </summary>
    Public Overrides Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean
        Dim sFnName As String = NameOf(ValidateCustomData)
        Dim sNativeStack As String = String.Empty

        Try
            sErrorMsg = ""
            Return True

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)

        End Try

    End Function

#End Region

#Region "Control Event Handlers"
    ''' <summary>
    ''' Keeps the label in step with user scrolling; these handlers pass True as the last LogError
    ''' argument where the settings methods pass False.
    ''' </summary>
    Private Sub hscSafety_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscSafety.Scroll
        Dim sFnName As String = "hscSafety_Scroll"
        Dim sNativeStack As String = String.Empty

        Try

            lblSafety.Text = hscSafety.Value.ToString

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Same label mirroring as the safety handler, for the timing scroll bar and its label.
    ''' </summary>
    Private Sub hscTiming_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscTiming.Scroll
        Dim sFnName As String = "hscTiming_Scroll"
        Dim sNativeStack As String = String.Empty

        Try

            lblTiming.Text = hscTiming.Value.ToString

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Same label mirroring for the trend scroll bar, completing the three label-to-scroll-bar
    ''' pairs set initially in LoadCustomSettings.
    ''' </summary>
    Private Sub hscTrend_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles hscTrend.Scroll
        Dim sFnName As String = "hscTrend_Scroll"
        Dim sNativeStack As String = String.Empty

        Try

            lblTrend.Text = hscTrend.Value.ToString

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try
    End Sub
#End Region

End Class
