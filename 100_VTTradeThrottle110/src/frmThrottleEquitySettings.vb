' Runs a modal dialog for trade throttle settings. Initialize copies the settings into the
' controls, cmdSave closes the dialog with OK only when ValidateUI passes, and GetValues validates
' again before writing the control states back through its ByRef parameters. The bid-ask spread
' box can hold a plain number or one ending in "%"; the mbPercentBidAskSpread field carries that
' choice between Initialize, ValidateUI and GetValues. Each handler sends exceptions through the
' FilterNativeException filter to LogError with the native stack text appended.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports VelnoMex.modUtilityMain

Partial Public Class frmThrottleEquitySettings
	Inherits ZenveLor.frmBase
	
    ''' <summary>
    ''' True when the spread text is a percentage. Initialize sets it from its argument, each
    ''' ValidateUI run with the spread box checked sets it again from the current text, and
    ''' GetValues reads it to strip the trailing "%".
    ''' </summary>
    Dim mbPercentBidAskSpread As Boolean
	
    Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
		Dim stack As String
        stack = String.Empty
		
		Try
			' On failure ValidateUI has already shown its message box, so DialogResult stays unset
			' and the dialog remains open for correction.
			If ValidateUI Then Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stack, True)
		End Try
	End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim stack As String
        stack = String.Empty

        Try
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stack, True)
        End Try
    End Sub

    Private Sub chkTradeInIncrements_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkTradeInIncrements.CheckedChanged
        Dim stack As String
        stack = String.Empty
        Try
            ' Odd lots can only be edited while incremental trading is on.
            chkAllowOddLots.Enabled = chkTradeInIncrements.Checked
        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stack, True)
        End Try
    End Sub
	
    Public Sub Initialize(ByVal bUpdateSeconds As Boolean, ByVal nUpdateSeconds As Integer, ByVal bMinShortPrice As Boolean, ByVal fMinShortPrice As Single, ByVal bMaxBidAskSpread As Boolean, ByVal fMaxBidAskSpread As Single, ByVal bMaxBidAskSpreadPercent As Boolean, ByVal bMaxSharesPerTrade As Boolean, ByVal nMaxSharesPerTrade As Integer, ByVal bTradeInIncrements As Boolean, ByVal nTradeInIncrements As Integer, ByVal bAllowOddLots As Boolean, ByVal bTrailingChoke As Boolean, ByVal bTickChoke As Boolean, ByVal bChokeInPnts As Boolean)
        
        'Throttle
		Dim stack As String
        stack = String.Empty
		
		Try
			optUpdateSeconds.Checked = bUpdateSeconds
			optUpdatEndOfBar.Checked = Not bUpdateSeconds
			txtUpdateInterval.Text = nUpdateSeconds.ToString
			
			mbPercentBidAskSpread = bMaxBidAskSpreadPercent
			
			chkMinShortPrice.Checked = bMinShortPrice
			txtMinShortPrice.Text = fMinShortPrice.ToString
			
			chkMaxBidAskSpread.Checked = bMaxBidAskSpread
			txtMaxBidAskSpread.Text = fMaxBidAskSpread.ToString
			
			' The percent flag is shown to the user as a trailing "%", so 0.5 becomes "0.5%".
			' ValidateUI recognises this suffix and strips it again.
			If mbPercentBidAskSpread Then txtMaxBidAskSpread.Text = txtMaxBidAskSpread.Text & "%"
			
			chkMaxSharesPerTrade.Checked = bMaxSharesPerTrade
			txtMaxSharesPerTrade.Text = nMaxSharesPerTrade.ToString
			
			chkTradeInIncrements.Checked = bTradeInIncrements
			txtTradeInIncrements.Text = nTradeInIncrements.ToString
			
			chkAllowOddLots.Checked = bAllowOddLots
			
			optTrailingChoke.Checked = bTrailingChoke
			optTick.Checked = bTickChoke
			optBarClose.Checked = Not bTickChoke
			optPoints.Checked = bChokeInPnts
			
			'disable MaxBidAskSpread option for FX
            If goGlobals.Mode = enuMode.Forex OrElse goGlobals.Mode = enuMode.Gold Then
				chkMaxBidAskSpread.Checked = False
				chkMaxBidAskSpread.Enabled = False
			End If
			
			chkAllowOddLots.Enabled = chkTradeInIncrements.Checked
		Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stack, False)
		End Try
	End Sub
	
	Public Sub GetValues(ByRef bUpdateSeconds As Boolean, ByRef nUpdateSeconds As Integer, ByRef bMinShortPrice As Boolean, ByRef fMinShortPrice As Single, ByRef bMaxBidAskSpread As Boolean, ByRef fMaxBidAskSpread As Single, ByRef bMaxBidAskSpreadPercent As Boolean, ByRef bMaxSharesPerTrade As Boolean, ByRef nMaxSharesPerTrade As Integer, ByRef bTradeInIncrements As Boolean, ByRef nTradeInIncrements As Integer, ByRef bAllowOddLots As Boolean, ByRef bTrailingChoke As Boolean, ByRef bTickChoke As Boolean, ByRef bChokeInPnts As Boolean, ByRef bChokeDirty As Boolean)
		Dim stack As String
        stack = String.Empty
		
		Try
			
			' If validation fails, no ByRef output is written, bChokeDirty included.
			If ValidateUI Then
				bUpdateSeconds = optUpdateSeconds.Checked
				nUpdateSeconds = CInt(txtUpdateInterval.Text)
				
				bMinShortPrice = chkMinShortPrice.Checked
                ' Numeric outputs are parsed only when their box is checked. Otherwise the values
                ' passed in are kept.
                If bMinShortPrice Then fMinShortPrice = CSng(txtMinShortPrice.Text)
                If goGlobals.Mode = enuMode.Equity Then
                    bMaxBidAskSpread = chkMaxBidAskSpread.Checked
                    If bMaxBidAskSpread Then
                        bMaxBidAskSpreadPercent = mbPercentBidAskSpread

                        If mbPercentBidAskSpread Then
                            ' The percent flag was just recomputed by ValidateUI from this same
                            ' text, so its last character is the "%". For example, "2.5%" parses
                            ' as 2.5.
                            fMaxBidAskSpread = CSng(txtMaxBidAskSpread.Text.Substring(0, (txtMaxBidAskSpread.Text.Length - 1)))
                        Else
                            fMaxBidAskSpread = CSng(txtMaxBidAskSpread.Text)
                        End If
                    End If
                End If
				
				bMaxSharesPerTrade = chkMaxSharesPerTrade.Checked
				If bMaxSharesPerTrade Then nMaxSharesPerTrade = CInt(txtMaxSharesPerTrade.Text)
				
				bTradeInIncrements = chkTradeInIncrements.Checked
				If bTradeInIncrements Then nTradeInIncrements = CInt(txtTradeInIncrements.Text)
				
				bAllowOddLots = chkAllowOddLots.Checked
				
                ' The incoming ByRef values hold the previous choke settings, so each is compared
                ' with its option button before being overwritten. bChokeDirty is True if any of
                ' the three changed. For example, passing bTickChoke True while optTick is
                ' unchecked gives True.
                bChokeDirty = (bTrailingChoke <> optTrailingChoke.Checked)
				bTrailingChoke = optTrailingChoke.Checked
				If Not bChokeDirty Then bChokeDirty = (bTickChoke <> optTick.Checked)
				bTickChoke = optTick.Checked
				If Not bChokeDirty Then bChokeDirty = (bChokeInPnts <> optPoints.Checked)
				bChokeInPnts = optPoints.Checked
				
			End If
		Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stack, False)
		End Try
	End Sub
	
    Public Function ValidateUI() As Boolean
		
		Dim stack As String
        stack = String.Empty
		
		Try
			' The bound is greater than 0.5, not greater than 0, because GetValues uses CInt,
			' which rounds to even. Then 0.6 becomes 1, while 0.5 would become 0. The same bound
			' guards max shares and increments below.
			If Not IsNumeric(txtUpdateInterval.Text) OrElse CSng(txtUpdateInterval.Text) <= 0.5 Then
                MsgBox(TL("The Update Interval (seconds) must be a positive number."), MsgBoxStyle.OkOnly, TL("Invalid settting"))
				ValidateUI = False
				Exit Function
			End If
			
			If chkMinShortPrice.Checked Then
				' Zero passes here, unlike the interval, shares and increments checks, which need
				' a value above one half.
				If Not IsNumeric(txtMinShortPrice.Text) OrElse CSng(txtMinShortPrice.Text) < 0 Then
                    MsgBox(TL("Minimum Short Price must be a positive number."), MsgBoxStyle.OkOnly, TL("Invalid settting"))
					ValidateUI = False
					Exit Function
				End If
			End If
			
			If chkMaxBidAskSpread.Checked Then
				Dim sTemp As String
				sTemp = txtMaxBidAskSpread.Text
				' The flag is cleared first and set only when the text is not numeric as typed but
				' ends in "%". Otherwise a stale True from an earlier run would make GetValues cut
				' a digit off a plain number.
				mbPercentBidAskSpread = False
				If Not IsNumeric(sTemp) Then
					If sTemp.Length > 0 AndAlso sTemp.Last = "%" Then
						sTemp = txtMaxBidAskSpread.Text.Substring(0, (txtMaxBidAskSpread.Text.Length - 1))
						mbPercentBidAskSpread = True
					End If
				End If
				
				' Empty text fails IsNumeric, negative values are rejected, and zero is accepted.
				If Not IsNumeric(sTemp) OrElse CSng(sTemp) < 0 Then
                    MsgBox(TL("Maximum Bid-Ask Spread must be a positive number."), MsgBoxStyle.OkOnly, TL("Invalid settting"))
					ValidateUI = False
					Exit Function
				End If
			End If
			
			If chkMaxSharesPerTrade.Checked Then
				If Not IsNumeric(txtMaxSharesPerTrade.Text) OrElse CSng(txtMaxSharesPerTrade.Text) <= 0.5 Then
                    MsgBox(TL("Maximum Shares per Trade must be a positive number."), MsgBoxStyle.OkOnly, TL("Invalid settting"))
					ValidateUI = False
					Exit Function
				End If
			End If
			
			If chkTradeInIncrements.Checked Then
				If Not IsNumeric(txtTradeInIncrements.Text) OrElse CSng(txtTradeInIncrements.Text) <= 0.5 Then
                    MsgBox(TL("Share Increments must be a positive number."), MsgBoxStyle.OkOnly, TL("Invalid settting"))
					ValidateUI = False
					Exit Function
				End If
			End If
			
			' Reached only after every enabled check passes. If an exception is caught, the
			' function returns the Boolean default, False.
			ValidateUI = True
		Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stack)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stack, False)
		End Try
	End Function
	''' <summary>
	''' Sets the button captions through TL; the ampersands mark the access keys.
	''' </summary>
	Protected Overrides Sub TranslateForm()
		cmdCancel.Text = TL("&Cancel")
		cmdSave.Text = TL("&OK")
	End Sub
End Class
