' Settings form that copies four values between an INI section and its text boxes, and checks the
' Max Symbols box before it is saved. LoadCustomSettings fills the boxes and SaveCustomSettings
' writes them back. SaveCustomSettings converts Max Symbols with CInt, so ValidateCustomData must
' pass first. Every handler uses the same Try pattern, with FilterNativeException in the When
' clause and LogError in the Catch.
Imports ZenveLor.modOTError
Imports VelnoMex.CIni

Public Class frmMeanStrength

    Private Sub frmMeanStrength_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim sNativeStack As String = String.Empty

        Try
            ' The debug button is shown every time the form loads, with no condition.
            cmdDebug.Visible = True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub


    ''' <summary>
    ''' Only Max Symbols is checked; the three indicator names are accepted as typed, even empty. If
    ''' the catch runs, the function returns the default False with the exception's message.
    ''' </summary>
    Public Overrides Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            If Not IsNumeric(txtMaxSymbols.Text) Then
                sErrorMsg = "Max Symbols needs to be a numeric value!"
                Return False
            End If

            ' CInt rounds the text, so "0.6" becomes 1 and passes, while "0.4" becomes 0 and
            ' fails. Numeric text too large for Integer, such as "1e10", makes CInt throw into the
            ' Catch.
            If CInt(txtMaxSymbols.Text) < 1 Then
                sErrorMsg = "Max Symbols needs to be a positive value!"
                Return False
            End If

            sErrorMsg = ""
            Return True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            sErrorMsg = "Please check the entered values: " & ex.Message
        End Try
    End Function

    Public Overrides Sub LoadCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)
        Dim sNativeStack As String = String.Empty

        Try
            ' A missing key yields an empty box, which validation accepts for the three indicator
            ' names.
            txtVBATiming.Text = oIni.LoadData(sSection, "VBATiming", "")
            txtVBASafety.Text = oIni.LoadData(sSection, "VBASafety", "")
            txtVBATrend.Text = oIni.LoadData(sSection, "VBATrend", "")
            ' The integer default 5 is turned into text with ToString.
            txtMaxSymbols.Text = oIni.LoadData(sSection, "MaxSymbols", 5).ToString
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub SaveCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)
        Dim sNativeStack As String = String.Empty

        Try
            oIni.SaveData(sSection, "VBATiming", txtVBATiming.Text)
            oIni.SaveData(sSection, "VBASafety", txtVBASafety.Text)
            oIni.SaveData(sSection, "VBATrend", txtVBATrend.Text)
            ' CInt throws on text such as "abc". By then the three indicator keys have already
            ' been written.
            oIni.SaveData(sSection, "MaxSymbols", CInt(txtMaxSymbols.Text))
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
End Class
