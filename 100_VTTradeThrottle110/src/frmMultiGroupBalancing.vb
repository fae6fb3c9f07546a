' Edits, checks and stores settings for up to ten numbered groups, each made of a group text box,
' a Max % of Equity text box and a throttle settings control. A group counts as in use when its
' group text is not empty; only then is its max value checked and its throttle control asked to
' validate itself. Loading reads every group's keys from one INI section, and each throttle
' control reads its own section named after that section plus "_GroupN". Saving always writes each
' group's text but writes the max value and throttle settings only for groups whose trimmed text
' is not blank, so these keys mirror the loading ones. All three methods run their work inside a
' Try whose Catch is filtered by modOTError.FilterNativeException, which also receives sNatStack
' for the logged message.
Option Explicit On 
Imports ZenveLor
Imports VelnoMex
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Object
Imports VTTradePlanEngine110


Public Class frmMultiGroupBalancing

    ''' <summary>
    ''' Checks groups 1 to 10 in order and stops at the first failure, returning False with
    ''' sErrorMsg naming the group, so later groups are not checked at all. Groups with empty text
    ''' are skipped, so a form with every group box empty returns True. If a caught exception is
    ''' logged, the function ends without a Return and so yields the Boolean default, False.
    ''' </summary>
    Public Overrides Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean
        Dim sNatStack As String = String.Empty
        Try

            ' Cleared first so a passing form hands back an empty message rather than text left by
            ' the caller.
            sErrorMsg = ""
            ' Group1
            If txtGroup1_Group.Text.Length > 0 Then
                ' IsNumeric must run before CSng below, because CSng on text such as "abc" throws
                ' instead of returning. For "abc" this branch fails with the numeric message.
                If Not IsNumeric(txtGroup1_MaxBP.Text) Then
                    sErrorMsg = "Group 1: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                ' Only negative values fail: "-5" passes IsNumeric, CSng gives -5 and this branch
                ' fails, while "0" passes because 0 is not below 0.
                If CSng(txtGroup1_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 1: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                ' The control writes its own message into sErrorMsg; on failure both statements
                ' after Then run, so a control message "x" becomes "Group 1: x".
                If Not ctlThrottleSettingsGroup1.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 1: " & sErrorMsg : Return (False)
            End If
            ' Group 2
            If txtGroup2_Group.Text.Length > 0 Then
                ' Same three checks as Group 1, keyed to this group's boxes and control; the
                ' message prefix must be updated along with the control name if groups are
                ' renumbered.
                If Not IsNumeric(txtGroup2_MaxBP.Text) Then
                    sErrorMsg = "Group 2: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup2_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 2: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup2.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 2: " & sErrorMsg : Return (False)
            End If
            ' Group 3
            If txtGroup3_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup3_MaxBP.Text) Then
                    sErrorMsg = "Group 3: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup3_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 3: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup3.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 3: " & sErrorMsg : Return (False)
            End If
            ' Group 4
            If txtGroup4_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup4_MaxBP.Text) Then
                    sErrorMsg = "Group 4: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup4_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 4: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup4.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 4: " & sErrorMsg : Return (False)
            End If
            ' Group 5
            If txtGroup5_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup5_MaxBP.Text) Then
                    sErrorMsg = "Group 5: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup5_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 5: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup5.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 5: " & sErrorMsg : Return (False)
            End If

            ' Group 6
            If txtGroup6_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup6_MaxBP.Text) Then
                    sErrorMsg = "Group 6: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup6_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 6: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                ' The length test here is on the untrimmed text, so a group box holding only
                ' spaces is still validated.
                If Not ctlThrottleSettingsGroup6.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 6: " & sErrorMsg : Return (False)
            End If

            ' Group 7
            If txtGroup7_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup7_MaxBP.Text) Then
                    sErrorMsg = "Group 7: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup7_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 7: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup7.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 7: " & sErrorMsg : Return (False)
            End If

            ' Group 8
            If txtGroup8_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup8_MaxBP.Text) Then
                    sErrorMsg = "Group 8: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup8_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 8: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup8.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 8: " & sErrorMsg : Return (False)
            End If
            ' Group 9
            If txtGroup9_Group.Text.Length > 0 Then
                If Not IsNumeric(txtGroup9_MaxBP.Text) Then
                    sErrorMsg = "Group 9: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup9_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 9: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup9.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 9: " & sErrorMsg : Return (False)
            End If
            '+++++++++++++++++++++++++++++++++++++++++++++
            ' Group 10
            If txtGroup10_Group.Text.Length > 0 Then
                ' Group 10's prefix has one more digit than the others; nothing here depends on
                ' the message length.
                If Not IsNumeric(txtGroup10_MaxBP.Text) Then
                    sErrorMsg = "Group 10: Max % of Equity needs to be a numeric value!" : Return (False)
                End If
                If CSng(txtGroup10_MaxBP.Text) < 0 Then
                    sErrorMsg = "Group 10: Max % of Equity needs to be a positive value!" : Return (False)
                End If

                If Not ctlThrottleSettingsGroup10.ValidateData(sErrorMsg) _
                Then sErrorMsg = "Group 10: " & sErrorMsg : Return (False)
            End If

            ' Reached only when each group in use passed all three checks.
            Return (True)

        Catch ex As System.Exception When modOTError.FilterNativeException(runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            ' Logs the exception with the native stack text gathered by the filter; there is no
            ' rethrow, so the caller sees only the False result.
            Call modOTError.LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNatStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Fills all ten groups from sSection whether or not they were saved as in use, so every box on
    ''' the form is overwritten. A missing group key gives empty text and a missing max key gives
    ''' 100.0. The key names here must match the ones SaveCustomSettings writes.
    ''' </summary>
    Public Overrides Sub LoadCustomSettings(ByVal oIni As CIni, _
                                            ByVal sSection As String)

        Dim sNatStack As String = String.Empty
        Try
            ' An empty result leaves the group out of use for validation and for saving.
            txtGroup1_Group.Text = oIni.LoadData(sSection, "Group1_Group", "")
            txtGroup1_MaxBP.Text = oIni.LoadData(sSection, "Group1_MaxBP", 100.0).ToString
            ' Each throttle control gets its own section built from the parent: for sSection
            ' "Main" this is "Main_Group1". "Main_Group1" and "Main_Group10" remain distinct
            ' names.
            ctlThrottleSettingsGroup1.LoadSettings(oIni, sSection & "_Group1")

            txtGroup2_Group.Text = oIni.LoadData(sSection, "Group2_Group", "")
            txtGroup2_MaxBP.Text = oIni.LoadData(sSection, "Group2_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup2.LoadSettings(oIni, sSection & "_Group2")

            txtGroup3_Group.Text = oIni.LoadData(sSection, "Group3_Group", "")
            txtGroup3_MaxBP.Text = oIni.LoadData(sSection, "Group3_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup3.LoadSettings(oIni, sSection & "_Group3")

            txtGroup4_Group.Text = oIni.LoadData(sSection, "Group4_Group", "")
            txtGroup4_MaxBP.Text = oIni.LoadData(sSection, "Group4_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup4.LoadSettings(oIni, sSection & "_Group4")

            txtGroup5_Group.Text = oIni.LoadData(sSection, "Group5_Group", "")
            txtGroup5_MaxBP.Text = oIni.LoadData(sSection, "Group5_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup5.LoadSettings(oIni, sSection & "_Group5")

            '++++++++++++++++++++++++++++++++++
            txtGroup6_Group.Text = oIni.LoadData(sSection, "Group6_Group", "")
            ' Same pattern as groups 1 to 5: group text, max value defaulting to 100.0, then the
            ' throttle section "_Group6".
            txtGroup6_MaxBP.Text = oIni.LoadData(sSection, "Group6_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup6.LoadSettings(oIni, sSection & "_Group6")

            txtGroup7_Group.Text = oIni.LoadData(sSection, "Group7_Group", "")
            txtGroup7_MaxBP.Text = oIni.LoadData(sSection, "Group7_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup7.LoadSettings(oIni, sSection & "_Group7")

            txtGroup8_Group.Text = oIni.LoadData(sSection, "Group8_Group", "")
            txtGroup8_MaxBP.Text = oIni.LoadData(sSection, "Group8_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup8.LoadSettings(oIni, sSection & "_Group8")

            txtGroup9_Group.Text = oIni.LoadData(sSection, "Group9_Group", "")
            txtGroup9_MaxBP.Text = oIni.LoadData(sSection, "Group9_MaxBP", 100.0).ToString
            ctlThrottleSettingsGroup9.LoadSettings(oIni, sSection & "_Group9")

            '+++++++++++++++++++++++++++++++++++++++++++++++
            txtGroup10_Group.Text = oIni.LoadData(sSection, "Group10_Group", "")
            txtGroup10_MaxBP.Text = oIni.LoadData(sSection, "Group10_MaxBP", 100.0).ToString
            ' Last group; its section suffix is "_Group10".
            ctlThrottleSettingsGroup10.LoadSettings(oIni, sSection & "_Group10")
        Catch ex As System.Exception When modOTError.FilterNativeException(runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            ' If a load step throws and is caught, the groups before it keep their loaded values
            ' and the later ones keep whatever the form held before.
            Call modOTError.LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNatStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Expects ValidateCustomData to have passed first. The max text of each group in use goes
    ''' through CSng, which throws on text such as "abc". A caught exception there stops the
    ''' remaining groups from being written.
    ''' </summary>
    Public Overrides Sub SaveCustomSettings(ByVal oIni As CIni, _
                                            ByVal sSection As String)

        Dim sNatStack As String = String.Empty
        Try
            ' Group 1
            oIni.SaveData(sSection, "Group1_Group", txtGroup1_Group.Text)
            ' Trim here means a group whose text is only spaces has that text written, but its max
            ' value and throttle settings are skipped.
            If txtGroup1_Group.Text.Trim.Length > 0 Then
                ' Stored as a Single converted from the box text; for "25" this writes 25, which
                ' loading turns back into box text through ToString.
                oIni.SaveData(sSection, "Group1_MaxBP", CSng(txtGroup1_MaxBP.Text))
                ' Writes to the same "_Group1" section name that LoadCustomSettings reads for this
                ' control.
                ctlThrottleSettingsGroup1.SaveSettings(oIni, sSection & "_Group1")
            End If
            ' Group 2
            oIni.SaveData(sSection, "Group2_Group", txtGroup2_Group.Text)
            If txtGroup2_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group2_MaxBP", CSng(txtGroup2_MaxBP.Text))
                ctlThrottleSettingsGroup2.SaveSettings(oIni, sSection & "_Group2")
            End If
            ' Group 3
            oIni.SaveData(sSection, "Group3_Group", txtGroup3_Group.Text)
            If txtGroup3_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group3_MaxBP", CSng(txtGroup3_MaxBP.Text))
                ctlThrottleSettingsGroup3.SaveSettings(oIni, sSection & "_Group3")
            End If
            ' Group 4
            oIni.SaveData(sSection, "Group4_Group", txtGroup4_Group.Text)
            If txtGroup4_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group4_MaxBP", CSng(txtGroup4_MaxBP.Text))
                ctlThrottleSettingsGroup4.SaveSettings(oIni, sSection & "_Group4")
            End If
            ' Group 5
            oIni.SaveData(sSection, "Group5_Group", txtGroup5_Group.Text)
            If txtGroup5_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group5_MaxBP", CSng(txtGroup5_MaxBP.Text))
                ctlThrottleSettingsGroup5.SaveSettings(oIni, sSection & "_Group5")
            End If
            '++++++++++++++++++++++++++++++++++++++++++++++
            ' group 6
            oIni.SaveData(sSection, "Group6_Group", txtGroup6_Group.Text)
            ' Groups 6 to 9 follow the Group 1 pattern with their own key names and "_GroupN"
            ' section suffix.
            If txtGroup6_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group6_MaxBP", CSng(txtGroup6_MaxBP.Text))
                ctlThrottleSettingsGroup6.SaveSettings(oIni, sSection & "_Group6")
            End If
            ' group 7
            oIni.SaveData(sSection, "Group7_Group", txtGroup7_Group.Text)
            If txtGroup7_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group7_MaxBP", CSng(txtGroup7_MaxBP.Text))
                ctlThrottleSettingsGroup7.SaveSettings(oIni, sSection & "_Group7")
            End If
            ' group 8
            oIni.SaveData(sSection, "Group8_Group", txtGroup8_Group.Text)
            If txtGroup8_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group8_MaxBP", CSng(txtGroup8_MaxBP.Text))
                ctlThrottleSettingsGroup8.SaveSettings(oIni, sSection & "_Group8")
            End If
            ' group 9
            oIni.SaveData(sSection, "Group9_Group", txtGroup9_Group.Text)
            If txtGroup9_Group.Text.Trim.Length > 0 Then
                oIni.SaveData(sSection, "Group9_MaxBP", CSng(txtGroup9_MaxBP.Text))
                ctlThrottleSettingsGroup9.SaveSettings(oIni, sSection & "_Group9")
            End If
            '++++++++++++++++++++++++++++++++++++++++++++++++++
            ' group 10
            oIni.SaveData(sSection, "Group10_Group", txtGroup10_Group.Text)
            If txtGroup10_Group.Text.Trim.Length > 0 Then
                ' Group 10's keys and section suffix must match the "Group10_" names used by
                ' LoadCustomSettings.
                oIni.SaveData(sSection, "Group10_MaxBP", CSng(txtGroup10_MaxBP.Text))
                ctlThrottleSettingsGroup10.SaveSettings(oIni, sSection & "_Group10")
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            ' Logs the caught exception with the native stack text gathered by the filter and does
            ' not rethrow, so the caller is not told the save was partial.
            Call modOTError.LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNatStack, False)
        End Try
    End Sub

End Class
