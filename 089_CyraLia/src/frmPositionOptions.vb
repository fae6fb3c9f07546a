' Lets the user choose the position tick size from a fixed list of percentages and keeps it in the
' ini settings under Options/PositionTickSize. The stored number is a percent value, not a
' fraction, so 1.0 means 1% and 0.5 means 0.5%. Load formats the stored value the same way as the
' list entries and selects the matching one. The OK handler turns the chosen text back into a
' number and saves it, and Display shows the form modally.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor.ModLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain

<ComClass("1D6C5E0C-FFC6-439F-9E27-116F6067FABC", "6F91A1E6-618F-41DC-B8E7-0349BFD97EEE", "8C16E1B6-D3BB-4C87-BBE0-4FC459CADCC0")> _
Public Class frmPositionOptions

#Region "Class Variables"

#End Region

#Region "Form used to display the Position Options Form"
    Public Sub Display()
        Dim sPointerData As String = String.Empty

        Try
            Me.ShowDialog()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sPointerData)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & VB.vbCrLf & VB.vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & VB.vbCrLf & sPointerData, False)
        End Try
    End Sub

    Private Sub frmPositionOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim sPointerData As String = String.Empty

        Try

            cmbPercent.Items.Clear()
            ' Each choice is a fraction shown as a percent with at most one decimal, so 0.005
            ' appears as "0.5%" and 0.1 as "10%".
            cmbPercent.Items.Add(Format(0.005, "0.#%"))
            cmbPercent.Items.Add(Format(0.01, "0.#%"))
            cmbPercent.Items.Add(Format(0.02, "0.#%"))
            cmbPercent.Items.Add(Format(0.04, "0.#%"))
            cmbPercent.Items.Add(Format(0.05, "0.#%"))
            cmbPercent.Items.Add(Format(0.1, "0.#%"))

            ' When no setting exists the default of 1.0 is used, which divides to 0.01 below,
            ' formats as "1%" and selects the second entry.
            Dim item As Single = goGlobals.goIni.LoadData("Options", "PositionTickSize", 1.0!)
            For i As Integer = 0 To cmbPercent.Items.Count - 1
                ' Matching compares formatted text, so a stored 2 becomes "2%" and matches, while
                ' a stored 3 finds no entry.
                If CStr(cmbPercent.Items(i)) = Format(item / 100.0!, "0.#%") Then
                    cmbPercent.SelectedIndex = i
                    ' Leaving here once a match is selected skips the index 0 fallback below.
                    Exit Sub
                End If
            Next
            cmbPercent.SelectedIndex = 0 'If we get here there never was a setting or the setting is some how an unsupported value... so set index 0
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sPointerData)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & VB.vbCrLf & VB.vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & VB.vbCrLf & sPointerData, True)
        End Try
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim sPointerData As String = String.Empty

        Try
            Dim sPercent As String
            Dim nPercent As Single

            sPercent = CStr(cmbPercent.SelectedItem)
            ' "0.5%" becomes "0.5" and is saved as 0.5, the same percent scale that Load divides
            ' by 100.
            sPercent = sPercent.Substring(0, sPercent.Length - 1) 'Chop off the % sign
            nPercent = CSng(sPercent)

            goGlobals.goIni.SaveData("Options", "PositionTickSize", nPercent)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sPointerData)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & VB.vbCrLf & VB.vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & VB.vbCrLf & sPointerData, True)
        End Try
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Positions Options")
        lblMajorTickSize.Text = TL("Major Tick Size:")
        cmdCancel.Text = TL("&Cancel")
        cmdOK.Text = TL("&OK")
    End Sub

#End Region

End Class
