' Stores up to six pattern records (pattern text, short name, description, direction, strength and
' date) in one fixed array, one slot per enuPatternPower value used as the index. Reset fills
' every slot with placeholder values, and the indexed Final* properties then read or write one
' field of the slot chosen by their argument. GetPatternCollection hands the whole array to
' callers. Getters route errors through FilterNativeException and LogError, while setters let
' exceptions reach the caller.
Option Strict On
Option Explicit On
Imports ZenveLor
Imports CyvoVio
Imports VTPatternsFour110
Imports VTPatternsThree110
Imports VTReportingEngine110

<ComClass("EE8AA2A5-E606-4818-B3FC-54A3D9533DAF", "BE9A9B94-E990-420E-AE55-2FA5CEACB7F0")> Public Class CPatternInfo

#Region "Variables"
	''' <summary>
	''' Upper bound 5 gives six slots, indices 0 to 5, so each enuPatternPower key must convert to a
	''' number in that range.
	''' </summary>
	Private matPatternInfo(5) As TypePatternInfo
#End Region

	''' <summary>
	''' Puts every slot into the same placeholder state: empty strings, direction enuShortCurrent,
	''' strength enuPatternPowerOff and date 1/1/1970.
	''' </summary>
	Public Sub Reset()
		Const sEMPTY_DATE As Date = #1/1/1970#
		Const a_sEMPTY_CHART As String = ""
		Const a_sEMPTY_SHORT_NAME As String = ""
		Const a_sEMPTY_DESCRIPTION As String = ""
		Const a_nEMPTY_DIRECTION As enuPatternDirection = enuPatternDirection.enuShortCurrent
		Const a_nEMPTY_STRENGTH As enuPatternPower = enuPatternPower.enuPatternPowerOff
		Dim sVTNativeStack As String = String.Empty

		' The Catch runs only when FilterNativeException returns True; any other exception leaves
		' Reset and reaches the caller.
		Try
			Dim ii1 As Integer
			' The bounds match the array's declared size, so resizing matPatternInfo means
			' changing this loop as well.
			For ii1 = 0 To 5
				Me.matPatternInfo(ii1).sPattern = a_sEMPTY_CHART
				Me.matPatternInfo(ii1).sShortName = a_sEMPTY_SHORT_NAME
				Me.matPatternInfo(ii1).sDescription = a_sEMPTY_DESCRIPTION
				Me.matPatternInfo(ii1).nDirection = a_nEMPTY_DIRECTION
				Me.matPatternInfo(ii1).nStrength = a_nEMPTY_STRENGTH
				Me.matPatternInfo(ii1).dDate = sEMPTY_DATE
			Next ii1

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
		End Try

	End Sub


	''' <summary>
	''' The argument picks the slot, not a value to store. For example, a key whose numeric value is
	''' 2 reads and writes matPatternInfo(2).sPattern. The other Final* properties index the array
	''' the same way.
	''' </summary>
	Public Property FinalPattern(ByVal nStrength As enuPatternPower) As String
		Get
			Const sPROCEDURE_NAME As String = "FinalPattern"
			Dim sVTNativeStack As String = String.Empty

			Try
				' A key outside 0 to 5 throws IndexOutOfRangeException. If the filter accepts that
				' exception, the property returns its default value, Nothing for a String.
				FinalPattern = Me.matPatternInfo(nStrength).sPattern

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get

		Set(ByVal sFinalPattern As String)
			Const sPROCEDURE_NAME As String = "FinalPattern"

			' The setter has no Try block, so an out-of-range key throws straight to the caller
			' instead of being logged.
			Me.matPatternInfo(nStrength).sPattern = sFinalPattern
		End Set
	End Property


	Public Property FinalDescription(ByVal nStrength As enuPatternPower) As String
		Get
			Const sPROCEDURE_NAME As String = "FinalDescription"
			Dim sVTNativeStack As String = String.Empty

			Try
				FinalDescription = Me.matPatternInfo(nStrength).sDescription

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get
		Set(ByVal sDescription As String)
			Const sPROCEDURE_NAME As String = "FinalDescription"

			Me.matPatternInfo(nStrength).sDescription = sDescription
		End Set
	End Property

	Public Property FinalShortName(ByVal nStrength As enuPatternPower) As String
		Get
			Const sPROCEDURE_NAME As String = "FinalShortName"
			Dim sVTNativeStack As String = String.Empty

			Try
				FinalShortName = Me.matPatternInfo(nStrength).sShortName

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get
		Set(ByVal sFinalShortName As String)
			Const sPROCEDURE_NAME As String = "FinalShortName"

			Me.matPatternInfo(nStrength).sShortName = sFinalShortName
		End Set
	End Property

	Public Property FinalDirection(ByVal nStrength As enuPatternPower) As enuPatternDirection
		Get
			Const sPROCEDURE_NAME As String = "FinalDirection"
			Dim sVTNativeStack As String = String.Empty

			Try
				FinalDirection = Me.matPatternInfo(nStrength).nDirection

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get
		Set(ByVal nFinalDirection As enuPatternDirection)
			Const sPROCEDURE_NAME As String = "FinalDirection"

			Me.matPatternInfo(nStrength).nDirection = nFinalDirection
		End Set
	End Property

	''' <summary>
	''' The nStrength argument chooses the slot, and the value stored is the separate nStrength
	''' field. A slot can therefore hold a strength different from its own key, and Reset sets every
	''' slot's field to enuPatternPowerOff.
	''' </summary>
	Public Property FinalStrength(ByVal nStrength As enuPatternPower) As enuPatternPower
		Get
			Const sPROCEDURE_NAME As String = "FinalStrength"
			Dim sVTNativeStack As String = String.Empty

			Try
				FinalStrength = Me.matPatternInfo(nStrength).nStrength

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get
		Set(ByVal nFinalStrength As enuPatternPower)
			Const sPROCEDURE_NAME As String = "FinalStrength"

			Me.matPatternInfo(nStrength).nStrength = nFinalStrength
		End Set
	End Property

	''' <summary>
	''' After Reset, a date of 1/1/1970 marks a slot that has not been filled since.
	''' </summary>
	Public Property FinalDate(ByVal nStrength As enuPatternPower) As Date
		Get
			Const sPROCEDURE_NAME As String = "FinalDate"
			Dim sVTNativeStack As String = String.Empty

			Try
				FinalDate = Me.matPatternInfo(nStrength).dDate

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get
		Set(ByVal dFinalDate As Date)
			Const sPROCEDURE_NAME As String = "FinalDate"

			Me.matPatternInfo(nStrength).dDate = dFinalDate
		End Set
	End Property

	Public ReadOnly Property GetPatternCollection() As TypePatternInfo()
		Get
			Const sPROCEDURE_NAME As String = "GetPatternCollection"
			Dim sVTNativeStack As String = String.Empty

			Try
				' Returns the field's array object itself, not a copy, so a caller that replaces
				' elements in it changes what this instance's properties return.
				GetPatternCollection = Me.matPatternInfo

			Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sVTNativeStack)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sVTNativeStack, False)
			End Try
		End Get
	End Property

End Class
