Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Static helpers that fit lines as y = A + B*x, where x is the record index into the price array.
''' A is the intercept and B is the slope.
''' </summary>
Public Class CLeastSquares

	''' <summary>
	''' Fit a straight line through the given data points using simple least square method
	''' </summary>
	Public Shared Sub LinearFit(ByVal afData() As Single, ByVal anPoints As List(Of Integer), ByVal nNdxLastPoint As Integer, ByRef fCoefA As Double, ByRef fCoefB As Double, ByRef fCorrelationCoef As Single)

		Dim nNdxRec As Integer, fData As Single, nCount As Integer
		Dim fSumX As Double, fSumX2 As Double, fSumY As Double, fSumY2 As Double, fSumXY As Double
		Dim fMeanX As Double, fMeanY As Double
		Dim fSSx As Double, fSSy As Double, fSSxy As Double
		Dim nNdx As Integer
		' The 'x values are implied
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		' First populate our x and y value arrays to do the fit on
		'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

		Dim sNativeExceptionInfo As String = String.Empty

		Try

			' nNdxLastPoint is the last position in anPoints that is used, so the fit takes
			' nNdxLastPoint + 1 points. All outputs are zeroed when fewer than two points are
			' available.
			If nNdxLastPoint < 1 OrElse anPoints.Count < 2 OrElse afData Is Nothing OrElse UBound(afData) < anPoints(0) OrElse UBound(afData) < anPoints(1) Then
				' Assume we ran out of data somehow; may need to review logic in the calling function to protect against this
				fCoefA = 0.0#
				fCoefB = 0.0#
				fCorrelationCoef = 0.0#
				' Note: This eventually leads to an exception at some level. Think it is caught off the OTWindow level.
				Exit Sub
			End If

			' With exactly two points the line runs straight through them and the correlation is
			' 1.
			If nNdxLastPoint = 1 Then
				PointSlope(anPoints(0), afData(anPoints(0)), anPoints(1), afData(anPoints(1)), fCoefA, fCoefB, fCorrelationCoef)
			Else

				' Use least squares regression for a longer line.

				' Tweaked to handle the end of the data (in some drastic price move situation)
				For nNdx = 0 To nNdxLastPoint
					nNdxRec = anPoints(nNdx)
					fData = afData(nNdxRec)
					nCount += 1
					fSumX += nNdxRec											' Actually, we generate this on the fly, but real guys would use it
					' Example: x = 0, 1, 2 gives a sum of squares of 5. With a mean of 1 and n =
					' 3, fSSx = 5 - 3 = 2.
					fSumX2 += nNdxRec ^ 2
					fSumY += fData
					fSumY2 += fData * fData
					fSumXY += nNdxRec * fData
				Next
				fMeanX = fSumX / nCount
				fMeanY = fSumY / nCount
				fSSx = fSumX2 - (nCount * fMeanX * fMeanX)							' sum of squares of x	- Using this to compensate for roundoff errors
				fSSy = fSumY2 - (nCount * fMeanY * fMeanY)							' sum of squares of y
				fSSxy = fSumXY - (nCount * fMeanX * fMeanY)							' "product moment" of x and y

				' Now crunch the numbers
				fCoefB = CSng(fSSxy / fSSx)												' Slope
				' The slope was already rounded to Single, so the intercept is computed from the
				' rounded slope.
				fCoefA = CSng(fMeanY - (fCoefB * fMeanX))										' y intercept
				' Equal y values make fSSy zero, and the ratio below would be 0/0. The correlation
				' is forced to 1 instead.
				If fSSy = 0.0# Then
					' Set full correlation for this special situation.  Unlikely to occur
					fCorrelationCoef = 1
				Else
					' This is r squared, so it stays between 0 and 1. Example: x = 0, 1, 2 and y =
					' 1, 3, 5 give fSSxy = 4, fSSx = 2 and fSSy = 8, so 16 / 16 = 1.
					fCorrelationCoef = CSng((fSSxy * fSSxy) / (fSSx * fSSy))						' Coefficient of correlation. 1 means a perfect match
				End If
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			' The catch runs only when FilterNativeException returns True. Otherwise the exception
			' propagates, and the ByRef outputs keep whatever was assigned before the failure.
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
							"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try

	End Sub
	'=========================================================================================================================
	Public Shared Sub LinearFit(ByVal afData() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef fCoefA As Double, ByRef fCoefB As Double, ByRef fCorrelationCoef As Single)

		Dim nNdxRec As Integer, fData As Single, nCount As Integer
		Dim fSumX As Double, fSumX2 As Double, fSumY As Double, fSumY2 As Double, fSumXY As Double
		Dim fMeanX As Double, fMeanY As Double
		Dim fSSx As Double, fSSy As Double, fSSxy As Double
		Dim nMemberCount As Integer

		' The 'x values are implied
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
		' First populate our x and y value arrays to do the fit on
		''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

		Dim sNativeExceptionInfo As String = String.Empty

		Try

			' This counts intervals, not points. The range covers nMemberCount + 1 records, so
			' nEndRec must exceed nStartRec.
			nMemberCount = nEndRec - nStartRec
			If nMemberCount < 1 Then
				fCoefA = 0.0#
				fCoefB = 0.0#
				fCorrelationCoef = 0.0#
				Exit Sub
			End If

			' If nMemberCount = 1, this should not create a good regression, but rather simply take slope between the two points.
			' Otherwise we can wind up with factor missing some unusual points
			If nMemberCount = 1 Then
				PointSlope(nStartRec, afData(nStartRec), nEndRec, afData(nEndRec), fCoefA, fCoefB, fCorrelationCoef)
			Else


				' Use least squares regression for a longer line.

				' Tweaked to handle the end of the data (in some drastic price move situation)
				For nNdxRec = nStartRec To nEndRec
					fData = afData(nNdxRec)
					nCount += 1
					fSumX += nNdxRec											' Actually, we generate this on the fly, but real guys would use it
					' This product is taken in Double, so a large index does not overflow the
					' Integer range.
					fSumX2 += CDbl(nNdxRec) * nNdxRec							' From Math.Pow(): "Use of this method to calculate squares and cubes is not recommended; instead, multiply the number by itself." (Dah!)
					fSumY += fData
					fSumY2 += fData * fData
					fSumXY += nNdxRec * fData
				Next
				fMeanX = fSumX / nCount
				fMeanY = fSumY / nCount
				fSSx = fSumX2 - (nCount * fMeanX * fMeanX)							' sum of squares of x	- Using this to compensate for roundoff errors
				fSSy = fSumY2 - (nCount * fMeanY * fMeanY)							' sum of squares of y
				fSSxy = fSumXY - (nCount * fMeanX * fMeanY)							' "product moment" of x and y

				' Now crunch the numbers
				fCoefB = CSng(fSSxy / fSSx)												' Slope
				fCoefA = CSng(fMeanY - (fCoefB * fMeanX))										' y intercept
				If fSSy = 0.0# Then
					' Set full correlation for this special situation.  Unlikely to occur
					fCorrelationCoef = 1
				Else
					fCorrelationCoef = CSng((fSSxy * fSSxy) / (fSSx * fSSy))						' Coefficient of correlation. 1 means a perfect match
				End If
			End If

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
							"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try

	End Sub
	'=========================================================================================================================

	Public Shared Sub PointSlope(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, ByRef fCoefA As Double, ByRef fCoefB As Double, ByRef fCorrelationCoef As Single)

		' Fit a line through two points
		Dim sNativeExceptionInfo As String = String.Empty

		Try

			' nX1 must differ from nX2, or the divisor is zero.
			fCoefB = (fY1 - fY2) / (nX1 - nX2)											' Slope
			fCoefA = fY1 - (fCoefB * nX1)										' y intercept
			fCorrelationCoef = 1.0											' A perfect fit for the specified point
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
							"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try

	End Sub
	'=========================================================================================================================
	Public Shared Function PointSlope(ByVal nX1 As Single, ByVal fY1 As Single, ByVal fSlope As Double, ByRef fCoefA As Double, ByRef fCoefB As Double, ByRef fCorrelationCoef As Single) As Double

		' Fit a line (supply the slope)
		Dim sNativeExceptionInfo As String = String.Empty

		Try

			fCoefB = fSlope													' Slope
			fCoefA = fY1 - (fCoefB * nX1)										' y intercept
			fCorrelationCoef = 1.0											' A perfect fit for the specified point
			' The intercept is also returned, so callers can use the result inline. After a logged
			' exception the function returns 0.
			Return fCoefA
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
							"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try

	End Function
	'=========================================================================================================================

	Public Shared Function Value(ByVal fCoefA As Double, ByVal fCoefB As Double, ByVal fX As Single) As Double

		Dim sNativeExceptionInfo As String = String.Empty

		Try

			' Example: A = 10, B = 0.5 and x = 4 give 12.
			Return fCoefA + (fCoefB * fX)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
							"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try

	End Function
	'=========================================================================================================================

	Public Shared Function Value(ByVal fCoefA As Single, ByVal fCoefB As Single, ByVal fCoefC As Single, ByVal nX As Integer) As Single

		Dim sNativeExceptionInfo As String = String.Empty

		Try

			' This is a quadratic, A + B*x + C*x². The products run left to right in Single, so nX
			' * nX is never an Integer product. Example: A = 1, B = 2, C = 3 and x = 2 give 17.
			Return fCoefA + (fCoefB * nX) + (fCoefC * nX * nX)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
							"NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

		End Try

	End Function
	'=========================================================================================================================

End Class
