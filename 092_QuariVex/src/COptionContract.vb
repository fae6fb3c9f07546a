' Holds one option contract's identity and latest quote, and prices its history against an
' underlying data source. The identity (symbol, underlying, side, strike, expiration, type, unit)
' lives in a COption held as IOption. It is filled either from a symbol in the constructor or from
' an XML Contract element in Load. The quote fields are set by SetData or Load, and Save writes
' them back under the same attribute names Load reads. The Hist* properties take a CNSDPBase and a
' record index, price that record through oDp.OptionData, and keep the results in arrays sized to
' oDp.NumRec. The greek properties depend on CalcStats having filled interest and IV for the same
' record first, which CalcGreeks ensures.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Public Class COptionContract
	Implements IOptionContract

	''' <summary>
	''' The contract's identity. Every Hist* calculation reads side, strike and expiration from
	''' here, so replacing it through Load or the Contract setter changes what later Hist* calls
	''' compute.
	''' </summary>
	Private moContract As IOption

	Public Sub New()
		' Creating the COption here means Contract is set from construction on. The parameterised
		' constructor relies on this.
		moContract = New COption
	End Sub

	''' <summary>
	''' The contract of an option symbol on the underlying sUnderlyingSymbol: its side, strike and
	''' expiration as the symbol spells them.
	''' </summary>
	Public Sub New(ByVal sOptionSymbol As String, ByVal sUnderlyingSymbol As String)
		' Me.New() must run first so moContract exists before its fields are assigned below.
		Me.New()
		Dim bCall As Boolean, sUnderlying As String = Nothing, dExpiration As Date, fStrike As Single

		' Symbol and underlying are stored even when the symbol cannot be parsed. In that case
		' side, expiration and strike keep whatever a new COption starts with.
		moContract.Symbol = sOptionSymbol
		moContract.UnderlyingSymbol = sUnderlyingSymbol
		' The underlying that ParseOptionSymbol extracts into sUnderlying is not used; the
		' caller's sUnderlyingSymbol stays the recorded one.
		If modOptionsUtils.ParseOptionSymbol(sOptionSymbol, bCall, sUnderlying, dExpiration, fStrike) Then
			moContract.Call = bCall
			moContract.ExpirationDate = dExpiration
			moContract.StrikePrice = fStrike
		End If
	End Sub
	''' <summary>
	''' Latest quote snapshot, filled by SetData or Load and written out by Save. The getters below
	''' return these values unchanged.
	''' </summary>
	Private mfBid As Single
	Private mfAsk As Single
	Private mfOpen As Single
	Private mfHigh As Single
	Private mfLow As Single
	Private mfLast As Single
	Private mfVolume As Single
	Private mfOpenInterest As Single
	Private mfPrevClose As Single
	Private mfPrevVolume As Single
	Private mfIV As Single
	Private mfDelta As Single
	Private mfTheta As Single
	Private mfVega As Single
	Private mfGamma As Single
	''' <summary>
	''' Time of the snapshot, exposed as Date and saved as LastUpdated.
	''' </summary>
	Private mdLastUpdated As DateTime

	''' <summary>
	''' Per-record arrays indexed like the records of the CNSDPBase passed to the Hist* properties.
	''' Each is reallocated with ReDim whenever its length differs from oDp.NumRec, which discards
	''' every stored value. For example, going from 250 to 251 records drops all 250 entries and
	''' restarts from zeros.
	''' </summary>
	Private mafHistClose() As Single
	Private mafHistOpen() As Single
	Private mafHistHigh() As Single
	Private mafHistLow() As Single
	Private mafHistIV() As Single
	Private mafHistInterest() As Single
	Private mafHistDelta() As Single
	Private mafHistTheta() As Single
	Private mafHistGamma() As Single

	''' <summary>
	''' Replaces the whole snapshot in one call: nUnit goes onto the contract object and everything
	''' else into the fields above. The Hist* arrays are left untouched.
	''' </summary>
	Public Sub SetData(ByVal nUnit As Integer, ByVal fBid As Single, ByVal fAsk As Single, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fLast As Single, _
		ByVal fPrevClose As Single, ByVal fVolume As Single, ByVal fPrevVolume As Single, ByVal fOpenInterest As Single, ByVal fIV As Single, ByVal fDelta As Single, _
		ByVal fGamma As Single, ByVal fTheta As Single, ByVal fVega As Single, ByVal dLastUpdated As DateTime)

		Const sPROC As String = "COptionContract.SetData"
		Dim sTrace As String = String.Empty

		Try
			moContract.Unit = nUnit
			mfBid = fBid
			mfAsk = fAsk

			mfOpen = fOpen
			mfHigh = fHigh
			mfLow = fLow
			mfLast = fLast
			mfPrevClose = fPrevClose
			mfVolume = fVolume
			mfPrevVolume = fPrevVolume
			mfOpenInterest = fOpenInterest
			mfIV = fIV
			mfDelta = fDelta
			mfGamma = fGamma
			mfTheta = fTheta
			mfVega = fVega
			mdLastUpdated = dLastUpdated

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
		End Try
	End Sub

	Public Property Contract() As IOption Implements IOptionContract.Contract
		Get
			Const sPROC As String = "COptionContract.Contract"
			Dim sTrace As String = String.Empty

			Try
				Return moContract

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				' When the filter accepts an exception, the getter ends without reaching Return,
				' so the caller receives Nothing. In the numeric getters below, the same path
				' yields 0.
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
		Set(ByVal oValue As IOption)
			' Replacing the identity clears none of the per-record arrays. Interest, IV and greek
			' values already filled for the previous contract stay in use for those records,
			' because they are only recomputed when zero.
			moContract = oValue
		End Set
	End Property

	Public ReadOnly Property Bid() As Single Implements IOptionContract.Bid
		Get
			Const sPROC As String = "COptionContract.Bid"
			Dim sTrace As String = String.Empty

			Try
				Return mfBid

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Ask() As Single Implements IOptionContract.Ask
		Get
			Const sPROC As String = "COptionContract.Ask"
			Dim sTrace As String = String.Empty

			Try
				Return mfAsk

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Open() As Single Implements IOptionContract.Open
		Get
			Const sPROC As String = "COptionContract.Open"
			Dim sTrace As String = String.Empty

			Try
				Return mfOpen

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property High() As Single Implements IOptionContract.High
		Get
			Const sPROC As String = "COptionContract.High"
			Dim sTrace As String = String.Empty

			Try
				Return mfHigh

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Low() As Single Implements IOptionContract.Low
		Get
			Const sPROC As String = "COptionContract.Low"
			Dim sTrace As String = String.Empty
			Try
				Return mfLow
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Last() As Single Implements IOptionContract.Last
		Get
			Const sPROC As String = "COptionContract.Last"
			Dim sTrace As String = String.Empty

			Try
				Return mfLast

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Volume() As Single Implements IOptionContract.Volume
		Get
			Const sPROC As String = "COptionContract.Volume"
			Dim sTrace As String = String.Empty

			Try
				Return mfVolume

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property PrevVolume() As Single Implements IOptionContract.PrevVolume
		Get
			Const sPROC As String = "COptionContract.PrevVolume"
			Dim sTrace As String = String.Empty

			Try
				Return mfPrevVolume

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property OpenInterest() As Single Implements IOptionContract.OpenInterest
		Get
			Const sPROC As String = "COptionContract.OpenInterest"
			Dim sTrace As String = String.Empty

			Try
				Return mfOpenInterest

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property PrevClose() As Single Implements IOptionContract.PrevClose
		Get
			Const sPROC As String = "COptionContract.PrevClose"
			Dim sTrace As String = String.Empty

			Try
				Return mfPrevClose
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	''' <summary>
	''' The chain's quote carries no prior high and low: the prior bar is taken at its close.
	''' </summary>
	Public ReadOnly Property PrevHigh() As Single Implements IOptionContract.PrevHigh
		Get
			Return mfPrevClose
		End Get
	End Property

	Public ReadOnly Property PrevLow() As Single Implements IOptionContract.PrevLow
		Get
			' As with PrevHigh, the previous close is returned as the prior low.
			Return mfPrevClose
		End Get
	End Property

	Public ReadOnly Property Change() As Single Implements IOptionContract.Change
		Get
			Const sPROC As String = "COptionContract.Change"
			Dim sTrace As String = String.Empty

			Try
				' A zero last or previous close is treated as missing data and gives 0. Otherwise,
				' for example, a last of 2.50 and a previous close of 2.00 give 0.50.
				If (mfLast <> 0) And (mfPrevClose <> 0) Then
					Return mfLast - mfPrevClose
				Else
					Return 0
				End If

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property ChangePct() As Single Implements IOptionContract.ChangePct
		Get
			Const sPROC As String = "COptionContract.ChangePct"
			Dim sTrace As String = String.Empty

			Try
				' The same guard as Change also keeps the division away from a zero previous
				' close. A last of 2.50 against a previous close of 2.00 gives (0.50 / 2.00) * 100
				' = 25.
				If (mfLast <> 0) And (mfPrevClose <> 0) Then
					Return (mfLast - mfPrevClose) / mfPrevClose * 100
				Else
					Return 0
				End If

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property IV() As Single Implements IOptionContract.IV
		Get
			Const sPROC As String = "COptionContract.IV"
			Dim sTrace As String = String.Empty

			Try
				Return mfIV

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Delta() As Single Implements IOptionContract.Delta
		Get
			Const sPROC As String = "COptionContract.Delta"
			Dim sTrace As String = String.Empty

			Try
				Return mfDelta

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Gamma() As Single Implements IOptionContract.Gamma
		Get
			Const sPROC As String = "COptionContract.Gamma"
			Dim sTrace As String = String.Empty

			Try
				Return mfGamma

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Theta() As Single Implements IOptionContract.Theta
		Get
			Const sPROC As String = "COptionContract.Theta"
			Dim sTrace As String = String.Empty

			Try
				Return mfTheta

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property Vega() As Single Implements IOptionContract.Vega
		Get
			Const sPROC As String = "COptionContract.Vega"
			Dim sTrace As String = String.Empty

			Try
				Return mfVega

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	''' <summary>
	''' Returns the snapshot time set by SetData or Load, not the expiration.
	''' </summary>
	Public ReadOnly Property [Date]() As Date Implements IOptionContract.Date
		Get
			Const sPROC As String = "COptionContract.Date"
			Dim sTrace As String = String.Empty

			Try
				Return mdLastUpdated

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	''' <summary>
	''' For records dated before expiration, the value is recomputed on every call and stored.
	''' Records on or after expiration are not priced and return what the array already holds, which
	''' is 0 after a fresh ReDim.
	''' </summary>
	Public ReadOnly Property HistHigh(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistHigh
		Get
			Const sPROC As String = "COptionContract.HistHigh"
			Dim sTrace As String = String.Empty
			Try
				If (mafHistHigh Is Nothing) OrElse (mafHistHigh.Length <> oDp.NumRec) Then
					ReDim mafHistHigh(0 To oDp.NumRec - 1)
				End If

				If (oDp.Date(nRec) < moContract.ExpirationDate) Then
					' A call's value rises with the underlying, so its high is priced from the
					' underlying's high. A put's value rises as the underlying falls, so its high
					' is priced from the underlying's low.
					If moContract.Call Then
						mafHistHigh(nRec) = oDp.OptionData.OptionPrice(oDp.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.High(nRec))
					Else
						mafHistHigh(nRec) = oDp.OptionData.OptionPrice(oDp.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.Low(nRec))
					End If
				End If
				Return mafHistHigh(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	''' <summary>
	''' Prices the most recent record's close through OptionPriceEx. Unlike the Hist* properties, it
	''' does no expiration check and stores nothing.
	''' </summary>
	Public ReadOnly Property TheoreticalLast(ByVal oDp As CNSDPBase) As Single Implements IOptionContract.TheoreticalLast
		Get
			Const sPROC As String = "COptionContract.TheoreticalLast"
			Dim sTrace As String = String.Empty
			Try
				Dim lIndex As Integer = oDp.NumRec - 1
				' With no records, NumRec - 1 is -1, so 0 is returned instead of indexing the data
				' source.
				If (lIndex < 0) Then
					Return 0
				End If
				Return oDp.OptionData.OptionPriceEx(oDp.Date(oDp.NumRec - 1), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.Close(lIndex))
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistClose(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistClose
		Get
			Const sPROC As String = "COptionContract.HistClose"
			Dim sTrace As String = String.Empty

			Try
				' Uses the same sizing and expiration rule as HistHigh. No side switch is needed
				' because the underlying's close maps to the option's close for calls and puts
				' alike.
				If (mafHistClose Is Nothing) OrElse (mafHistClose.Length <> oDp.NumRec) Then
					ReDim mafHistClose(0 To oDp.NumRec - 1)
				End If

				If (oDp.Date(nRec) < moContract.ExpirationDate) Then
					mafHistClose(nRec) = oDp.OptionData.OptionPrice(oDp.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.Close(nRec))
				End If
				Return mafHistClose(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistLow(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistLow
		Get
			Const sPROC As String = "COptionContract.HistLow"
			Dim sTrace As String = String.Empty

			Try
				If (mafHistLow Is Nothing) OrElse (mafHistLow.Length <> oDp.NumRec) Then
					ReDim mafHistLow(0 To oDp.NumRec - 1)
				End If

				If (oDp.Date(nRec) < moContract.ExpirationDate) Then
					' Mirror of HistHigh: a call's lowest value comes from the underlying's low, a
					' put's from the underlying's high.
					If (moContract.Call = True) Then
						mafHistLow(nRec) = oDp.OptionData.OptionPrice(oDp.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.Low(nRec))
					Else
						mafHistLow(nRec) = oDp.OptionData.OptionPrice(oDp.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.High(nRec))
					End If
				End If
				Return mafHistLow(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistOpen(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistOpen
		Get
			Const sPROC As String = "COptionContract.HistOpen"
			Dim sTrace As String = String.Empty

			Try
				' The open maps open to open for either side, as the close does in HistClose.
				If (mafHistOpen Is Nothing) OrElse (mafHistOpen.Length <> oDp.NumRec) Then
					ReDim mafHistOpen(0 To oDp.NumRec - 1)
				End If

				If (oDp.Date(nRec) < moContract.ExpirationDate) Then
					mafHistOpen(nRec) = oDp.OptionData.OptionPrice(oDp.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDp.Open(nRec))
				End If
				Return mafHistOpen(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistInterest(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistInterest
		Get
			Const sPROC As String = "COptionContract.HistInterest"
			Dim sTrace As String = String.Empty

			Try
				' CalcStats must run first. It sizes mafHistInterest to NumRec and fills entry
				' nRec, so the read on the next line depends on it.
				CalcStats(oDp, nRec)
				Return mafHistInterest(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistIV(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistIV
		Get
			Const sPROC As String = "COptionContract.HistIV"
			Dim sTrace As String = String.Empty

			Try
				' Shares CalcStats with HistInterest, so whichever of the two is asked first fills
				' both values for the record.
				CalcStats(oDp, nRec)
				Return mafHistIV(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistDelta(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistDelta
		Get
			Const sPROC As String = "COptionContract.HistDelta"
			Dim sTrace As String = String.Empty

			Try
				' CalcGreeks fills delta, gamma and theta together, so asking for any one of them
				' computes all three for the record. HistGamma and HistTheta below follow the same
				' path.
				CalcGreeks(oDp, nRec)
				Return mafHistDelta(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistGamma(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistGamma
		Get
			Const sPROC As String = "COptionContract.HistGamma"
			Dim sTrace As String = String.Empty

			Try
				CalcGreeks(oDp, nRec)
				Return mafHistGamma(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	Public ReadOnly Property HistTheta(ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Single Implements IOptionContract.HistTheta
		Get
			Const sPROC As String = "COptionContract.HistTheta"
			Dim sTrace As String = String.Empty

			Try
				CalcGreeks(oDp, nRec)
				Return mafHistTheta(nRec)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
			End Try
		End Get
	End Property

	''' <summary>
	''' Rebuilds the contract from a Contract element. It returns False when the Symbol attribute
	''' cannot be parsed, and then the quote fields keep their previous values. It also returns
	''' False when the filter catches an exception.
	''' </summary>
	Public Function Load(ByVal xmlNode As System.Xml.XmlNode, ByVal sUnderlyingSymbol As String) As Boolean
		Const sPROC As String = "COptionContract.Load"
		Dim bResult As Boolean
		Dim sTrace As String = String.Empty

		Try
			' A fresh COption keeps no identity from the previous contract. The interest, IV and
			' greek arrays are cleared because CalcStats and CalcGreeks only recompute zero
			' entries and would otherwise return the old contract's values. The price arrays are
			' recomputed on each call for unexpired records.
			moContract = New COption
			mafHistInterest = Nothing
			mafHistIV = Nothing
			mafHistDelta = Nothing
			mafHistGamma = Nothing
			mafHistTheta = Nothing
			moContract.Symbol = GetXMLValue(xmlNode, "@Symbol")

			' Side, expiration and strike are written straight into the contract. Nothing is
			' passed for the underlying, which comes from sUnderlyingSymbol below.
			If (Not ParseOptionSymbol(moContract.Symbol, moContract.Call, Nothing, moContract.ExpirationDate, moContract.StrikePrice)) Then
				bResult = False
			Else
				' The option type is derived from the expiration date alone.
				moContract.Type = DetermineOptionType(moContract.ExpirationDate)
				moContract.UnderlyingSymbol = sUnderlyingSymbol
				' These attribute names must match the ones Save writes. Save stores only Symbol
				' for identity, because side, strike, expiration and type are re-derived from it
				' above.
				moContract.Unit = StringToIntegerUS(GetXMLValue(xmlNode, "@Unit"))

				' Read with the US date helper, pairing with DateFormatToUS in Save.
				mdLastUpdated = DateStringToUS(GetXMLValue(xmlNode, "@LastUpdated"))

				mfAsk = StringToNumericUS(GetXMLValue(xmlNode, "@Ask"))
				mfBid = StringToNumericUS(GetXMLValue(xmlNode, "@Bid"))
				mfOpen = StringToNumericUS(GetXMLValue(xmlNode, "@Open"))
				mfHigh = StringToNumericUS(GetXMLValue(xmlNode, "@High"))
				mfLow = StringToNumericUS(GetXMLValue(xmlNode, "@Low"))
				mfLast = StringToNumericUS(GetXMLValue(xmlNode, "@Last"))
				mfPrevClose = StringToNumericUS(GetXMLValue(xmlNode, "@PrevClose"))
				mfVolume = StringToNumericUS(GetXMLValue(xmlNode, "@Volume"))
				mfPrevVolume = StringToNumericUS(GetXMLValue(xmlNode, "@PrevVolume"))
				mfOpenInterest = StringToNumericUS(GetXMLValue(xmlNode, "@OpenInterest"))
				mfIV = StringToNumericUS(GetXMLValue(xmlNode, "@IV"))
				mfDelta = StringToNumericUS(GetXMLValue(xmlNode, "@Delta"))
				mfGamma = StringToNumericUS(GetXMLValue(xmlNode, "@Gamma"))
				mfTheta = StringToNumericUS(GetXMLValue(xmlNode, "@Theta"))
				mfVega = StringToNumericUS(GetXMLValue(xmlNode, "@Vega"))
				bResult = True
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
		End Try

		Return bResult
	End Function

	''' <summary>
	''' Writes one Contract element whose attributes are exactly those Load reads back. Numbers and
	''' the date go through the US formatting helpers that Load's parsers pair with. Underlying,
	''' side, strike and expiration are not written.
	''' </summary>
	Public Sub Save(ByVal xmlWriter As System.Xml.XmlTextWriter)
		Const sPROC As String = "COptionContract.Save"
		Dim sTrace As String = String.Empty

		Try
			With xmlWriter
				XMLNewLine(xmlWriter, 2)
				.WriteStartElement("Contract")
				.WriteAttributeString("Symbol", moContract.Symbol)
				.WriteAttributeString("LastUpdated", DateFormatToUS(mdLastUpdated))

				.WriteAttributeString("Unit", NumericToUS(moContract.Unit))
				.WriteAttributeString("Ask", NumericToUS(mfAsk))
				.WriteAttributeString("Bid", NumericToUS(mfBid))
				.WriteAttributeString("Open", NumericToUS(mfOpen))
				.WriteAttributeString("High", NumericToUS(mfHigh))
				.WriteAttributeString("Low", NumericToUS(mfLow))
				.WriteAttributeString("Last", NumericToUS(mfLast))
				.WriteAttributeString("PrevClose", NumericToUS(mfPrevClose))
				.WriteAttributeString("Volume", NumericToUS(mfVolume))
				.WriteAttributeString("PrevVolume", NumericToUS(mfPrevVolume))
				.WriteAttributeString("OpenInterest", NumericToUS(mfOpenInterest))
				.WriteAttributeString("IV", NumericToUS(mfIV))
				.WriteAttributeString("Delta", NumericToUS(mfDelta))
				.WriteAttributeString("Gamma", NumericToUS(mfGamma))
				.WriteAttributeString("Theta", NumericToUS(mfTheta))
				.WriteAttributeString("Vega", NumericToUS(mfVega))
				XMLNewLine(xmlWriter, 2)
				.WriteEndElement()
			End With

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace)
		End Try
	End Sub

	''' <summary>
	''' Sizes the three greek arrays to NumRec, then, for unexpired records only, computes delta,
	''' gamma and theta in one call when any of them is zero. Zero serves as "not yet computed", so
	''' a record whose theta comes out exactly 0 is recomputed on every call. Expired records stay
	''' 0, so HistDelta, HistGamma and HistTheta return 0 for them.
	''' </summary>
	Private Sub CalcGreeks(ByVal oDp As CNSDPBase, ByVal nRec As Integer)
		If (mafHistDelta Is Nothing) OrElse (mafHistDelta.Length <> oDp.NumRec) Then
			ReDim mafHistDelta(0 To oDp.NumRec - 1)
		End If

		If (mafHistGamma Is Nothing) OrElse (mafHistGamma.Length <> oDp.NumRec) Then
			ReDim mafHistGamma(0 To oDp.NumRec - 1)
		End If

		If (mafHistTheta Is Nothing) OrElse (mafHistTheta.Length <> oDp.NumRec) Then
			ReDim mafHistTheta(0 To oDp.NumRec - 1)
		End If

		With moContract
			If oDp.Date(nRec) < .ExpirationDate Then
				' Must come before the greek calculation, because the record's interest rate and
				' IV are its inputs.
				CalcStats(oDp, nRec)
				If (mafHistDelta(nRec) = 0) OrElse (mafHistGamma(nRec) = 0) OrElse (mafHistTheta(nRec) = 0) Then
					' Prices against the underlying's close for the record, with interest and IV
					' taken from the arrays CalcStats just filled for the same index.
					OptionCalculateDeltaGammaTheta(.Call, oDp.Close(nRec), .StrikePrice, mafHistInterest(nRec), mafHistIV(nRec), oDp.Date(nRec), .ExpirationDate, mafHistDelta(nRec), mafHistGamma(nRec), mafHistTheta(nRec))
				End If
			End If
		End With
	End Sub

	''' <summary>
	''' Sizes the interest and IV arrays to NumRec. For an unexpired record, it asks
	''' OptionData.GetOptionStats for both values at the underlying's close, but only while either
	''' is still zero. So a record is normally fetched once and later calls reuse the stored pair.
	''' Records on or after expiration keep 0 in both arrays.
	''' </summary>
	Private Sub CalcStats(ByVal oDP As CNSDPBase, ByVal nRec As Integer)
		If (mafHistInterest Is Nothing) OrElse (mafHistInterest.Length <> oDP.NumRec) Then
			ReDim mafHistInterest(0 To oDP.NumRec - 1)
		End If
		If (mafHistIV Is Nothing) OrElse (mafHistIV.Length <> oDP.NumRec) Then
			ReDim mafHistIV(0 To oDP.NumRec - 1)
		End If
		If (oDP.Date(nRec) < moContract.ExpirationDate) Then
			If (mafHistInterest(nRec) = 0) OrElse (mafHistIV(nRec) = 0) Then
				oDP.OptionData.GetOptionStats(oDP.Date(nRec), moContract.Call, moContract.StrikePrice, moContract.ExpirationDate, oDP.Close(nRec), mafHistInterest(nRec), mafHistIV(nRec))
			End If
		End If
	End Sub
End Class
