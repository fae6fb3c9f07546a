' Turns a day's price, volume and pivot data into a lookup key, one character per configured
' factor, and finds the first matching record in a binary knowledge base. The constructor runs
' first. It reads the factor list and bucket bounds from the INI file and, when a knowledge-base
' file is given, loads its records into matKBUnit. A caller then fills an ARM2_PivotPoint with
' GetPivotPionts and passes it to CalcKey. It hands the resulting key to FetchRecord, which picks
' the kind from system, signal and term and returns the statistics of the first record that
' matches and meets the TypeKBLookup minimums.
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ControlChars
Imports ZenveLor.modOTError
Imports VelnoMex.CIni
Imports VelnoMex.modAppUtils
Friend Class CARM2KB

	''' <summary>
	''' Highest slot index in each row of ARM2_PivotPoint; slot 0 holds today, so up to ten pivots
	''' can follow it.
	''' </summary>
	Const MAXNUM_PIVOTPOINT As Integer = 10
	''' <summary>
	''' Number of factor positions in each stored record; LoadFromFile consumes this many factor
	''' numbers for every record, whatever the key length.
	''' </summary>
	Const MAXNUM_ACT_FACTORS As Short = 8
	''' <summary>
	''' Kinds per commodity: IndexOfKB maps 71 system names to blocks of four (two signals times two
	''' terms), and 71 × 4 = 284.
	''' </summary>
	Const MAXNUM_KINDS_KB As Integer = 284
	''' <summary>
	''' The constructor reads factors from the ARM2 section when a knowledge-base file is given and
	''' from ARM2REL3 when it is not.
	''' </summary>
	Const INI_SECT_ARM2 As String = "ARM2"
	Const INI_SECT_ARM2R3 As String = "ARM2REL3"
	Public Const ARM2SYSTERM As ZenveLor.enuTerm = ZenveLor.enuTerm.enuTermMedium
	''' <summary>
	''' As a TypeKBLookup threshold this lets a FetchRecord check pass for any record value of -999
	''' or more, since each check only fails when the value is below the threshold.
	''' </summary>
	Public Const KBLookupDisabled As Integer = -999


	''' <summary>
	''' One configured factor parsed from a KEYn value. The meaning of nPoint depends on enuType: it
	''' is a pivot slot for retracement, angle and channel, a cycle count for cycle, and a bar
	''' offset or bar count for daily types. Range holds the ascending bucket bounds from RANGEn and
	''' stays Nothing without a knowledge-base file.
	''' </summary>
	Private Structure KeyFactor

		Dim nPoint As Short
		Dim enuType As enuFactorType
		Dim enuTerm As ZenveLor.enuTerm
		Dim sName As String
		Dim Range() As Double

	End Structure

	Private Enum enuDirection

		enuDirectionForward
		enuDirectionBackward
		''' <summary>
		''' Stored as the type of slot 0 (today); code that tests only for a valley treats this
		''' value like a peak.
		''' </summary>
		enuDirectionUndefined = 999

	End Enum

	Private Enum enuFactorType As Short

		enuFactorTypeRetracement = 1
		enuFactorTypeTrendAngle = 2
		enuFactorTypeChannel = 3
		enuFactorTypeCycle = 4
		enuFactorTypePrice = 5
		enuFactorTypePeriod = 6
		enuFactorTypeBolWidth = 9
		enuFactorTypeTriangle = 10
		enuFactorTypeMovAvg = 11
		enuFactorTypeDreTracemenOfClose = 12
		enuFactorTypeDailyDataDiff = 13
		enuFactorTypeDailyBarProb = 14
		enuFactorTypeDailyBarPattern = 15
		enuFactorTypeDreTracemenOfHigh = 16
		enuFactorTypeDreTracemenOfLow = 17
		enuFactorTypeDreTracemenOfOpen = 18
		enuFactorTypeDayOfWeek = 19
		enuFactorTypeVolumeRetracement = 21
		enuFactorTypeVolumeDirection = 22

	End Enum


	''' <summary>
	''' Types stored in ARM2_PivotPoint.anType from slot 1 on; GetPivotPionts keeps them
	''' alternating.
	''' </summary>
	Public Enum enuPivotType As Short

		enuPivotTypePeak
		enuPivotTypeValley

	End Enum

	''' <summary>
	''' One knowledge-base record. Key holds the bucket letters it requires, and nAct holds, for
	''' each letter, the 1-based position in maoFactor of the factor that letter is compared with.
	''' The remaining fields are gain and loss statistics that FetchRecord both filters on and
	''' returns.
	''' </summary>
	Public Structure TypeKBUnit

		Dim Key() As Char
		Dim nAct() As Short
		Dim fGainMean As Single
		Dim nGainHits As Short
		Dim fGainDevs As Single
		Dim fLossMean As Single
		Dim nLossHits As Short
		Dim fLossDevs As Single

		''' <summary>
		''' The record layout is 8 characters, 8 Int16 factor numbers, then Single, Int16 and Single
		''' for gain and the same for loss; with single-byte characters that is 44 bytes. The factor
		''' numbers are consumed even after the key ends, so the next record always starts at the
		''' right offset.
		''' </summary>
		Public Sub LoadFromFile(ByVal oBinaryReader As BinaryReader)

			Dim sErrDesc As String = String.Empty

			Try

				' ReadChars replaces Key with its own array; nAct keeps eight slots until a NUL
				' shortens it.
				ReDim Key(7), nAct(7)

				Key = oBinaryReader.ReadChars(8)

				Dim nNdxAct As Integer
				For nNdxAct = 0 To MAXNUM_ACT_FACTORS - 1

					If nNdxAct < Key.GetLength(0) Then

						' A NUL character ends the key. Key and nAct are cut to the positions
						' before it, and the factor number at this position is still read and
						' dropped. A NUL in the first position leaves both arrays empty, which
						' FetchRecord treats as no match.
						If Key(nNdxAct) = Chr(0) Then

							ReDim Preserve Key(nNdxAct - 1)
							ReDim Preserve nAct(nNdxAct - 1)
							oBinaryReader.ReadInt16()

						Else

							nAct(nNdxAct) = oBinaryReader.ReadInt16()

						End If

					Else

						' Positions after a truncation land here, so eight Int16 values are read
						' per record in every case.
						oBinaryReader.ReadInt16()

					End If

				Next

				fGainMean = oBinaryReader.ReadSingle()
				nGainHits = oBinaryReader.ReadInt16()
				fGainDevs = oBinaryReader.ReadSingle()

				fLossMean = oBinaryReader.ReadSingle()
				nLossHits = oBinaryReader.ReadInt16()
				fLossDevs = oBinaryReader.ReadSingle()

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrDesc)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)

			End Try

		End Sub

	End Structure
	''' <summary>
	''' Records indexed by commodity row and kind (0 to 283). Each cell is an array of records in
	''' file order, or Nothing when the INI gives no count for that kind.
	''' </summary>
	Private matKBUnit(,)() As TypeKBUnit

	''' <summary>
	''' One canned accuracy level of a knowledge base (or the custom one): the file and section it
	''' was read from and the minimums a record must reach. CBlockARM2R2 fills these from the model
	''' file and from its saved settings; KBLookupDisabled (-999) marks "no minimum".
	''' </summary>
	Public Structure TypeKBLookup

		Public sKBFile As String
		Public sKBSection As String
		''' <summary>
		''' Minimum percentage of gain hits among gain plus loss hits, checked in FetchRecord.
		''' </summary>
		Public nMinAdvisor As Integer
		''' <summary>
		''' Minimum number of gain hits a record must have.
		''' </summary>
		Public nMinHits As Integer
		''' <summary>
		''' Minimum value of a record's gain mean minus its gain deviation.
		''' </summary>
		Public fMinDeviation As Single
		''' <summary>
		''' Minimum value of a record's gain mean plus its loss mean.
		''' </summary>
		Public fMinRewardRisk As Single

	End Structure

	''' <summary>
	''' The canned accuracy levels of this knowledge base: the section names of its model file
	''' that hold them (see CCannedARM), in name order. Empty until CCannedARM fills it.
	''' </summary>
	Public ReadOnly Property Sections As CSectionList
		Get
			Return moSections
		End Get
	End Property
	Private ReadOnly moSections As New CSectionList

	''' <summary>
	''' Section names kept sorted (case-insensitively), read by position: GetLength(0) is the
	''' count, GetKey(i) the i-th name.
	''' </summary>
	Public Class CSectionList
		''' <summary>
		''' Because the set is case-insensitive, adding a name that differs only in case from one
		''' already present changes nothing; positions shift as names are added.
		''' </summary>
		Private ReadOnly mcolNames As New Generic.SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)

		Public Sub Add(ByVal sName As String)
			mcolNames.Add(sName)
		End Sub

		Public Function GetLength(ByVal nDimension As Integer) As Integer
			If nDimension <> 0 Then Throw New IndexOutOfRangeException()
			Return mcolNames.Count
		End Function

		Public Function GetKey(ByVal nIndex As Integer) As String
			' ElementAt walks the set from its start, so each call takes time proportional to
			' nIndex; an index outside 0 to count minus 1 throws.
			Return mcolNames.ElementAt(nIndex)
		End Function
	End Class

	''' <summary>
	''' Holds, per term, an alternating chain of pivot bar indexes going back from today.
	''' GetPivotPionts fills one term's row, and GetKeyOfRetracement, GetKeyOfCycle and
	''' GetKeyofChannel read it by slot number.
	''' </summary>
	Public Class ARM2_PivotPoint

		' One row per term (short, medium, long); slots 0 to MAXNUM_PIVOTPOINT per row.
		Public anFound(ZenveLor.enuTerm.enuTermLong) As Integer
		Public anPoint(ZenveLor.enuTerm.enuTermLong, MAXNUM_PIVOTPOINT) As Integer
		Public anType(ZenveLor.enuTerm.enuTermLong, MAXNUM_PIVOTPOINT) As Integer

		''' <summary>
		''' Treats anPPivots(i) and anVPivots(i) as the bar indexes of a peak and a valley as seen
		''' from bar i, and only reads them. Slot 0 gets today, and slots 1 and 2 get the peak and
		''' valley SeekPivot finds, the later bar first. The loop then walks back and extends the
		''' chain.
		''' </summary>
		Public Sub GetPivotPionts(ByVal nToday As Integer, ByVal nEnd As Integer, ByVal afClose() As Single, _
				ByVal afHigh() As Single, ByVal afLow() As Single, ByRef anPPivots() As Integer, _
				ByRef anVPivots() As Integer, ByVal enuTerm As ZenveLor.enuTerm)

			Dim sErrDesc As String = String.Empty

			Try

				Dim nPPivot, nVPivot, nPoint As Integer
				Dim bFound As Boolean
				nPPivot = 0
				nVPivot = 0
				nPoint = 0

				bFound = False
				' Slot 0 is today with an undefined type, so every other slot is counted back from
				' it.
				anType(CShort(enuTerm), 0) = enuDirection.enuDirectionUndefined
				anPoint(CShort(enuTerm), 0) = nToday
				nPPivot = SeekPivot(enuPivotType.enuPivotTypePeak, _
							enuDirection.enuDirectionBackward, _
							afClose, afHigh, afLow, nToday, nEnd, _
							anPPivots, anVPivots, enuTerm)
				nVPivot = SeekPivot(enuPivotType.enuPivotTypeValley, _
							enuDirection.enuDirectionBackward, _
							afClose, afHigh, afLow, nToday, nEnd, _
							anPPivots, anVPivots, enuTerm)

				' If either search found nothing or both returned the same bar, the method returns
				' with slots 1 and 2 and anFound for this term left as they were.
				If (nPPivot = 0 Or nVPivot = 0 Or nPPivot = nVPivot) Then Return

				' A higher bar index is more recent, so it takes slot 1. Example: peak at bar 95
				' and valley at bar 96 put the valley in slot 1 and the peak in slot 2.
				If (nPPivot > nVPivot) Then

					anType(CShort(enuTerm), 1) = CInt(enuPivotType.enuPivotTypePeak)
					anPoint(CShort(enuTerm), 1) = nPPivot
					anType(CShort(enuTerm), 2) = CInt(enuPivotType.enuPivotTypeValley)
					anPoint(CShort(enuTerm), 2) = nVPivot

				Else

					anType(CShort(enuTerm), 1) = CInt(enuPivotType.enuPivotTypeValley)
					anPoint(CShort(enuTerm), 1) = nVPivot
					anType(CShort(enuTerm), 2) = CInt(enuPivotType.enuPivotTypePeak)
					anPoint(CShort(enuTerm), 2) = nPPivot

				End If

				anFound(CShort(enuTerm)) = 2

				' Each bar from today back to 0 can add one pivot, but only one of the opposite
				' type to the last slot and strictly earlier than it. Slot numbers therefore rise
				' as bar indexes fall. Example: last slot a peak at bar 80 and a valley entry of
				' 72 append a valley at 72; after that, only a peak entry below 72 is accepted.
				For nPoint = nToday To 0 Step -1

					nPPivot = anPPivots(nPoint)
					nVPivot = anVPivots(nPoint)
					bFound = False

					' The limit is tested before appending, so the chain stops once slot 10 is
					' filled; a negative entry in either array also ends the walk.
					If anFound(CShort(enuTerm)) >= MAXNUM_PIVOTPOINT Then Return
					If nPPivot < 0 Or nVPivot < 0 Then Return

					If anType(CShort(enuTerm), anFound(CShort(enuTerm))) = enuPivotType.enuPivotTypePeak Then

						If nVPivot < anPoint(CShort(enuTerm), anFound(CShort(enuTerm))) Then

							anFound(CShort(enuTerm)) = anFound(CShort(enuTerm)) + 1
							anType(CShort(enuTerm), anFound(CShort(enuTerm))) = enuPivotType.enuPivotTypeValley
							anPoint(CShort(enuTerm), anFound(CShort(enuTerm))) = nVPivot
							bFound = True

						End If

					End If

					If Not bFound Then

						If anType(CShort(enuTerm), anFound(CShort(enuTerm))) = enuPivotType.enuPivotTypeValley Then

							If nPPivot < anPoint(CShort(enuTerm), anFound(CShort(enuTerm))) Then

								anFound(CShort(enuTerm)) = anFound(CShort(enuTerm)) + 1
								anType(CShort(enuTerm), anFound(CShort(enuTerm))) = enuPivotType.enuPivotTypePeak
								anPoint(CShort(enuTerm), anFound(CShort(enuTerm))) = nPPivot

							End If

						End If

					End If

				Next

			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrDesc)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrDesc, False)

			End Try

		End Sub

		''' <summary>
		''' Returns a bar index, or 0 for none, so bar 0 can never be reported as a pivot.
		''' </summary>
		Private Function SeekPivot(ByVal PivoType As enuPivotType, _
									ByVal enuDir As enuDirection, _
									ByVal afClose() As Single, _
									ByVal afhigh() As Single, _
									ByVal afLow() As Single, _
									ByVal nStart As Integer, _
									ByVal nEnd As Integer, _
									ByVal anPPivots() As Integer, _
									ByVal anVPivots() As Integer, _
									ByVal EnuTerm As ZenveLor.enuTerm) _
									As Integer

			Dim ndx As Integer = 0
			Dim n As Integer
			Dim PPoint, VPoint, STARTPoint, nReturnPivot As Integer
			Dim PPert, VPert, PertLimit As Integer
			STARTPoint = 0
			VPoint = 0
			nReturnPivot = 0
			n = 0
			PPert = 0
			VPert = 0
			PertLimit = 0

			' A term whose numeric value is outside 0 to 2 yields 0 at once.
			If EnuTerm < 0 Or EnuTerm > 2 Then Return 0

			If enuDir = CARM2KB.enuDirection.enuDirectionForward Then

				If PivoType = enuPivotType.enuPivotTypePeak Then
					STARTPoint = nStart + 1
				ElseIf PivoType = enuPivotType.enuPivotTypeValley Then
					VPoint = nStart + 1
				End If

				' The forward search returns the first array entry, scanning bars after nStart,
				' that points strictly after nStart and no later than nEnd.
				For ndx = nStart + 1 To nEnd
					If PivoType = enuPivotType.enuPivotTypePeak Then
						PPoint = anPPivots(ndx)
					Else
						PPoint = anVPivots(ndx)
					End If
					If PPoint > nStart And PPoint <= nEnd Then Return PPoint
				Next
				Return 0

			ElseIf enuDir = enuDirection.enuDirectionBackward Then

				' The backward search starts from the entries stored for nStart, and both must be
				' positive.
				PPoint = anPPivots(nStart)
				VPoint = anVPivots(nStart)
				If PPoint <= 0 Or VPoint <= 0 Then Return 0


				' Minimum whole-percent move against the close at nStart that a bar needs to
				' replace the pivot taken from the arrays: 3 for short, 5 for medium and 8 for
				' long terms.
				Select Case EnuTerm
					Case ZenveLor.enuTerm.enuTermShort
						PertLimit = 3
					Case ZenveLor.enuTerm.enuTermMedium
						PertLimit = 5
					Case ZenveLor.enuTerm.enuTermLong
						PertLimit = 8

				End Select

				' When the peak entry is the more recent one, the peak is returned as is. A valley
				' is then sought only in bars after that peak, taking the low furthest below the
				' close at nStart, at least PertLimit percent, with ties going to the earlier bar.
				' Example: medium term, close 100, lows 94 at bar 97 and 93 at bar 96 give 6 and
				' then 7, so bar 96 is returned. With no qualifying bar, the array's valley is
				' returned.
				If PPoint > VPoint Then
					If PivoType = enuPivotType.enuPivotTypePeak Then
						Return PPoint
					Else
						For ndx = nStart - 1 To PPoint + 1 Step -1
							If afClose(nStart) <> 0 Then
								' CInt rounds half to even, so a 4.5 percent move counts as 4.
								VPert = CInt(100 * (afClose(nStart) - afLow(ndx)) / afClose(nStart))
								If VPert >= PertLimit Then
									VPoint = ndx
									PertLimit = VPert
								End If
							End If
						Next
						Return VPoint
					End If
				Else
					If PivoType = enuPivotType.enuPivotTypeValley Then
						Return VPoint
					Else
						' Mirror of the valley case: a peak is sought in bars after the valley,
						' taking the high furthest above the close at nStart.
						For ndx = nStart - 1 To VPoint + 1 Step -1
							If afClose(nStart) <> 0 Then
								PPert = CInt(100.0 * (afhigh(ndx) - afClose(nStart)) / afClose(nStart))
								If PPert >= PertLimit Then
									PPoint = ndx
									PertLimit = PPert
								End If
							End If
						Next
						Return PPoint
					End If
				End If

			Else
				Return 0
			End If
		End Function

	End Class
	''' <summary>
	''' Parallel to maoFactor: KeyString(i) is factor i's bucket character and KeyValue(i) its raw
	''' value, as filled by CalcKey.
	''' </summary>
	Public Class ARM2_CalcKeyOutput

		Public KeyString() As Char
		Public KeyValue() As Double

	End Class
	''' <summary>
	''' Statistics of the record FetchRecord accepted, all zero when none was accepted, in which
	''' case skbInfo stays Nothing.
	''' </summary>
	Public Class ARM2_KBOutput

		Public fGMean As Single
		Public nGHits As Short
		Public fGDevs As Single
		Public fLMean As Single
		Public nLHits As Short
		Public fLDevs As Single
		Public skbInfo As String

	End Class
	Private maoFactor() As KeyFactor


	''' <summary>
	''' Builds maoFactor from the INI file in order, then, with a knowledge-base file, the bucket
	''' ranges and the in-memory records; any configuration error throws, so a constructed object
	''' has a complete factor list.
	''' </summary>
	Public Sub New(ByVal sIniFile As String, ByVal sKBFile As String)

		Dim ndx, ndx2 As Integer
		Dim sKey, sFactVal, sErr As String
		Dim sSect As String
		Dim sRange() As String

		' Without a knowledge-base file no ranges are loaded, so every Range stays Nothing and
		' CalcBucket returns a space for each factor.
		sSect = CStr(IIf(sKBFile = "", INI_SECT_ARM2R3, INI_SECT_ARM2))
		ndx = 0
		ndx2 = 0

		If sIniFile = "" Then Throw New Exception("A ini file was not specified.")

		ReDim maoFactor(-1)

		' KEY1, KEY2 and so on are read until the first missing or empty value, so a gap in the
		' numbering ends the list.
		sKey = "KEY1"
		sFactVal = LoadStringFromIni(sIniFile, sSect, sKey, "")
		ndx = 1

		While sFactVal <> ""

			' The array grows by one element per factor; maoFactor(ndx - 1) is that new element
			' because ndx counts from 1.
			ReDim Preserve maoFactor(maoFactor.GetLength(0))
			maoFactor(ndx - 1).sName = sFactVal

			' Exact names PRC and PERIOD and any name containing DATE come first. Otherwise the
			' first letter picks a term (S, M, L) or a daily factor (D). For example, MR2 becomes
			' a medium-term retracement with nPoint 3, and DT4 a daily bar pattern over 4 bars.
			If sFactVal = "PRC" Then

				maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypePrice

			ElseIf sFactVal = "PERIOD" Then

				maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypePeriod

			ElseIf InStr(sFactVal, "DATE") <> 0 Then

				maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDayOfWeek

			Else

				Select Case sFactVal.Chars(0)

					Case "S"c

						maoFactor(ndx - 1).enuTerm = ZenveLor.enuTerm.enuTermShort
						If Not SetupTermType(maoFactor(ndx - 1), sIniFile, sFactVal) Then Return

					Case "M"c

						maoFactor(ndx - 1).enuTerm = ZenveLor.enuTerm.enuTermMedium
						If Not SetupTermType(maoFactor(ndx - 1), sIniFile, sFactVal) Then Return

					Case "L"c

						maoFactor(ndx - 1).enuTerm = ZenveLor.enuTerm.enuTermLong
						If Not SetupTermType(maoFactor(ndx - 1), sIniFile, sFactVal) Then Return

					Case "D"c

						' An unrecognised second letter leaves enuType at its default of 0, which
						' matches no case in CalcKey, so that factor always gets 'Z'.
						Select Case sFactVal.Chars(1)
							Case "C"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDreTracemenOfClose
							Case "D"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDailyDataDiff
							Case "P"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDailyBarProb
							Case "T"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDailyBarPattern
							Case "H"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDreTracemenOfHigh
							Case "L"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDreTracemenOfLow
							Case "O"c : maoFactor(ndx - 1).enuType = enuFactorType.enuFactorTypeDreTracemenOfOpen
						End Select
						' The third character is read as one digit, '0' to '9' giving 0 to 9;
						' names shorter than three characters throw here.
						maoFactor(ndx - 1).nPoint = CShort(Asc(sFactVal.Chars(2)) - Asc("0"))


					Case Else

						' Any other first letter aborts construction with the key number in the
						' message.
						sErr = "Bad term value in key value '" & sFactVal & _
								"' for key " & ndx & " in " & sIniFile
						Throw New Exception(sErr)

				End Select

			End If

			ndx = ndx + 1
			sKey = "KEY" & ndx
			sFactVal = LoadStringFromIni(sIniFile, sSect, sKey, "")

		End While


		'True ARM only

		If sKBFile <> "" Then

			' RANGEn pairs with the factor from KEYn by position.
			For ndx2 = 0 To maoFactor.GetLength(0) - 1

				sKey = "RANGE" & ndx2 + 1
				sFactVal = LoadStringFromIni(sIniFile, sSect, sKey, "")
				' Values are split on " , " including the spaces. The last character of the final
				' piece is dropped before conversion, so the INI value must carry one extra
				' character after its last number.
				sRange = Split(sFactVal, " , ")
				sRange(sRange.GetLength(0) - 1) = Mid(sRange(sRange.GetLength(0) - 1), 1, Len(sRange(sRange.GetLength(0) - 1)) - 1)
				ReDim maoFactor(ndx2).Range(sRange.GetLength(0) - 1)
				For ndx = 0 To sRange.GetLength(0) - 1

					maoFactor(ndx2).Range(ndx) = ConvertStringToDouble(sRange(ndx))
					If ndx > 0 Then
						' Bounds must be strictly ascending, because CalcBucket takes the first
						' interval that contains a value; equal neighbours throw.
						If maoFactor(ndx2).Range(ndx) <= maoFactor(ndx2).Range(ndx - 1) Then
							sErr = "Ranges not in ascending order: " & sFactVal
							Throw New Exception(sErr)
						End If
					End If

				Next

			Next

			'Load Knowledgebase
			If Not LoadKBToMemory(sIniFile, sKBFile) Then
				Throw New Exception("Unable to load knowledgebase.")
			End If

		End If

	End Sub

	''' <summary>
	''' The second letter picks the factor type and the third digit a slot number: R adds 1, A and W
	''' add 2, and C adds nothing. These offsets match the slots the key helpers read; SA0, for
	''' instance, gives nPoint 2, so GetKeyofChannel uses slots 0, 1 and 2, with slot 0 being today.
	''' </summary>
	Private Function SetupTermType(ByRef oFactor As KeyFactor, ByVal sIniFile As String, ByVal sParm As String) As Boolean

		Dim sErr As String

		'Return the type of term for a pointer
		Select Case sParm.Chars(1)

			Case "R"c
				oFactor.enuType = enuFactorType.enuFactorTypeRetracement
				oFactor.nPoint = CShort(Asc(sParm.Chars(2)) - Asc("0"))
				oFactor.nPoint = CShort(oFactor.nPoint + 1)

			Case "A"c
				oFactor.enuType = enuFactorType.enuFactorTypeTrendAngle
				oFactor.nPoint = CShort(Asc(sParm.Chars(2)) - Asc("0"))
				oFactor.nPoint = CShort(oFactor.nPoint + 2)

			Case "C"c
				oFactor.enuType = enuFactorType.enuFactorTypeCycle
				oFactor.nPoint = CShort(Asc(sParm.Chars(2)) - Asc("0"))

			Case "W"c
				oFactor.enuType = enuFactorType.enuFactorTypeChannel
				oFactor.nPoint = CShort(Asc(sParm.Chars(2)) - Asc("0"))
				oFactor.nPoint = CShort(oFactor.nPoint + 2)

			Case Else

				sErr = "Bad key type in key value '" & sParm & _
					"' for key " & oFactor.sName & " in " & sIniFile
				Throw New Exception(sErr)

		End Select


		Return True

	End Function

	''' <summary>
	''' Sizes matKBUnit from the INI file, then reads every record from the binary file in one
	''' sequential pass. The counts in the INI file must match the file exactly, because the reader
	''' has no markers to resynchronise on.
	''' </summary>
	Private Function LoadKBToMemory(ByVal sIniFile As String, ByVal sKBName As String) As Boolean

		Dim nNdxCommodity As Integer
		Dim nNdxIndex As Integer
		Dim nNdxKind As Short
		Dim nNdxKey As Short
		Dim nNdxCursor As Integer
		Dim oFileStream As FileStream
		Dim oBinaryReader As BinaryReader
		Dim oKindsList As Collections.SortedList

		Dim sFileName As String
		Dim sKey As String
		Dim sFactVal As String
		Dim sSect As String


		sFileName = System.IO.Path.GetFileName(sKBName)

		' A file name containing stock or funds, in any case, means one commodity row. Otherwise
		' there is one row per consecutive COMMODITY_0, COMMODITY_1 and so on, stopping at the
		' first missing entry. No entries gives zero rows, and FetchRecord then throws when
		' indexing matKBUnit.
		If ((InStr(sFileName.ToLower, "stock") <> 0) Or (InStr(sFileName.ToLower, "funds") <> 0)) Then

			nNdxCommodity = 1

		Else

			nNdxCommodity = 0
			sSect = "CANNED SETTINGS"
			sKey = "COMMODITY_" & CStr(nNdxCommodity)
			sFactVal = LoadStringFromIni(sIniFile, sSect, sKey, "")

			While sFactVal <> ""

				nNdxCommodity = nNdxCommodity + 1
				sKey = "COMMODITY_" & CStr(nNdxCommodity)
				sFactVal = LoadStringFromIni(sIniFile, sSect, sKey, "")

			End While

		End If

		ReDim matKBUnit(nNdxCommodity - 1, MAXNUM_KINDS_KB - 1)

		For nNdxIndex = 0 To matKBUnit.GetLength(0) - 1

			sSect = "KBSTATUS COMMODITY " & CStr(nNdxIndex)
			' Each entry gives one kind's record count. The key from its fifth character on is a
			' 1-based kind number, so a key with 12 there and a value of 30 gives kind 11 an array
			' of 30 records. Kinds with no entry stay Nothing and take no space in the file.
			oKindsList = LoadSectionFromIni(sIniFile, sSect, "0")
			For nNdxKind = 0 To oKindsList.Count - 1
				sKey = CStr(oKindsList.GetKey(nNdxKind))
				sKey = CStr(CDbl(Mid(sKey, 5)) - 1)

				Dim TriArr() As TypeKBUnit
				ReDim TriArr(CShort(oKindsList.GetByIndex(nNdxKind)) - 1)
				matKBUnit(nNdxIndex, CInt(sKey)) = TriArr
			Next

		Next


		' Records are read commodity row by row, kinds 0 to 283 in order, then each kind's
		' records. A count that differs from the file shifts every record that follows.
		oFileStream = New FileStream(sKBName, FileMode.Open, FileAccess.Read)
		oBinaryReader = New BinaryReader(oFileStream)

		For nNdxIndex = 0 To matKBUnit.GetLength(0) - 1
			For nNdxKind = 0 To matKBUnit.GetLength(1) - 1

				If matKBUnit(nNdxIndex, nNdxKind) IsNot Nothing Then

					nNdxCursor = 0
					For nNdxKey = 0 To matKBUnit(nNdxIndex, nNdxKind).GetLength(0) - 1

						matKBUnit(nNdxIndex, nNdxKind)(nNdxKey).LoadFromFile(oBinaryReader)

					Next

				End If

			Next
		Next

		oFileStream.Close()

		Return True

	End Function

	''' <summary>
	''' Returns Nothing when oKeyInfo is Nothing or the kind has no records. It returns a zeroed
	''' output when system, signal or term map to no kind or no record qualifies. It logs the stage
	''' reached and rethrows on any exception, such as a commodity index outside matKBUnit.
	''' </summary>
	Public Function FetchRecord( _
								ByVal sSystem As String, _
								ByVal afResParm() As Single, _
								ByVal Signal As Char, _
								ByVal nModelTerm As ZenveLor.enuTerm, _
								ByVal nCmdtyIndx As Integer, _
								ByVal tKBSettings As TypeKBLookup, _
								ByVal oKeyInfo As ARM2_CalcKeyOutput) _
								As ARM2_KBOutput

		Dim nNdxKey As Short
		Dim nNdxKind As Integer
		Dim nNdxCommand As Integer
		Dim nErrorStep As Integer
		Dim fAdvisor As Single

		Dim bDisqualifyKind As Boolean
		Dim bKeyMatch As Boolean
		Dim sTmp As String
		Dim oKBOutput As New ARM2_KBOutput

		Const nErrGeneric As Integer = 1
		Const nErrCheckAdvisor As Integer = 2
		Const nErrCheckCriteria As Integer = 3
		Const nErrRetRecord As Integer = 4
		Const nErrLoadKB As Integer = 5
		Const nErrFindKB As Integer = 6
		Const nErrCommodity As Integer = 7
		Const nErrMatchKey As Integer = 8
		Const nErrCheckKey As Integer = 9
		Const nErrCompareKey As Integer = 10


		Try

			' nErrorStep records the last stage reached so the Catch block can log it.
			nErrorStep = nErrGeneric
			If oKeyInfo Is Nothing Then
				Return Nothing
			Else
				oKBOutput.fGMean = 0
				oKBOutput.nGHits = 0
				oKBOutput.fGDevs = 0
				oKBOutput.fLMean = 0
				oKBOutput.nLHits = 0
				oKBOutput.fLDevs = 0

			End If

			' sSystem is passed by reference here, so the refined name, such as STO-P9, is the one
			' used for the kind index and shown in skbInfo.
			FindSystemNameByParm(sSystem, afResParm)

			nErrorStep = nErrLoadKB

			nNdxKind = IndexOfKB(sSystem, Signal, nModelTerm)

			nErrorStep = nErrFindKB
			If nNdxKind < 0 Or nNdxKind >= MAXNUM_KINDS_KB Then
				Return oKBOutput
			End If

			nErrorStep = nErrCommodity
			If matKBUnit(nCmdtyIndx, nNdxKind) Is Nothing Then
				Return Nothing
			End If

			nErrorStep = nErrMatchKey
			' Records are tried in file order, and the first one that matches and qualifies is
			' used.
			For nNdxCommand = 0 To matKBUnit(nCmdtyIndx, nNdxKind).GetLength(0) - 1

				nErrorStep = nErrCheckKey
				Dim nPivotCount As Integer = matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).Key.GetLength(0)
				nErrorStep = nErrCompareKey

				' A record with an empty key never matches. Otherwise each key letter must equal
				' the caller's character at the factor position named by nAct. Example: Key "BA"
				' with nAct 3 and 1 matches when KeyString(2) is 'B' and KeyString(0) is 'A'.
				If nPivotCount = 0 Then
					bKeyMatch = False
				Else
					bKeyMatch = True
				End If

				For nNdxKey = 0 To nPivotCount - 1


					' A factor number of 0 makes the match fail rather than reading position -1.
					If matKBUnit(nCmdtyIndx, nNdxKind) _
						(nNdxCommand).nAct(nNdxKey) = 0 Then
						bKeyMatch = False
						Exit For
					End If

					If matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).Key(nNdxKey) _
						<> oKeyInfo.KeyString(matKBUnit(nCmdtyIndx, nNdxKind) _
						(nNdxCommand).nAct(nNdxKey) - 1) Then
						bKeyMatch = False
						Exit For
					End If

				Next

				If bKeyMatch Then

					nErrorStep = nErrCheckAdvisor

					' Despite its name, a True value means the record still qualifies; each check
					' below can only clear it.
					bDisqualifyKind = True

					' The record fails if it has no hits at all, if gain mean minus gain deviation
					' is below fMinDeviation, if gain mean plus loss mean is below fMinRewardRisk,
					' or if gain hits are below nMinHits.
					If (matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).nGainHits = 0 And matKBUnit(nCmdtyIndx, nNdxKind) _
					(nNdxCommand).nLossHits = 0) Then
						bDisqualifyKind = False
					End If

					If matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).fGainMean _
						- matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).fGainDevs _
						< tKBSettings.fMinDeviation Then
						bDisqualifyKind = False
					End If

					If (matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).fGainMean _
						+ matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).fLossMean) _
							< tKBSettings.fMinRewardRisk Then
						bDisqualifyKind = False
					End If

					If matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).nGainHits _
							< tKBSettings.nMinHits _
							Then
						bDisqualifyKind = False
					End If

					If bDisqualifyKind Then

						nErrorStep = nErrCheckCriteria

						' Percentage of gain hits: 30 gain and 10 loss hits give 75, which passes
						' a minimum of 70. The no-hits case was already cleared, so the divisor is
						' not zero here.
						fAdvisor = 100.0F * matKBUnit(nCmdtyIndx, nNdxKind) _
							(nNdxCommand).nGainHits / CShort(matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).nGainHits _
							+ matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).nLossHits)

						If fAdvisor < tKBSettings.nMinAdvisor Then
							bDisqualifyKind = False
						End If

					End If

					If bDisqualifyKind Then

						nErrorStep = nErrRetRecord

						Dim cTerm As Char
						' The term letter is only for the text, and any other term prints as M.
						Select Case nModelTerm
							Case ZenveLor.enuTerm.enuTermShort
								cTerm = "S"c
							Case ZenveLor.enuTerm.enuTermMedium
								cTerm = "M"c
							Case ZenveLor.enuTerm.enuTermLong
								cTerm = "L"c
							Case Else
								cTerm = "M"c
						End Select

						With oKBOutput
							.skbInfo = "System:" & sSystem & ", Signal:" & Signal & ", Term:" & cTerm & vbCrLf & _
									"Key:" & New String(matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand).Key) & vbCrLf & _
									"FactorValues: "
							' One "name=value(letter)" entry per key letter, with the caller's raw
							' value at two decimals and entries separated by commas.
							For nNdxKey = 0 To nPivotCount - 1

								sTmp = maoFactor(matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).nAct(nNdxKey) - 1).sName _
									& "=" & Format(oKeyInfo.KeyValue(matKBUnit(nCmdtyIndx, nNdxKind) _
									(nNdxCommand).nAct(nNdxKey) - 1), "0.00") _
							& "(" & matKBUnit(nCmdtyIndx, nNdxKind)(nNdxCommand) _
										.Key(nNdxKey) _
										& ")"

								oKBOutput.skbInfo += sTmp

								If nNdxKey <> nPivotCount - 1 Then oKBOutput.skbInfo += ", "

							Next

							oKBOutput.skbInfo += vbCrLf & "Knowledge Base Statistics:" & vbCrLf
							oKBOutput.fGMean = matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).fGainMean
							oKBOutput.nGHits = matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).nGainHits
							oKBOutput.fGDevs = matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).fGainDevs
							oKBOutput.fLMean = matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).fLossMean
							oKBOutput.nLHits = matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).nLossHits
							oKBOutput.fLDevs = matKBUnit(nCmdtyIndx, nNdxKind) _
								(nNdxCommand).fLossDevs
							sTmp = "Gmean=" & Format(oKBOutput.fGMean, "0.00") & ", " & _
								"GHits=" & Format(oKBOutput.nGHits, "0.00") & ", " & _
								"Gdevs=" & Format(oKBOutput.fGDevs, "0.00") & vbCrLf & _
								"Lmean=" & Format(oKBOutput.fLMean, "0.00") & ", " & _
								"Lhits=" & Format(oKBOutput.nLHits, "0") & ", " & _
								"Ldevs=" & Format(oKBOutput.fLDevs, "0.00")

							oKBOutput.skbInfo += sTmp
						End With

						' The first accepted record ends the search, so later matching records are
						' never consulted.
						Exit For
					End If

				End If
			Next

			Return oKBOutput

		Catch ex As Exception

			' The stage number is logged before the exception is thrown on to the caller.
			Log("Fetch Record: " & nErrorStep)
			Throw ex

		End Try

	End Function

	''' <summary>
	''' Some systems have separate knowledge-base blocks per parameter setting. The name is refined
	''' only on an exact match of the parameter values, and an unmatched value keeps the base name,
	''' which IndexOfKB also maps. Example: STO-P with afResParm(0) = 9 becomes STO-P9, kind block
	''' 196.
	''' </summary>
	Private Sub FindSystemNameByParm(ByRef sSystem As String, ByVal afResParm() As Single)

		'Replace sSystem with a parameter-specific system name depending on parm array passed

		If sSystem = "STO-P" Then

			If afResParm(0) = 13 Then

				sSystem = "STO-P13"

			ElseIf afResParm(0) = 9 Then

				sSystem = "STO-P9"

			ElseIf afResParm(0) = 17 Then

				sSystem = "STO-P17"

			End If

		End If

		If sSystem = "GAP-B" Then

			' The comparison is exact on Single values, so a parameter computed to anything other
			' than the Single nearest 0.3 keeps the name GAP-B.
			If afResParm(1) = 0.3F Then

				sSystem = "GAP-B03"

			ElseIf afResParm(1) = 0.1F Then

				sSystem = "GAP-B01"

			End If

		End If

		If sSystem = "KBA-C" Then

			If afResParm(0) = 17 Then

				sSystem = "KBA-C17"

			ElseIf afResParm(0) = 13 Then

				sSystem = "KBA-C13"

			End If

		End If

		If sSystem = "ROC-X" Then

			If afResParm(0) = 13 Then

				sSystem = "ROC-X13"

			ElseIf afResParm(0) = 9 Then

				sSystem = "ROC-X9"

			End If

		End If

		If sSystem = "MV2-C" Then

			If afResParm(0) = 10 And afResParm(1) = 40 Then

				sSystem = "MV2-C10"

			ElseIf afResParm(0) = 21 And afResParm(1) = 55 Then

				sSystem = "MV2-C21"

			End If

		End If

	End Sub

	''' <summary>
	''' Offset within a system's block of four: long signal with long term 0, long with medium 1,
	''' short with long 2, short with medium 3. A short term or any other signal gives -1, so no
	''' kind is found.
	''' </summary>
	Private Function nRetVal(ByVal Signal As Char, ByVal enuTerm As ZenveLor.enuTerm) As Integer

		If (Signal = "L"c And enuTerm = ZenveLor.enuTerm.enuTermLong) Then Return 0
		If (Signal = "L"c And enuTerm = ZenveLor.enuTerm.enuTermMedium) Then Return 1
		If (Signal = "S"c And enuTerm = ZenveLor.enuTerm.enuTermLong) Then Return 2
		If (Signal = "S"c And enuTerm = ZenveLor.enuTerm.enuTermMedium) Then Return 3
		Return -1

	End Function

	''' <summary>
	''' Each system owns four consecutive kinds starting at four times its position in this list.
	''' Example: BOL-C with signal S and medium term gives 8 + 3 = 11, which is kind number 12 in
	''' the KBSTATUS section; WLR-P short medium gives 283, the last kind.
	''' </summary>
	Private Function IndexOfKB(ByVal sSystem As String, _
							ByVal Signal As Char, _
							ByVal enuTerm As ZenveLor.enuTerm) As Integer

		If nRetVal(Signal, enuTerm) < 0 Then Return -1

		If (sSystem = "ADX-B") Then
			Return nRetVal(Signal, enuTerm)
		ElseIf (sSystem = "BND-C") Then
			Return nRetVal(Signal, enuTerm) + 4
		ElseIf (sSystem = "BOL-C") Then
			Return nRetVal(Signal, enuTerm) + 8
		ElseIf (sSystem = "BOL-T") Then
			Return nRetVal(Signal, enuTerm) + 12
		ElseIf (sSystem = "CCI-C") Then
			Return nRetVal(Signal, enuTerm) + 16
		ElseIf (sSystem = "CCI-D") Then
			Return nRetVal(Signal, enuTerm) + 20
		ElseIf (sSystem = "CCI-FP") Then
			Return nRetVal(Signal, enuTerm) + 24
		ElseIf (sSystem = "CCI-P") Then
			Return nRetVal(Signal, enuTerm) + 28
		ElseIf (sSystem = "CHA-D") Then
			Return nRetVal(Signal, enuTerm) + 32
		ElseIf (sSystem = "CHA-P") Then
			Return nRetVal(Signal, enuTerm) + 36
		ElseIf (sSystem = "CN-BH") Then
			Return nRetVal(Signal, enuTerm) + 40
		ElseIf (sSystem = "CN-CA") Then
			Return nRetVal(Signal, enuTerm) + 44
		ElseIf (sSystem = "CN-DS") Then
			Return nRetVal(Signal, enuTerm) + 48
		ElseIf (sSystem = "CN-EL") Then
			Return nRetVal(Signal, enuTerm) + 52
		ElseIf (sSystem = "CN-HAM") Then
			Return nRetVal(Signal, enuTerm) + 56
		ElseIf (sSystem = "CN-HMR") Then
			Return nRetVal(Signal, enuTerm) + 60
		ElseIf (sSystem = "CN-IHM") Then
			Return nRetVal(Signal, enuTerm) + 64
		ElseIf (sSystem = "CN-MES") Then
			Return nRetVal(Signal, enuTerm) + 68
		ElseIf (sSystem = "CN-PL") Then
			Return nRetVal(Signal, enuTerm) + 72
		ElseIf (sSystem = "DMI-C") Then
			Return nRetVal(Signal, enuTerm) + 76
		ElseIf (sSystem = "GAP-B") Then
			Return nRetVal(Signal, enuTerm) + 80
		ElseIf (sSystem = "GAP-B01") Then
			Return nRetVal(Signal, enuTerm) + 84
		ElseIf (sSystem = "GAP-B03") Then
			Return nRetVal(Signal, enuTerm) + 88
		ElseIf (sSystem = "KBA-C") Then
			Return nRetVal(Signal, enuTerm) + 92
		ElseIf (sSystem = "KBA-C13") Then
			Return nRetVal(Signal, enuTerm) + 96
		ElseIf (sSystem = "KBA-C17") Then
			Return nRetVal(Signal, enuTerm) + 100
		ElseIf (sSystem = "MAC-D") Then
			Return nRetVal(Signal, enuTerm) + 104
		ElseIf (sSystem = "MAC-M") Then
			Return nRetVal(Signal, enuTerm) + 108
		ElseIf (sSystem = "MFR-B") Then
			Return nRetVal(Signal, enuTerm) + 112
		ElseIf (sSystem = "MFR-C") Then
			Return nRetVal(Signal, enuTerm) + 116
		ElseIf (sSystem = "MFR-D") Then
			Return nRetVal(Signal, enuTerm) + 120
		ElseIf (sSystem = "MOM-P") Then
			Return nRetVal(Signal, enuTerm) + 124
		ElseIf (sSystem = "MV2-C") Then
			Return nRetVal(Signal, enuTerm) + 128
		ElseIf (sSystem = "MV2-C10") Then
			Return nRetVal(Signal, enuTerm) + 132
		ElseIf (sSystem = "MV2-C21") Then
			Return nRetVal(Signal, enuTerm) + 136
		ElseIf (sSystem = "ROC-C") Then
			Return nRetVal(Signal, enuTerm) + 140
		ElseIf (sSystem = "ROC-D") Then
			Return nRetVal(Signal, enuTerm) + 144
		ElseIf (sSystem = "ROC-X") Then
			Return nRetVal(Signal, enuTerm) + 148
		ElseIf (sSystem = "ROC-X9") Then
			Return nRetVal(Signal, enuTerm) + 152
		ElseIf (sSystem = "ROC-X13") Then
			Return nRetVal(Signal, enuTerm) + 156
		ElseIf (sSystem = "RSI-C") Then
			Return nRetVal(Signal, enuTerm) + 160
		ElseIf (sSystem = "RSI-D") Then
			Return nRetVal(Signal, enuTerm) + 164
		ElseIf (sSystem = "RSI-P") Then
			Return nRetVal(Signal, enuTerm) + 168
		ElseIf (sSystem = "RWI-B") Then
			Return nRetVal(Signal, enuTerm) + 172
		ElseIf (sSystem = "SAR-C") Then
			Return nRetVal(Signal, enuTerm) + 176
		ElseIf (sSystem = "STO-C") Then
			Return nRetVal(Signal, enuTerm) + 180
		ElseIf (sSystem = "STO-D") Then
			Return nRetVal(Signal, enuTerm) + 184
		ElseIf (sSystem = "STO-M") Then
			Return nRetVal(Signal, enuTerm) + 188
		ElseIf (sSystem = "STO-P") Then
			Return nRetVal(Signal, enuTerm) + 192
		ElseIf (sSystem = "STO-P9") Then
			Return nRetVal(Signal, enuTerm) + 196
		ElseIf (sSystem = "STO-P13") Then
			Return nRetVal(Signal, enuTerm) + 200
		ElseIf (sSystem = "STO-P17") Then
			Return nRetVal(Signal, enuTerm) + 204
		ElseIf (sSystem = "TLN-BL") Then
			Return nRetVal(Signal, enuTerm) + 208
		ElseIf (sSystem = "TLN-BM") Then
			Return nRetVal(Signal, enuTerm) + 212
		ElseIf (sSystem = "TLN-BS") Then
			Return nRetVal(Signal, enuTerm) + 216
		ElseIf (sSystem = "TLN-RL") Then
			Return nRetVal(Signal, enuTerm) + 220
		ElseIf (sSystem = "TLN-RM") Then
			Return nRetVal(Signal, enuTerm) + 224
		ElseIf (sSystem = "TLN-RS") Then
			Return nRetVal(Signal, enuTerm) + 228
		ElseIf (sSystem = "TRU") Then
			Return nRetVal(Signal, enuTerm) + 232
		ElseIf (sSystem = "TRX-D") Then
			Return nRetVal(Signal, enuTerm) + 236
		ElseIf (sSystem = "TXM-FP") Then
			Return nRetVal(Signal, enuTerm) + 240
		ElseIf (sSystem = "TXM-P") Then
			Return nRetVal(Signal, enuTerm) + 244
		ElseIf (sSystem = "VAP-B") Then
			Return nRetVal(Signal, enuTerm) + 248
		ElseIf (sSystem = "VAP-C") Then
			Return nRetVal(Signal, enuTerm) + 252
		ElseIf (sSystem = "VAP-D") Then
			Return nRetVal(Signal, enuTerm) + 256
		ElseIf (sSystem = "VOL-C") Then
			Return nRetVal(Signal, enuTerm) + 260
		ElseIf (sSystem = "VOL-T") Then
			Return nRetVal(Signal, enuTerm) + 264
		ElseIf (sSystem = "VTY-B") Then
			Return nRetVal(Signal, enuTerm) + 268
		ElseIf (sSystem = "WLR-C") Then
			Return nRetVal(Signal, enuTerm) + 272
		ElseIf (sSystem = "WLR-D") Then
			Return nRetVal(Signal, enuTerm) + 276
		ElseIf (sSystem = "WLR-P") Then
			Return nRetVal(Signal, enuTerm) + 280
		Else
			Return -1
		End If
	End Function

	''' <summary>
	''' Makes one pass over maoFactor, writing each factor's raw value and bucket character. 'Z'
	''' marks a value that cannot be formed, such as too little history, too few pivots or a zero
	''' divisor. Pivot-based factors read whatever GetPivotPionts last stored in oPivotPoint for
	''' their term.
	''' </summary>
	Public Function CalcKey(ByVal nToday As Integer, _
			ByVal dToday As Date, _
			ByVal fPeriodVal As Single, _
			ByVal afOpen() As Single, _
			ByVal afClose() As Single, _
			ByVal afHigh() As Single, _
			ByVal afLow() As Single, _
			ByVal afVolume() As Single, _
			ByVal oPivotPoint As ARM2_PivotPoint) _
			As ARM2_CalcKeyOutput

		Dim nIndex, nNdxFac, nPoint As Integer
		Dim fPct As Single
		Dim nBitVal As Integer
		Dim bDoLoop As Boolean
		Dim oCalcKey As New ARM2_CalcKeyOutput

		ReDim oCalcKey.KeyValue(maoFactor.GetLength(0) - 1)
		ReDim oCalcKey.KeyString(maoFactor.GetLength(0) - 1)

		For nNdxFac = 0 To maoFactor.GetLength(0) - 1

			oCalcKey.KeyValue(nNdxFac) = 0

			Select Case maoFactor(nNdxFac).enuType

				Case enuFactorType.enuFactorTypePrice

					oCalcKey.KeyString(nNdxFac) = CalcBucket _
							(nNdxFac, afClose(nToday))
					oCalcKey.KeyValue(nNdxFac) = afClose(nToday)

				Case enuFactorType.enuFactorTypePeriod

					' A period of 0 is treated as unavailable, not bucketed.
					If fPeriodVal = 0 Then

						oCalcKey.KeyString(nNdxFac) = "Z"c
						oCalcKey.KeyValue(nNdxFac) = 0

					Else

						oCalcKey.KeyString(nNdxFac) = CalcBucket _
								(nNdxFac, fPeriodVal)

						oCalcKey.KeyValue(nNdxFac) = fPeriodVal

					End If

				Case enuFactorType.enuFactorTypeRetracement

					GetKeyOfRetracement(nNdxFac, oCalcKey.KeyString, oCalcKey.KeyValue, _
										 afHigh, afLow, afClose, maoFactor(nNdxFac).enuTerm, _
										 oPivotPoint, maoFactor(nNdxFac).nPoint)

				Case enuFactorType.enuFactorTypeCycle

					' Requires nPoint * 2 + 2 filled slots, enough for nPoint spans between
					' same-type pivots beyond slot 2; nPoint 2 therefore needs 6 slots.
					GetKeyOfCycle(nNdxFac, oCalcKey.KeyString, oCalcKey.KeyValue, _
									maoFactor(nNdxFac).enuTerm, oPivotPoint, _
									maoFactor(nNdxFac).nPoint * 2 + 2, _
									maoFactor(nNdxFac).nPoint)

				Case enuFactorType.enuFactorTypeChannel

					GetKeyofChannel(nNdxFac, oCalcKey.KeyString, oCalcKey.KeyValue, _
									afHigh, afLow, afClose, maoFactor(nNdxFac).enuTerm, _
									oPivotPoint, maoFactor(nNdxFac).nPoint, enuFactorType.enuFactorTypeChannel)

				Case enuFactorType.enuFactorTypeTrendAngle

					GetKeyofChannel(nNdxFac, oCalcKey.KeyString, oCalcKey.KeyValue, _
									afHigh, afLow, afClose, maoFactor(nNdxFac).enuTerm, _
									oPivotPoint, maoFactor(nNdxFac).nPoint, enuFactorType.enuFactorTypeTrendAngle)

				Case enuFactorType.enuFactorTypeDreTracemenOfClose, enuFactorType.enuFactorTypeDreTracemenOfHigh, _
						enuFactorType.enuFactorTypeDreTracemenOfLow, enuFactorType.enuFactorTypeDreTracemenOfOpen

					Dim nToday1, nToday2, nToday3 As Integer
					' Three consecutive bars, the latest nPoint - 1 bars before today. With nPoint
					' 1 and closes 90, 100, 105 from oldest to today, the value is 100 × (105 −
					' 100) / |90 − 100| = 50.
					nToday1 = nToday - maoFactor(nNdxFac).nPoint + 1
					nToday2 = nToday - maoFactor(nNdxFac).nPoint
					nToday3 = nToday - maoFactor(nNdxFac).nPoint - 1

					If nToday1 < 0 Or nToday2 < 0 Or nToday3 < 0 Then
						oCalcKey.KeyString(nNdxFac) = "Z"c
						oCalcKey.KeyValue(nNdxFac) = 0
					Else
						' The type test and the zero-divisor test share each branch, so equal
						' values on the two older bars fall through to 'Z'.
						If maoFactor(nNdxFac).enuType = enuFactorType.enuFactorTypeDreTracemenOfClose And afClose(nToday3) <> afClose(nToday2) Then
							fPct = afClose(nToday3) - afClose(nToday2)
							fPct = System.Math.Abs(fPct)
							oCalcKey.KeyValue(nNdxFac) = 100.0 * (afClose(nToday1) - afClose(nToday2)) / fPct
							oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
						ElseIf maoFactor(nNdxFac).enuType = enuFactorType.enuFactorTypeDreTracemenOfHigh And afHigh(nToday3) <> afHigh(nToday2) Then
							fPct = afHigh(nToday3) - afHigh(nToday2)
							fPct = Math.Abs(fPct)
							oCalcKey.KeyValue(nNdxFac) = 100.0 * (afHigh(nToday1) - afHigh(nToday2)) / fPct
							oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
						ElseIf maoFactor(nNdxFac).enuType = enuFactorType.enuFactorTypeDreTracemenOfLow And afLow(nToday3) <> afLow(nToday2) Then
							fPct = afLow(nToday3) - afLow(nToday2)
							fPct = Math.Abs(fPct)
							oCalcKey.KeyValue(nNdxFac) = 100.0 * (afLow(nToday1) - afLow(nToday2)) / fPct
							oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
						ElseIf maoFactor(nNdxFac).enuType = enuFactorType.enuFactorTypeDreTracemenOfOpen And afOpen(nToday3) <> afOpen(nToday2) Then
							fPct = afOpen(nToday3) - afOpen(nToday2)
							fPct = Math.Abs(fPct)
							oCalcKey.KeyValue(nNdxFac) = 100.0 * (afOpen(nToday1) - afOpen(nToday2)) / fPct
							oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
						Else
							oCalcKey.KeyValue(nNdxFac) = 0
							oCalcKey.KeyString(nNdxFac) = "Z"c
						End If
					End If

				Case enuFactorType.enuFactorTypeDailyBarProb

					Dim nPeriod1, nPeriod2 As Integer
					nPeriod1 = nToday - maoFactor(nNdxFac).nPoint + 1
					nPeriod2 = nToday - maoFactor(nNdxFac).nPoint

					If nPeriod1 < 0 Or nPeriod2 < 0 Then
						oCalcKey.KeyValue(nNdxFac) = 0
						oCalcKey.KeyString(nNdxFac) = "Z"c
					Else
						' Two up-or-down bits, the later bar weighted 2. With nPoint 1, today
						' closing at or above its open and yesterday closing below gives 2; values
						' range 0 to 3.
						nBitVal = BitValue(afClose(nPeriod1), afOpen(nPeriod1))
						oCalcKey.KeyValue(nNdxFac) = nBitVal * 2

						nBitVal = BitValue(afClose(nPeriod2), afOpen(nPeriod2))
						oCalcKey.KeyValue(nNdxFac) += nBitVal

						oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
					End If

				Case enuFactorType.enuFactorTypeDailyDataDiff

					Dim nPeriod1, nPeriod2 As Integer
					nPeriod1 = nToday - maoFactor(nNdxFac).nPoint + 1
					nPeriod2 = nToday - maoFactor(nNdxFac).nPoint

					If nPeriod1 < 0 Or nPeriod2 < 0 Then
						oCalcKey.KeyValue(nNdxFac) = 0
						oCalcKey.KeyString(nNdxFac) = "Z"c
					Else

						' Four bits comparing the later bar with the earlier one: high 8, low 4,
						' open 2, close 1. A higher high and higher open with a lower low and
						' lower close give 10; values range 0 to 15.
						nBitVal = BitValue(afHigh(nPeriod1), afHigh(nPeriod2))
						oCalcKey.KeyValue(nNdxFac) = nBitVal * 8

						nBitVal = BitValue(afLow(nPeriod1), afLow(nPeriod2))
						oCalcKey.KeyValue(nNdxFac) += nBitVal * 4

						nBitVal = BitValue(afOpen(nPeriod1), afOpen(nPeriod2))
						oCalcKey.KeyValue(nNdxFac) += nBitVal * 2

						nBitVal = BitValue(afClose(nPeriod1), afClose(nPeriod2))
						oCalcKey.KeyValue(nNdxFac) += nBitVal * 1

						oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
					End If

				Case enuFactorType.enuFactorTypeDailyBarPattern

					bDoLoop = False

					' nPoint bars ending today, with the oldest in the highest bit. For three bars
					' up, down and up, the value is 4 + 0 + 1 = 5.
					For nIndex = 1 To maoFactor(nNdxFac).nPoint

						Dim nPeriod As Integer
						nPeriod = nToday - maoFactor(nNdxFac).nPoint + nIndex

						If nPeriod < 0 Then

							oCalcKey.KeyValue(nNdxFac) = 0
							oCalcKey.KeyString(nNdxFac) = "Z"c
							bDoLoop = True
							Exit For

						End If
						nBitVal = BitValue(afClose(nPeriod), afOpen(nPeriod))
						' The power gives a Double, which CSng narrows before it is added to the
						' Double key value.
						oCalcKey.KeyValue(nNdxFac) += CSng(nBitVal * 2 ^ (maoFactor(nNdxFac).nPoint - nIndex))
					Next

					If Not bDoLoop Then

						oCalcKey.KeyString(nNdxFac) = CalcBucket _
								(nNdxFac, oCalcKey.KeyValue(nNdxFac))

					End If

				Case enuFactorType.enuFactorTypeDayOfWeek
					' DayOfWeek runs from Sunday as 0 to Saturday as 6.
					oCalcKey.KeyValue(nNdxFac) = CInt(dToday.DayOfWeek)
					oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))

				Case enuFactorType.enuFactorTypeVolumeRetracement

					Dim nToday1, nToday2, nToday3 As Integer
					nToday1 = nToday - maoFactor(nNdxFac).nPoint + 1
					nToday2 = nToday - maoFactor(nNdxFac).nPoint
					nToday3 = nToday - maoFactor(nNdxFac).nPoint - 1

					If nToday1 < 0 Or nToday2 < 0 Or nToday3 < 0 Then
						oCalcKey.KeyValue(nNdxFac) = 0
						oCalcKey.KeyString(nNdxFac) = "Z"c
					Else
						fPct = afVolume(nToday3) - afVolume(nToday2)
						fPct = Math.Abs(fPct)
						If fPct <> 0 Then
							oCalcKey.KeyValue(nNdxFac) = 100.0 * (afVolume(nToday1) - afVolume(nToday2)) / fPct
							oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))
						Else
							oCalcKey.KeyValue(nNdxFac) = 0
							oCalcKey.KeyString(nNdxFac) = "Z"c
						End If
					End If

				Case enuFactorType.enuFactorTypeVolumeDirection

					' Each bar is compared with the bar before it, so the oldest bar used must be
					' at least 1.
					For nPoint = 1 To maoFactor(nNdxFac).nPoint

						Dim nPeriod As Integer
						nPeriod = nToday - maoFactor(nNdxFac).nPoint + nPoint

						If nPeriod < 1 Then

							oCalcKey.KeyValue(nNdxFac) = 0
							oCalcKey.KeyString(nNdxFac) = "Z"c
							Exit For

						End If

						nBitVal = BitValue(afVolume(nPeriod), afVolume(nPeriod - 1))
						oCalcKey.KeyValue(nNdxFac) += CSng(nBitVal * 2 ^ (maoFactor(nNdxFac).nPoint - nPoint))

					Next

					' KeyString starts as Chr(0) after the ReDim, so only a factor already set to
					' 'Z' skips bucketing.
					If oCalcKey.KeyString(nNdxFac) <> "Z" Then oCalcKey.KeyString(nNdxFac) = CalcBucket(nNdxFac, oCalcKey.KeyValue(nNdxFac))

				Case Else
					oCalcKey.KeyString(nNdxFac) = "Z"c
					oCalcKey.KeyValue(nNdxFac) = 0

			End Select
		Next

		Return oCalcKey

	End Function

	''' <summary>
	''' Uses slots nPPoint - 2 (most recent), nPPoint - 1 (middle) and nPPoint (oldest). It draws a
	''' line through the lows of the two outer pivots when the recent one is a valley, otherwise
	''' through their highs. TrendAngle is the line's slope and Channel the middle pivot's distance
	''' from it, each as a percentage of the close at the most recent pivot.
	''' </summary>
	Private Sub GetKeyofChannel(ByVal ndxKey As Integer, ByRef sKeyString() As Char, _
			ByRef afKeyValue() As Double, _
			ByVal afHigh() As Single, _
			ByVal afLow() As Single, _
			ByVal afClose() As Single, _
			ByVal enuTerm As ZenveLor.enuTerm, _
			ByVal oPivotPoint As ARM2_PivotPoint, _
			ByVal nPPoint As Integer, _
			ByVal enuFacType As enuFactorType)

		Dim fAngle, fChannel As Double
		Dim anPivot As Integer
		Dim nPPoint1, nPPoint2 As Integer
		Dim nPivotType As Integer
		fChannel = 0.0
		fAngle = 0.0

		' The oldest slot used must be filled, or the factor gets 'Z'.
		If oPivotPoint.anFound(CShort(enuTerm)) < nPPoint Then
			sKeyString(ndxKey) = "Z"c
			afKeyValue(ndxKey) = 0
			Return
		End If

		anPivot = oPivotPoint.anPoint(CShort(enuTerm), nPPoint - 2)
		nPPoint1 = oPivotPoint.anPoint(CShort(enuTerm), nPPoint - 1)
		nPPoint2 = oPivotPoint.anPoint(CShort(enuTerm), nPPoint)
		nPivotType = oPivotPoint.anType(CShort(enuTerm), nPPoint - 2)

		' Identical outer bars would divide by zero in the slope, and a zero close would divide by
		' zero in the percentages.
		If (anPivot = nPPoint2) Or (afClose(anPivot) = 0) Then
			sKeyString(ndxKey) = "Z"c
			afKeyValue(ndxKey) = 0
			Return
		End If


		' Example: valley low 100 at bar 50, earlier valley low 95 at bar 40, peak high 104 at bar
		' 45. The slope is 0.5 per bar, the line at bar 45 is 97.5, and the channel is 6.5.
		If (nPivotType = enuPivotType.enuPivotTypeValley) Then

			fAngle = (afLow(anPivot) - afLow(nPPoint2)) / (anPivot - nPPoint2)
			fChannel = (afHigh(nPPoint1) - (afLow(nPPoint2) + fAngle * _
										   CDbl((nPPoint1 - nPPoint2))))

		Else

			fAngle = (afHigh(anPivot) - afHigh(nPPoint2)) / (anPivot - nPPoint2)
			fChannel = (CDbl(afHigh(nPPoint2) + fAngle * CDbl((nPPoint1 - nPPoint2))) - afLow(nPPoint1))

		End If

		' With a close of 102 at bar 50, the example gives a channel of about 6.37 and an angle of
		' about 0.49 percent per bar.
		If (enuFacType = enuFactorType.enuFactorTypeTrendAngle) Then
			afKeyValue(ndxKey) = 100 * fAngle / CDbl(afClose(anPivot))
			sKeyString(ndxKey) = CalcBucket(ndxKey, afKeyValue(ndxKey))
		ElseIf (enuFacType = enuFactorType.enuFactorTypeChannel) Then
			afKeyValue(ndxKey) = fChannel * 100 / CDbl(afClose(anPivot))
			sKeyString(ndxKey) = CalcBucket(ndxKey, afKeyValue(ndxKey))
		End If

	End Sub

	''' <summary>
	''' Compares the bars from slot 2 to today with the average spacing of same-type pivots further
	''' back. npPoint is the number of slots that must be filled, and nCycle is the number of spans
	''' averaged.
	''' </summary>
	Private Sub GetKeyOfCycle(ByVal ndxKey As Integer, ByRef sKeyString() As Char, _
			ByRef adblKeyValue() As Double, _
			ByVal enuTerm As ZenveLor.enuTerm, _
			ByVal oPivotPoint As ARM2_PivotPoint, _
			ByVal npPoint As Integer, _
			ByVal nCycle As Integer)

		Dim nNdxCycle As Integer
		Dim nPPoint2, nPPoint3 As Integer
		Dim sngAvgPeriod As Double

		sngAvgPeriod = 0

		If oPivotPoint.anFound(enuTerm) < npPoint Then
			sKeyString(ndxKey) = "Z"c
			adblKeyValue(ndxKey) = 0
			Exit Sub
		End If

		nPPoint2 = oPivotPoint.anPoint(enuTerm, 0)
		nPPoint3 = oPivotPoint.anPoint(enuTerm, 2)

		For nNdxCycle = 1 To nCycle
			sngAvgPeriod += CDbl(oPivotPoint.anPoint(enuTerm, nNdxCycle * 2) - oPivotPoint.anPoint(enuTerm, nNdxCycle * 2 + 2))
		Next

		' After the loop nNdxCycle equals nCycle + 1, so the sum is divided by nCycle.
		sngAvgPeriod = sngAvgPeriod / (nNdxCycle - 1)

		If (sngAvgPeriod <> 0) Then

			' Example with nCycle 2 and slots 0, 2, 4, 6 at bars 100, 90, 78, 70: the spans are 12
			' and 8, their average 10, and the value 100 × (100 − 90) / 10 = 100.
			adblKeyValue(ndxKey) = CDbl(nPPoint2 - nPPoint3) * 100 / sngAvgPeriod
			sKeyString(ndxKey) = CalcBucket(ndxKey, adblKeyValue(ndxKey))

		Else

			sKeyString(ndxKey) = "Z"c
			adblKeyValue(ndxKey) = 0

		End If

	End Sub

	''' <summary>
	''' Measures the close at the most recent of three consecutive slots against the swing between
	''' the two older pivots, in percent. For digit 1, nPPoint is 2, so the slots are today, slot 1
	''' and slot 2.
	''' </summary>
	Private Sub GetKeyOfRetracement(ByVal ndxKey As Integer, ByRef sKeyString() As Char, _
			ByRef adblKeyValue() As Double, _
			ByVal afHigh() As Single, _
			ByVal afLow() As Single, _
			ByVal afClose() As Single, _
			ByVal enuTerm As ZenveLor.enuTerm, _
			ByVal oPivotPoint As ARM2_PivotPoint, _
			ByVal nPPoint As Integer)

		Dim nPPoint1, nPPoint2, nPPoint3 As Integer
		Dim nPivotType As Integer
		Dim frRatio As Double
		frRatio = 0

		If oPivotPoint.anFound(CShort(enuTerm)) < nPPoint Then
			sKeyString(ndxKey) = "Z"c
			adblKeyValue(ndxKey) = 0
			Return
		End If

		nPPoint1 = oPivotPoint.anPoint(CShort(enuTerm), nPPoint - 2)
		nPPoint2 = oPivotPoint.anPoint(CShort(enuTerm), nPPoint - 1)
		nPPoint3 = oPivotPoint.anPoint(CShort(enuTerm), nPPoint)
		nPivotType = oPivotPoint.anType(CShort(enuTerm), nPPoint - 1)

		' Valley at the middle slot: low 90, older high 110 and close 100 give 50. Peak at the
		' middle slot: high 110, older low 90 and close 100 give −50, so a close below the peak
		' reads as negative and buckets to a lowercase letter.
		If (nPivotType = enuPivotType.enuPivotTypeValley) Then
			If (afHigh(nPPoint3) <> afLow(nPPoint2)) Then
				frRatio = 100 * (CDbl(afClose(nPPoint1)) - afLow(nPPoint2)) / (afHigh(nPPoint3) - afLow(nPPoint2))
			Else
				sKeyString(ndxKey) = "Z"c
				adblKeyValue(ndxKey) = 0
				Return
			End If
		Else

			If (afHigh(nPPoint2) <> afLow(nPPoint3)) Then
				frRatio = (afClose(nPPoint1) - afHigh(nPPoint2)) / (afHigh(nPPoint2) - afLow(nPPoint3)) * 100
			Else
				sKeyString(ndxKey) = "Z"c
				adblKeyValue(ndxKey) = 0
				Return
			End If
		End If

		adblKeyValue(ndxKey) = frRatio

		sKeyString(ndxKey) = CalcBucket(ndxKey, adblKeyValue(ndxKey))

	End Sub

	''' <summary>
	''' Maps a value to a bucket character. A space means no ranges, '+' is above the top bound and
	''' '-' below the bottom bound. Otherwise the letter is 'A' plus the interval index, lowercase
	''' when the value is negative. With bounds −10, 0, 10, 20: 5 gives 'B', −5 gives 'a', 0 gives
	''' 'A' and 25 gives '+'.
	''' </summary>
	Private Function CalcBucket(ByVal ndxFac As Integer, ByVal fValue As Double) As Char

		If maoFactor(ndxFac).Range Is Nothing Then Return " "c
		If fValue > maoFactor(ndxFac).Range(maoFactor(ndxFac).Range.GetLength(0) - 1) Then Return "+"c
		If fValue < maoFactor(ndxFac).Range(0) Then Return "-"c

		Dim ndxBucket As Integer
		For ndxBucket = 0 To maoFactor(ndxFac).Range.GetLength(0) - 2
			' A value on a shared bound belongs to the lower interval, because the first
			' containing interval wins.
			If fValue >= maoFactor(ndxFac).Range(ndxBucket) And fValue <= maoFactor(ndxFac).Range(ndxBucket + 1) Then Exit For
		Next


		' The sign only changes the case, so a negative value in an interval that spans zero still
		' gets that interval's letter, in lowercase.
		If fValue < 0 Then
			Return Chr(Asc("a") + ndxBucket)
		Else
			Return Chr(Asc("A") + ndxBucket)
		End If

	End Function

	''' <summary>
	''' A tie counts as 1, so a flat bar or an equal value reads as up.
	''' </summary>
	Private Function BitValue(ByVal x As Single, ByVal y As Single) As Integer

		If x >= y Then
			Return 1
		Else
			Return 0
		End If

	End Function

	''' <summary>
	''' Maps a commodity code to a number from 1 to 19 and returns 0 for any other code. Because the
	''' method is shared, it can be called without loading a knowledge base.
	''' </summary>
	Public Shared Function GetCommodityIndex(ByVal sCommodity As String) As Short

		Select Case sCommodity

			Case "CC" : Return 1 'Cocoa
			Case "KC" : Return 2 'Coffee
			Case "CT" : Return 3 'Cotton
			Case "JY" : Return 4 'Japanese Yen
			Case "PB" : Return 5 'Pork Bellies
			Case "BO" : Return 6 'Soy Oil
			Case "W" : Return 7 'Wheat
			Case "SP" : Return 8 'SP500
			Case "SM" : Return 9 'Soybean Meal
			Case "DX" : Return 10
			Case "MB" : Return 11 'Mini Bond
			Case "CD" : Return 12 'Canadian Dollars
			Case "GC" : Return 13 'Gold
			Case "LC" : Return 14 'Live Cattle
			Case "LB" : Return 15 'Lumber
			Case "JO" : Return 16 'OJ
			Case "PA" : Return 17 'Palladium
			Case "PL" : Return 18 'Platinum
			Case "SI" : Return 19 'Silver

		End Select

		Return 0

	End Function

End Class
