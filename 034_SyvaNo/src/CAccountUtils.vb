Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Shared helpers for account display; no instance state is kept.
''' </summary>
Public Class CAccountUtils

	'* Used when in lab mode, this gets appended to the course account names so
	'* the user will know that an account is a lab mode account (and not real
	'* data) in the UI.
	Public Const LAB_MODE_ACCOUNT_EXTENSION As String = " (Lab Mode)"

	'---------------------------------------
	'   Localization Methods
	'---------------------------------------
	''' ============================================================================
	''' <summary>Returns the localized name of the given transaction type.</summary>
	''' ============================================================================
	Public Shared Function TransactionTypeToString(ByVal nTransType As IAccount.enuTransactionType) As String

		Const sPROC As String = "CAccountUtils::TransactionTypeToString"
		Dim sNative As String = String.Empty

		Try

			' Only deposit and withdrawal have names; any other transaction type falls through and
			' the function returns Nothing.
			Select Case nTransType
				Case IAccount.enuTransactionType.enuDeposit
					Return TL("Deposit")
				Case IAccount.enuTransactionType.enuWithdrawal
					Return TL("Withdrawal")
			End Select
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

		End Try

	End Function

End Class
