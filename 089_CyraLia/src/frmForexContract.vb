' Lets the user compose a FOREX contract symbol in a modal dialog, from a base passed in by the
' caller plus a spot/forward rate code and a contributor code. GetContract stores the base and
' shows the form. The Load handler fills both combos from a JET database and picks defaults from
' the INI settings. Each selection change rebuilds the symbol into a label through
' BuildForexContract, and on OK that label text goes back to the caller.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports ZenveLor
Imports ZenveLor.modOTError
Imports OleDb
Imports ZenveLor.modLocalize
<ComClass("97B22E47-C716-4EB1-BF84-D2FB398510EC", "599D9583-0C85-41A6-96FB-801E2212CF54", "594830CC-8CFB-4BA1-88A1-06F799D33995")> Public Class frmForexContract
	Inherits ZenveLor.frmBase
	
    ''' <summary>
    ''' Base symbol that BuildForexContract starts from; it is set by GetContract before the form
    ''' loads.
    ''' </summary>
    Private msForexBase As String


    Protected Overrides Sub TranslateForm()
        cmdOK.Text = TL("OK")
        cmdCancel.Text = TL("Cancel")
        Me.Text = TL("FOREX Contract to Add")
        lblSpotForwardRate.Text = TL("Spot/Forward Rate Code:")
        lblContributor.Text = TL("Contributor:")
        lblContractSymbolLabel.Text = TL("Contract Symbol:")
    End Sub
	
	''' <summary>
	''' Returns True and the built symbol when the user presses OK; on Cancel it returns False with
	''' sContract set to an empty string.
	''' </summary>
	Public Function GetContract(ByVal sForexBase As String, ByRef sContract As String) As Boolean
		Dim sProcName As String = ""
		
		Try
			' This must come before ShowDialog, because Load selects combo items, which fires the
			' handlers that read this field.
			msForexBase = sForexBase
			
			Dim dlgResult As DialogResult = Me.ShowDialog
			sContract = ""
			If dlgResult <> System.Windows.Forms.DialogResult.OK Then
				GetContract = False
				Exit Function
			End If
			
			sContract = Me.lblContractSymbol.Text
			GetContract = True
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
			' After logging, the function returns its default value False.
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
    End Function
	
	Private Sub frmForexContract_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim sProcName As String = ""
		Dim oDBUtil As CADOConnection = Nothing
		Dim oReader As OleDbDataReader = Nothing
		
		Try
			oDBUtil = New CADOConnection(CADOConnection.FormatDSNJET(AppPath & "\Dlls\Vendors.otd"))
			oDBUtil.Open()

			With cmbSpotForwardRate
				' The entry with an empty code is always at index 0, so it serves as the fallback
				' selection and adds nothing to the symbol.
				.Items.Add(New VelnoMex.modAppUtils.ListItem("", "(Spot Contract)"))

				Dim lSQL As String
				lSQL = "SELECT * FROM [ForexSpotForwardCodes] ORDER BY [Code] ASC"
				oReader = oDBUtil.GetDataReaderEx(lSQL)
				Dim lCode As String
				Dim lDesc As String
				' Each row becomes an item whose data is the code and whose display text is "code
				' - description".
				Do While oReader.Read
					lCode = oReader.GetString(oReader.GetOrdinal("Code"))
					lDesc = oReader.GetString(oReader.GetOrdinal("Description"))

					.Items.Add(New VelnoMex.modAppUtils.ListItem(lCode, lCode & " - " & lDesc))
				Loop
				' The reader is closed here so the same variable can be reused for the contributor
				' query.
				oReader.Close()

				' The INI default falls back to item 0's empty code, so a missing setting selects
				' the spot entry.
				SelectByCode(cmbSpotForwardRate, goGlobals.goIni.LoadData("FOREX", "DefaultSpotForward", CType(cmbSpotForwardRate.Items.Item(0), ListItem).oData))
				' SelectByCode leaves the selection unchanged when no code matches, so this forces
				' the first entry.
				If .SelectedIndex < 0 Then .SelectedIndex = 0
			End With

			With cmbContributor
				.Items.Add(New VelnoMex.modAppUtils.ListItem("", "(Composite)"))

				Dim lSQL As String
				lSQL = "SELECT * FROM [ForexContributors] ORDER BY [Code] ASC"
				oReader = oDBUtil.GetDataReaderEx(lSQL)
				Dim lCode As String
				Dim lDesc As String
				Do While oReader.Read
					lCode = oReader.GetString(oReader.GetOrdinal("Code"))
					lDesc = oReader.GetString(oReader.GetOrdinal("Description"))

					.Items.Add(New VelnoMex.modAppUtils.ListItem(lCode, lCode & " - " & lDesc))
				Loop
				oReader.Close()

				SelectByCode(cmbContributor, goGlobals.goIni.LoadData("FOREX", "DefaultContributor", CType(cmbContributor.Items.Item(0), ListItem).oData))
				If .SelectedIndex < 0 Then .SelectedIndex = 0
			End With

		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
		Finally
			' The Finally block releases the reader and the connection even when loading fails
			' partway.
			If oReader IsNot Nothing AndAlso Not oReader.IsClosed Then oReader.Close()
			If oDBUtil IsNot Nothing Then oDBUtil.Close()
		End Try
    End Sub

    ''' <summary>
    ''' While Load sets this combo, the contributor combo is still at index -1, so the label stays
    ''' empty until that combo is set too.
    ''' </summary>
    Private Sub cmbSpotForwardRate_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbSpotForwardRate.SelectedIndexChanged
        Dim sProcName As String = ""

        Try
            lblContractSymbol.Text = BuildForexContract()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
        End Try
    End Sub

    Private Sub cmbContributor_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbContributor.SelectedIndexChanged
        Dim sProcName As String = ""

        Try
            lblContractSymbol.Text = BuildForexContract()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the first item whose data matches the code as a string; nothing changes if no item
    ''' matches.
    ''' </summary>
    Private Sub SelectByCode(ByVal oCombo As System.Windows.Forms.ComboBox, ByVal oCode As Object)
        For i As Integer = 0 To oCombo.Items.Count - 1
            If CStr(CType(oCombo.Items.Item(i), VelnoMex.modAppUtils.ListItem).oData) = CStr(oCode) Then
                oCombo.SelectedIndex = i
                Exit Sub
            End If
        Next
    End Sub

    Private Function BuildForexContract() As String

        ' Returns an empty symbol until both combos have a selection.
        If cmbSpotForwardRate.SelectedIndex < 0 OrElse cmbContributor.SelectedIndex < 0 Then Return ""

        Dim sSpotForwardRate As String = DirectCast(CType(cmbSpotForwardRate.SelectedItem, VelnoMex.modAppUtils.ListItem).oData, String)
        Dim sContributor As String = DirectCast(CType(cmbContributor.SelectedItem, VelnoMex.modAppUtils.ListItem).oData, String)
        Dim sForexSymbol As String = msForexBase

        ' For base "B", contributor "C" and rate "R", the result is "B@C R"; with both codes
        ' empty, it is just "B".
        If sContributor.Length > 0 Then
            sForexSymbol &= "@" & sContributor
        End If

        If sSpotForwardRate.Length > 0 Then
            sForexSymbol &= " " & sSpotForwardRate
        End If

        Return sForexSymbol
    End Function
End Class
