' Checks, loads and saves the settings of the form's three selection modes: simple, multiple pairs
' and multiple funds. The mode is stored in the ini as the integer of
' CThrottle_StrongETFs.enuCalcMethod, so the save and the load must map the option buttons to the
' same enum members. Validation checks only the fields of the checked mode, then the ranking
' formula, which every mode needs.
Imports ZenveLor.modOTError

''' <summary>
''' The form of CThrottle_StrongETFs (StrongETFs.vb reads its controls): two group symbols, a
''' list of "A/B" pairs or a list of groups with the number to take, and the formula that ranks
''' them.
''' </summary>
Public Class frmStrongETFs

    Public Overrides Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' The If/ElseIf chain tests only the checked mode. Because of Trim, a box holding only
            ' blanks counts as empty.
            If optSimple.Checked AndAlso (txtGroupSymbol1.Text.Trim.Length = 0 OrElse txtGroupSymbol2.Text.Trim.Length = 0) Then
                sErrorMsg = "Please enter both group symbols."
                Return False
            ElseIf optMultiPairs.Checked AndAlso txtMultiPairs.Text.Trim.Length = 0 Then
                sErrorMsg = "Please enter ETF symbols for 'Multi Pairs'."
                Return False
            ElseIf optMultiETFs.Checked Then
                If txtMultiETFs.Text.Trim.Length = 0 Then
                    sErrorMsg = "Please enter ETF symbols for 'Multi ETFs'."
                    Return False
                End If
                ' GetSymbolsToTrade takes this many of the listed funds.
                If Not IsNumeric(txtMaxETFs.Text) OrElse CInt(txtMaxETFs.Text) < 1 Then
                    sErrorMsg = "Max ETFs needs to be a positive value!"
                    Return False
                End If
            End If

            ' This check runs whichever mode is checked.
            If txtETFSelector.Text.Trim.Length = 0 Then
                sErrorMsg = "Please specify an Indicator."
                Return False
            End If

            sErrorMsg = ""
            Return True
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            ' After a handled exception the function reaches its end without a Return, so it gives
            ' False, the Boolean default, along with this message.
            sErrorMsg = "Please check the entered values: " & ex.Message
        End Try
    End Function

    Public Overrides Sub LoadCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)
        Dim sNativeStack As String = String.Empty

        Try
            ' The selection mode is stored as the CThrottle_StrongETFs.enuCalcMethod value.
            Select Case CType(oIni.LoadData(sSection, "CalcMethod", CInt(CThrottle_StrongETFs.enuCalcMethod.enuSimple)), CThrottle_StrongETFs.enuCalcMethod)
                Case CThrottle_StrongETFs.enuCalcMethod.enuMultiPairs : optMultiPairs.Checked = True
                Case CThrottle_StrongETFs.enuCalcMethod.enuMultETFs : optMultiETFs.Checked = True
                Case Else : optSimple.Checked = True
            End Select
            txtGroupSymbol1.Text = oIni.LoadData(sSection, "GroupSymbol1", "")
            txtGroupSymbol2.Text = oIni.LoadData(sSection, "GroupSymbol2", "")
            txtMultiPairs.Text = oIni.LoadData(sSection, "MultiPairs", "")
            txtMultiETFs.Text = oIni.LoadData(sSection, "MultiETFs", "")
            txtMaxETFs.Text = oIni.LoadData(sSection, "MaxETFs", 1).ToString
            txtETFSelector.Text = oIni.LoadData(sSection, "ETFSelector", "")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub SaveCustomSettings(ByVal oIni As VelnoMex.CIni, ByVal sSection As String)
        Dim sNativeStack As String = String.Empty

        Try
            ' MultiPairs is tested before MultiETFs, and anything else is saved as simple. These
            ' are the same members the load tests.
            oIni.SaveData(sSection, "CalcMethod", CInt(If(optMultiPairs.Checked, CThrottle_StrongETFs.enuCalcMethod.enuMultiPairs, If(optMultiETFs.Checked, CThrottle_StrongETFs.enuCalcMethod.enuMultETFs, CThrottle_StrongETFs.enuCalcMethod.enuSimple))))
            oIni.SaveData(sSection, "GroupSymbol1", txtGroupSymbol1.Text)
            oIni.SaveData(sSection, "GroupSymbol2", txtGroupSymbol2.Text)
            oIni.SaveData(sSection, "MultiPairs", txtMultiPairs.Text)
            oIni.SaveData(sSection, "MultiETFs", txtMultiETFs.Text)
            ' A non-numeric box keeps the previously stored MaxETFs. Numeric text is rounded by
            ' CInt, so "2.5" is saved as 2. A value too large for Integer throws, and ETFSelector
            ' is then not saved.
            If IsNumeric(txtMaxETFs.Text) Then oIni.SaveData(sSection, "MaxETFs", CInt(txtMaxETFs.Text))
            oIni.SaveData(sSection, "ETFSelector", txtETFSelector.Text)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
End Class
