' Builds per-input statistics in matVariableStats and prepares sample arrays for training.
' ResizeDataSet randomly subsamples rows. CreateGrid bins each input and then calls
' CalculateStatistics, which uses GetSortedTargetPerBin to re-read each bin's rows from the Jet
' database at msPath and add standard deviation and quartiles. Continuous inputs get equal-count
' bins over data from GetSortedData, and binary or trinary inputs get one bin per code.
' RescaleDataSet builds the quantile table mafGrid and, for z-score, means and deviations, then
' rewrites every enabled sample set through Rescale. CreateGrid reallocates matVariableStats, so
' it must run before RescaleDataSet stores values there, and mbQuit polled after DoEvents ends
' long runs early.
Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modEnumerations
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Imports VelnoMex.modMiningUtils

Partial Public Class CNeuralNetwork
	Implements System.Runtime.Serialization.ISerializable

	'Array of records containing statistics for all input and output variables

	Public Function ResizeDataSet(ByVal nNumInputs As Short, ByVal afDataSetIn(,) As Single, ByVal afTargetIn() As Single, ByRef afDataSetOut(,) As Single, ByRef afTargetOut() As Single, ByVal nSize As Integer, ByVal nNumSamples As Integer) As Integer

		' Filled by FilterNativeException while the Catch filter runs, so the log entry can
		' include native exception details.
		Dim sNativeException As String = String.Empty

		Try

			Dim i As Integer
			Dim j As Integer
			Dim k As Integer
			Dim l As Integer
			Dim m As Integer
			Dim abSelected() As Boolean
			' Subsampling happens only when the pool is at least 5% larger than the request. For
			' example, nSize 100 with nNumSamples 96 gives 100 < 100.8, so the data is copied and
			' 100 returned, while nNumSamples 90 draws 90 rows.
			If nSize < 1.05 * nNumSamples Then

				afDataSetOut = afDataSetIn.Clone()
				afTargetOut = afTargetIn.Clone()
				ResizeDataSet = nSize
				Exit Try

			End If

			' j and k are the inclusive bounds of the random row index, and k stays 0, so rows 0
			' to nSize-1 can be drawn.
			j = nSize - 1
			k = 0

			' abSelected marks rows already taken, and a marked pick is redrawn, so sampling is
			' without replacement. Because nSize exceeds nNumSamples here, a free row always
			' remains.
			ReDim abSelected(j)
			ReDim afTargetOut(nNumSamples - 1)
			ReDim afDataSetOut(nNumSamples - 1, nNumInputs - 1)

			For i = 0 To nNumSamples - 1

				Do
					' Randomize reseeds from the system timer before every draw.
					Randomize()
					' Rnd returns a value in [0,1), so Int(nSize * Rnd()) falls in 0 to nSize-1.
					l = Int((j - k + 1) * Rnd()) + k
				Loop While abSelected(l)

				For m = 0 To nNumInputs - 1

					afDataSetOut(i, m) = afDataSetIn(l, m)

				Next m

				' The target comes from the same row l, which keeps each input row paired with its
				' target.
				afTargetOut(i) = afTargetIn(l)
				abSelected(l) = True

			Next i

			ResizeDataSet = nNumSamples

		Catch oException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)

			' After logging, the function returns 0 unless a result was already assigned.
			LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)

		End Try

	End Function

  Public Function CreateGrid(ByVal afDataSet(,) As Single, ByVal afTarget() As Single, ByVal lSize As Long, ByVal anInputTypes() As Integer, ByVal sUniqueID As String, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nIndividual As Integer) As Boolean

    Dim i As Integer
    Dim j As Integer
    Dim k As Integer
    Dim l As Integer
    Dim nVariable As Integer
    Dim fTemp As Single
		Dim nNumHits As Integer
		Dim nNumSortedData As Integer
    Dim nHits As Integer
    Dim nDataPerBin As Integer
		Dim nNumBins As Integer
    Dim fMax As Single
    Dim fMin As Single
    Dim fMaxTarget As Single
    Dim fMinTarget As Single
    Dim fMedianTarget As Single
    Dim fAvgTarget As Single
		Dim afData() As Single
		Dim afSortedTarget() As Single
		Dim afGrid(,) As Single
		Dim sMessage As String
		Dim pVariableStats() As VelnoMex.modMiningUtils.tVariableStatistics
		Dim sNativeException As String = String.Empty

		Try

			' One entry per input plus a final entry, index mnNumInputs, used for the target.
			' ReDim without Preserve discards earlier contents, including z-score values written
			' by RescaleDataSet.
			ReDim matVariableStats(mnNumInputs)
			
			' When mbDataMining is off, nothing below runs and the function returns False.
			If mbDataMining Then

				ReDim mabPerf(mnNumInputs - 1)
				SetBinArray(anInputTypes)
				ReDim afGrid(mnNumInputs - 1, mnMaxBins - 1)


				For nVariable = 0 To mnNumInputs - 1

					RaiseEvent Message("Discretizing Data Samples for " & IIf(bLong, "Long", "Short") & " Network (Input " & nVariable + 1 & " of " & CStr(mnNumInputs) & ").", "")

					nNumBins = manBins(nVariable)
					ReDim matVariableStats(nVariable).afAvg(nNumBins - 1)
					ReDim matVariableStats(nVariable).afMedian(nNumBins - 1)
					ReDim matVariableStats(nVariable).afMax(nNumBins - 1)
					ReDim matVariableStats(nVariable).afMin(nNumBins - 1)
					ReDim matVariableStats(nVariable).afBinHigh(nNumBins - 1)
					ReDim matVariableStats(nVariable).afBinLow(nNumBins - 1)
					ReDim matVariableStats(nVariable).anSamples(nNumBins - 1)
					ReDim matVariableStats(nVariable).afStDev(nNumBins - 1)
					ReDim matVariableStats(nVariable).afQuartileUp(nNumBins - 1)
					ReDim matVariableStats(nVariable).afQuartileDown(nNumBins - 1)
					' Arrays are reference types, so writes through pVariableStats land in
					' matVariableStats itself.
					pVariableStats = matVariableStats

					' Inputs other than binary and trinary are binned by equal counts. Binary and
					' trinary inputs get one bin per code value in the Else branch.
					mabPerf(nVariable) = anInputTypes(nVariable) <> VelnoMex.modAITypes.enuAIMeasurementType.enuBinary And anInputTypes(nVariable) <> VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary
					If mabPerf(nVariable) Then

						' The tie handling below groups equal values only when they are adjacent,
						' so afSortedTarget must come back sorted. Its values become the bin
						' bounds, while afData supplies the averaged values.
						nNumSortedData = GetSortedData(sUniqueID, afSortedTarget, afData, bLong, sSymbol, dStartDate, dEndDate, nIndividual, nVariable + 1)
						If nNumSortedData > 0 Then

							nHits = nNumSortedData
							' The first threshold is one equal share, for example 1000 samples
							' with mnNumBins 10 gives 100. Note that mnNumBins, not this
							' variable's nNumBins, sets the share and the bin limit.
							nDataPerBin = CInt(nHits / mnNumBins)
							l = 0
							nNumHits = 0
							fAvgTarget = 0
							fMedianTarget = 0
							fMin = Single.PositiveInfinity
							fMax = Single.NegativeInfinity
							fMinTarget = Single.PositiveInfinity
							fMaxTarget = Single.NegativeInfinity

							For i = 0 To nNumSortedData - 1

								' nNumHits counts samples across all bins so far and is compared
								' with a cumulative threshold. k counts only the current bin.
								nNumHits += 1
								k += 1

								fTemp = afData(i)
								fAvgTarget += fTemp
								fMedianTarget += afSortedTarget(i)
								fMin = Math.Min(fMin, fTemp)
								fMax = Math.Max(fMax, fTemp)
								fMinTarget = Math.Min(fMinTarget, afSortedTarget(i))
								fMaxTarget = Math.Max(fMaxTarget, afSortedTarget(i))

								If nNumHits >= nDataPerBin Then

									' Equal neighbours are pulled into the closing bin, so one
									' value never spans two bins and the query ranges do not
									' overlap. A bin can therefore exceed its share.
									Do While i < nNumSortedData - 1 AndAlso afSortedTarget(i + 1) = afSortedTarget(i)

										i += 1
										nNumHits += 1
										k += 1

										fTemp = afData(i)
										fAvgTarget += fTemp
										fMedianTarget += afSortedTarget(i)
										fMin = Math.Min(fMin, fTemp)
										fMax = Math.Max(fMax, fTemp)
										fMinTarget = Math.Min(fMinTarget, afSortedTarget(i))
										fMaxTarget = Math.Max(fMaxTarget, afSortedTarget(i))

									Loop

									' afMedian receives the mean of the afSortedTarget values in
									' the bin. afAvg, afMin and afMax describe afData values, and
									' afBinLow/afBinHigh bound the range that
									' GetSortedTargetPerBin queries.
									pVariableStats(nVariable).anSamples(l) = k
									pVariableStats(nVariable).afBinLow(l) = fMinTarget
									pVariableStats(nVariable).afBinHigh(l) = fMaxTarget
									pVariableStats(nVariable).afAvg(l) = fAvgTarget / k
									pVariableStats(nVariable).afMedian(l) = fMedianTarget / k
									pVariableStats(nVariable).afMin(l) = fMin
									pVariableStats(nVariable).afMax(l) = fMax

									l += 1
									fAvgTarget = 0
									fMedianTarget = 0
									k = 0
									fMin = Single.PositiveInfinity
									fMax = Single.NegativeInfinity
									fMinTarget = Single.PositiveInfinity
									fMaxTarget = Single.NegativeInfinity

									' The next threshold is the samples already binned plus one
									' share, capped at the total so the last sample can close a
									' bin. For example, if ties made the first bin 105, the next
									' closes at 205 rather than 200.
									nDataPerBin = 0
                  For j = 0 To l - 1

                    nDataPerBin += pVariableStats(nVariable).anSamples(j)

                  Next j
									nDataPerBin += CInt(nHits / mnNumBins)
									If nDataPerBin > nHits Then nDataPerBin = nHits

									' Once mnNumBins bins are written the loop stops, and any
									' later samples are counted in no bin.
									If l = mnNumBins Then Exit For

								End If

							Next i

						End If

					Else

						' In this branch, bin l holds the samples whose coded input equals l
						' exactly.
						sMessage = TL("Creating Grid for " & IIf(bLong, "Long", "Short") & " Network (Input " & nVariable + 1 & " of " & CStr(mnNumInputs) & ").")
						For l = 0 To nNumBins - 1

							nHits = 0
							fAvgTarget = 0
							k = 0
							fMin = Single.PositiveInfinity
							fMax = Single.NegativeInfinity

							' Each bin scans all lSize samples, and afDataSet is indexed
							' (variable, sample) here.
							For i = 0 To lSize - 1

								If afDataSet(nVariable, i) = l Then

									fTemp = afTarget(i)
									fMin = Math.Min(fMin, fTemp)
									fMax = Math.Max(fMax, fTemp)
									fAvgTarget += fTemp
									nHits += 1
                End If

              If i Mod 250 = 0 Then RaiseEvent Message(sMessage, TL("%1%", Format((i * (l + 1) / (lSize * nNumBins)) * 100, "#.00")))

            Next i

            ' A bin with no match keeps anSamples 0, which makes CalculateStatistics skip it.
            If nHits > 0 Then

              pVariableStats(nVariable).afAvg(l) = fAvgTarget / nHits
              pVariableStats(nVariable).afMin(l) = fMin
              pVariableStats(nVariable).afMax(l) = fMax
              pVariableStats(nVariable).anSamples(l) = nHits

            End If

            ' Equal low and high bounds make GetSortedTargetPerBin use an equality test for this
            ' code.
            pVariableStats(nVariable).afMedian(l) = l
            pVariableStats(nVariable).afBinLow(l) = l
            pVariableStats(nVariable).afBinHigh(l) = l

          Next l


        End If

        ' DoEvents lets queued events run between variables. A set mbQuit ends the run, and the
        ' True result reports that it stopped early.
        goProcess.DoEvents(True)
        If mbQuit Then

          CreateGrid = True
          Exit Try

        End If

      Next nVariable
 
      ' This must follow the loop, because it reads the anSamples, afAvg and bin bounds written
      ' above.
      CalculateStatistics(sUniqueID, sSymbol, dStartDate, dEndDate, nIndividual, bLong)

      ' CalculateStatistics returns as soon as mbQuit is set, so the flag is checked again here.
      If mbQuit Then

        CreateGrid = True
        Exit Try

      End If

      CreateGrid = False

      End If

    Catch oException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)

      LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)

    End Try

  End Function

  ''' <summary>
  ''' Second pass over the bins that fills afStDev, afQuartileUp and afQuartileDown from each bin's
  ''' rows, re-read in Target order.
  ''' </summary>
  Private Sub CalculateStatistics(ByVal sUniqueID As String, _
                                  ByVal sSymbol As String, _
                                  ByVal dStartDate As Date, _
                                  ByVal dEndDate As Date, _
                                  ByVal nIndividual As Integer, _
                                  ByVal bLong As Boolean)

    Dim i As Integer
    Dim nVariable As Integer
    Dim l As Integer
    Dim fAvgTargetVariable As Single
    Dim fStDev As Single
    Dim nHits As Integer
		Dim nNumBins As Integer
		Dim afTarget() As Single
		Dim sMessage As String
    Dim pVariableStats() As VelnoMex.modMiningUtils.tVariableStatistics

    sMessage = TL("Calculating Statistics for " & IIf(bLong, "Long", "Short") & " Network.")

    RaiseEvent Message(sMessage, TL("%1%", Format(0, "#.00")))

    For nVariable = 0 To mnNumInputs - 1

      nNumBins = manBins(nVariable)
      pVariableStats = matVariableStats
      For l = 0 To nNumBins - 1

						' Empty bins are skipped, so their deviation and quartiles stay 0.
						If pVariableStats(nVariable).anSamples(l) > 0 Then

							fStDev = 0
							nHits = 0
							' The deviation is measured around the bin mean stored by CreateGrid,
							' not a mean recomputed from the fetched rows.
							fAvgTargetVariable = pVariableStats(nVariable).afAvg(l)
							nHits = GetSortedTargetPerBin(sUniqueID, afTarget, bLong, sSymbol, dStartDate, dEndDate, nIndividual, nVariable + 1, pVariableStats(nVariable).afBinLow(l), pVariableStats(nVariable).afBinHigh(l))

							For i = 0 To nHits - 1

								fStDev += (afTarget(i) - fAvgTargetVariable) ^ 2

							Next i

							' The sample deviation divides by nHits-1, so a single row leaves all
							' three values at 0.
							If nHits > 1 Then

								pVariableStats(nVariable).afStDev(l) = CSng(Math.Sqrt(fStDev / (nHits - 1)))
								' CInt rounds half to even, so nHits 10 gives a lower index
								' CInt(2.5)=2 and an upper index Min(9, CInt(7.5)=8)=8. Min keeps
								' the upper index in range.
								pVariableStats(nVariable).afQuartileUp(l) = afTarget(CInt(Math.Min(nHits - 1, ((nHits / 4) * 3))))
								pVariableStats(nVariable).afQuartileDown(l) = afTarget(CInt(nHits / 4))

							End If

						End If

            ' For example, with 4 inputs and 5 bins, variable 1 bin 2 reports (0.25 + 3/20) * 100
            ' = 40.00.
            RaiseEvent Message(sMessage, TL("%1%", Format(((CDbl(nVariable) / CDbl(mnNumInputs)) + ((CDbl(l) + 1) / CDbl((mnNumInputs * nNumBins)))) * 100, "#.00")))
            ' This returns before DoEvents, and CreateGrid checks mbQuit again afterwards.
            If mbQuit Then Return
            goProcess.DoEvents(True)

          Next l

    Next nVariable

  End Sub

  ''' <summary>
  ''' Returns the Target values of the rows whose Input column falls in one bin, ascending, and
  ''' their count.
  ''' </summary>
  Private Function GetSortedTargetPerBin(ByVal sUniqueID As String, ByRef afTarget() As Single, ByVal bLong As Boolean, ByVal sSymbol As String, ByVal dStartDate As Date, ByVal dEndDate As Date, ByVal nIndividual As Integer, ByVal nVariable As Integer, ByVal fBinLow As Single, ByVal fBinHigh As Single) As Integer

		Dim oAdoConnection As VelnoMex.CADOConnection
		Dim oDataTable As DataTable
		Dim sSQL As String
		Dim sTable As String
		Dim i As Integer
		Dim nNumData As Integer

		' A new connection is opened per call, which means once per non-empty bin.
		oAdoConnection = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
		oAdoConnection.Open()

    ' Long and short networks use separate tables, each prefixed with sUniqueID.
    sTable = sUniqueID & IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE)
		Dim sWHERE As String
		sWHERE = AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, True)

		sSQL = "SELECT * FROM [" & sTable & "]" & sWHERE
		' USE = 1 is joined with WHERE or AND, depending on whether AddWhereStatement returned a
		' clause.
		sSQL = sSQL & IIf(sWHERE.Length = 0, " WHERE ", " AND ") & "USE = 1"
		If fBinLow = fBinHigh Then

			' "R" with the invariant culture writes a round-trip literal with a '.' separator,
			' whatever the locale.
			sSQL = sSQL & " AND Input" & nVariable & " = " & fBinHigh.ToString("R", System.Globalization.CultureInfo.InvariantCulture)

		Else

      ' An infinite bound adds no condition, which leaves that side of the range open.
      If Not Single.IsNegativeInfinity(fBinLow) Then sSQL = sSQL & " AND Input" & nVariable & " >= " & fBinLow.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
      If Not Single.IsPositiveInfinity(fBinHigh) Then sSQL = sSQL & " AND Input" & nVariable & " <= " & fBinHigh.ToString("R", System.Globalization.CultureInfo.InvariantCulture)

		End If

		' CalculateStatistics indexes quartiles by position, so the ascending order is required.
		sSQL = sSQL & " ORDER BY Target ASC"

		oDataTable = oAdoConnection.GetDataTable(sSQL, sTable)

		' With no table, afTarget is left untouched and 0 is returned.
		If Not oDataTable Is Nothing Then

			nNumData = oDataTable.Rows.Count
			ReDim afTarget(nNumData - 1)

			For i = 0 To nNumData - 1

				afTarget(i) = CSng(oDataTable.Rows(i).Item("Target"))

			Next i

			oDataTable.Dispose()
			oDataTable = Nothing

		End If

		oAdoConnection.Close()
		oAdoConnection.Dispose()

    Return nNumData

  End Function

  ''' <summary>
  ''' Scales the training set and, when enabled, the validation and generalization sets, through
  ''' Rescale, using one column index per input and nNumInputs for targets.
  ''' </summary>
  Public Sub RescaleDataSet(ByVal nNumInputs As Integer, ByRef afDataSet(,) As Single, ByRef afTarget() As Single, ByRef afDataValidation(,) As Single, ByRef afTargetValidation() As Single, ByRef afDataGeneralization(,) As Single, ByRef afTargetGeneralization() As Single, ByVal lSize As Long, ByVal anInputTypes() As Integer, ByVal bPostTraining As Boolean)

    Dim sNativeException As String = String.Empty

    Try

      Dim aafTempDataSet(,) As Single
      Dim afTempTarget() As Single
      Dim dVarX As Double
      Dim dVarS2 As Double
      Dim dVarS As Double
      Dim dTemp As Double
      Dim nVariable As Integer
      Dim i As Integer
      Dim j As Integer
      Dim x As Integer
      Dim y As Integer

      ' Only a call with bPostTraining False derives the grid and statistics from this training
      ' set. Later calls reuse them and only rewrite values.
      If Not bPostTraining Then

        ' One grid row per input plus the target row at index mnNumInputs, each holding
        ' GRID_POINTS+1 points.
        ReDim mafGrid(mnNumInputs, GRID_POINTS)
        ReDim mabPerf(mnNumInputs)

        ' Sorting works on clones, so afDataSet stays paired with afTarget. Each column of the
        ' copy is sorted on its own.
        aafTempDataSet = afDataSet.Clone()
        afTempTarget = afTarget.Clone()

        For nVariable = 0 To nNumInputs - 1
          
          RaiseEvent Message("Rescaling Data Samples for " & IIf(True, "Long", "Short") & " Network (Input " & nVariable + 1 & " of " & CStr(mnNumInputs) & ").", " ")

          ' This exchange sort orders the column ascending, at lSize squared comparisons per
          ' column.
          For i = 0 To lSize - 1

            For j = 0 To lSize - 1

              If j > i Then

                If aafTempDataSet(i, nVariable) > aafTempDataSet(j, nVariable) Then

                  dTemp = aafTempDataSet(j, nVariable)
                  aafTempDataSet(j, nVariable) = aafTempDataSet(i, nVariable)
                  aafTempDataSet(i, nVariable) = dTemp

                End If

              End If

            Next j

          Next i

          For x = 0 To GRID_POINTS

            ' Point x takes the sorted value at fraction x/GRID_POINTS, so x=0 gives the minimum.
            ' At x=GRID_POINTS the index lSize is clipped to lSize-1, the maximum.
            mafGrid(nVariable, x) = aafTempDataSet(Math.Min((x / GRID_POINTS) * lSize, lSize - 1), nVariable)

          Next x

          mabPerf(nVariable) = anInputTypes(nVariable) <> VelnoMex.modAITypes.enuAIMeasurementType.enuBinary And anInputTypes(nVariable) <> VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary

        Next nVariable

        RaiseEvent Message("Rescaling Data Samples for " & IIf(True, "Long", "Short") & " Network (Target).", " ")

        For i = 0 To lSize - 1

          For j = 0 To lSize - 1

            If j > i Then

              If afTempTarget(i) > afTempTarget(j) Then

                dTemp = afTempTarget(j)
                afTempTarget(j) = afTempTarget(i)
                afTempTarget(i) = dTemp

              End If

            End If

          Next j

        Next i

        For y = 0 To GRID_POINTS

          mafGrid(nNumInputs, y) = afTempTarget(Math.Min((y / GRID_POINTS) * lSize, lSize - 1))

        Next y

        mabPerf(nNumInputs) = True

        ' Means and sample deviations (n-1) are taken from values not yet rescaled. Entry
        ' nNumInputs must already exist in matVariableStats, as CreateGrid's ReDim provides.
        If mnRescaleMethod = enuRescaleMethod.enuZScore Then

          For nVariable = 0 To nNumInputs - 1

            dVarX = 0
            dVarS2 = 0
            dVarS = 0
            For i = 0 To lSize - 1

              dVarX += afDataSet(i, nVariable)

            Next i

            ' With lSize 0 the mean stays 0, and with lSize 1 the deviation below stays 0.
            If lSize > 0 Then dVarX = dVarX / lSize

            For i = 0 To lSize - 1

              dVarS2 += (afDataSet(i, nVariable) - dVarX) ^ 2

            Next i

            If lSize > 1 Then dVarS = Math.Sqrt((dVarS2 / (lSize - 1)))

            matVariableStats(nVariable).dAverage = dVarX
            matVariableStats(nVariable).dStandardDeviation = dVarS

          Next nVariable

          dVarX = 0
          dVarS2 = 0
          dVarS = 0
          For j = 0 To lSize - 1

            dVarX += afTarget(j)

          Next j

          If lSize > 0 Then dVarX = dVarX / lSize

          For j = 0 To lSize - 1

            dVarS2 += (afTarget(j) - dVarX) ^ 2

          Next j

          If lSize > 1 Then dVarS = Math.Sqrt((dVarS2 / (lSize - 1)))

          matVariableStats(nNumInputs).dAverage = dVarX
          matVariableStats(nNumInputs).dStandardDeviation = dVarS

        End If

      End If

			' This runs in both modes, after any grid or statistics update above.
			For i = 0 To lSize - 1

				For j = 0 To nNumInputs - 1

          afDataSet(i, j) = Rescale(afDataSet(i, j), j)

        Next j

        afTarget(i) = Rescale(afTarget(i), nNumInputs)

      Next i

      ' A set is rescaled only when enabled and its upper bound is above 0, meaning two or more
      ' rows. It uses the training set's grid and statistics, so every set shares one scale.
      If mbValidation AndAlso ((Not afDataValidation Is Nothing) AndAlso (UBound(afDataValidation, 1) > 0)) Then

        For i = 0 To UBound(afDataValidation, 1)

          For j = 0 To nNumInputs - 1

            afDataValidation(i, j) = Rescale(afDataValidation(i, j), j)

          Next j

          afTargetValidation(i) = Rescale(afTargetValidation(i), nNumInputs)

        Next i

      End If

      If mbGeneralization AndAlso (Not afDataGeneralization Is Nothing) AndAlso (UBound(afDataGeneralization, 1) > 0) Then

        For i = 0 To UBound(afDataGeneralization, 1)

          For j = 0 To nNumInputs - 1

            afDataGeneralization(i, j) = Rescale(afDataGeneralization(i, j), j)

          Next j

          afTargetGeneralization(i) = Rescale(afTargetGeneralization(i), nNumInputs)

        Next i

      End If

    Catch oException As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeException)

      LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)

    End Try

  End Sub

End Class
