' Fits a straight line y = A + B·x by ordinary least squares, where each x is an index into a
' Single array and y is the value stored at that index, and it also evaluates lines and quadratics
' from their coefficients. Both LinearFit overloads return zeros for fewer than two points, pass
' exactly two points to the two-point PointSlope, and otherwise build the sums of squares in a
' single pass. The third output is the squared correlation SSxy² / (SSx·SSy), which is set to 1
' for two points or when every y is equal.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CLeastSquares
#Region "LinearFit"
  ''' <summary>
  ''' Uses anPoints(0) through anPoints(nNdxLastPoint) as the x indices, so nNdxLastPoint is an
  ''' index into the list, not a count. The guard checks bounds only for the first two indices, so
  ''' every later index must also lie within afData.
  ''' </summary>
  Public Shared Sub LinearFit( _
      ByVal afData() As Single, _
      ByVal anPoints As System.Collections.Generic.List(Of Integer), _
      ByVal nNdxLastPoint As Integer, _
      ByRef fCoefA As Double, _
      ByRef fCoefB As Double, _
      ByRef fCorrelationCoef As Single)
    Dim sNativeInfo As String = String.Empty

    Dim nNdx As Integer
    Dim nX As Integer
    Dim fY As Single

    Dim nItemCount As Integer
    Dim fMeanX As Double
    Dim fMeanY As Double
    Dim fSSx As Double
    Dim fSSy As Double
    Dim fSSxy As Double

    Try
      ' Need at least two points.
      If nNdxLastPoint >= 1 AndAlso anPoints.Count >= 2 Then
        If Not (afData Is Nothing) Then
          If UBound(afData) >= anPoints(0) AndAlso _
              UBound(afData) >= anPoints(1) Then GoTo Continue1
        End If
      End If

      ' Zeros mark unusable input: a short list, Nothing data, or one of the first two indices
      ' past the end of afData.
      fCoefA = 0
      fCoefB = 0
      fCorrelationCoef = 0
      Exit Sub

Continue1:
      If nNdxLastPoint = 1 Then
        ' Only two want to points so call this.
        PointSlope(anPoints(0), afData(anPoints(0)), anPoints(1), afData(anPoints(1)), fCoefA, fCoefB, fCorrelationCoef)
        Exit Sub
      End If

      'Calculate some statistics
      For nNdx = 0 To nNdxLastPoint
        nX = anPoints(nNdx)
        fY = afData(nX)

        nItemCount = nItemCount + 1
        fMeanX = fMeanX + nX
        ' Accumulates n, Σx, Σx², Σy, Σy² and Σxy; the means and centred sums are derived from
        ' them after the loop.
        fSSx = fSSx + CDbl(nX) ^ 2
        fMeanY = fMeanY + fY
        fSSy = fSSy + fY * fY
        fSSxy = fSSxy + nX * fY
      Next

      fMeanX = fMeanX / nItemCount
      fMeanY = fMeanY / nItemCount
      ' Centred sums use Σx² − n·mean². For example, x = 0, 1, 2 with y = 1, 3, 5 gives n = 3, SSx
      ' = 5 − 3 = 2, SSy = 35 − 27 = 8 and SSxy = 13 − 9 = 4.
      fSSx = fSSx - nItemCount * fMeanX * fMeanX
      fSSy = fSSy - nItemCount * fMeanY * fMeanY
      fSSxy = fSSxy - nItemCount * fMeanX * fMeanY

      ' Calculate coeficients.
      fCoefB = CSng(fSSxy / fSSx)
      ' Slope B = SSxy / SSx and intercept A = meanY − B·meanX, both rounded to Single precision;
      ' the example gives B = 2 and A = 1. If every x is equal, SSx is 0 and the Double division
      ' yields Infinity or NaN instead of throwing.
      fCoefA = CSng(fMeanY - fCoefB * fMeanX)
      ' In the example r² = 16 / (2·8) = 1. When all y values are equal the denominator would be
      ' zero, so that case is reported as 1.
      If fSSy = 0 Then
        fCorrelationCoef = 1
      Else
        fCorrelationCoef = CSng(fSSxy * fSSxy / (fSSx * fSSy))
      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ' Least Squares Fitting
  Public Shared Sub LinearFit( _
      ByVal afData() As Single, _
      ByVal nStartRec As Integer, _
      ByVal nEndRec As Integer, _
      ByRef fCoefA As Double, _
      ByRef fCoefB As Double, _
      ByRef fCorrelationCoef As Single)
    Dim sNativeInfo As String = String.Empty

    Dim nNdxLastPoint As Integer
    Dim nNdx As Integer
    Dim nX As Integer
    Dim fY As Single

    Dim nItemCount As Integer
    Dim fMeanX As Double
    Dim fMeanY As Double
    Dim fSSx As Double
    Dim fSSy As Double
    Dim fSSxy As Double

    Try
      ' Uses every index from nStartRec to nEndRec inclusive as x, so nNdxLastPoint is one less
      ' than the point count; for example, 10 to 11 is two points and goes to PointSlope. No
      ' bounds are checked, so both ends must lie within afData.
      nNdxLastPoint = nEndRec - nStartRec
      ' Need at least two points.
      If nNdxLastPoint < 1 Then
        fCoefA = 0
        fCoefB = 0
        fCorrelationCoef = 0
        Exit Sub
      End If

      If nNdxLastPoint = 1 Then
        ' Only two want to points so call this.
        PointSlope(nStartRec, afData(nStartRec), nEndRec, afData(nEndRec), fCoefA, fCoefB, fCorrelationCoef)
        Exit Sub
      End If

      'Calculate some statistics
      For nNdx = nStartRec To nEndRec
        nX = nNdx
        fY = afData(nX)

        nItemCount = nItemCount + 1
        fMeanX = fMeanX + nX
        fSSx = fSSx + CDbl(nX) ^ 2
        fMeanY = fMeanY + fY
        fSSy = fSSy + fY * fY
        fSSxy = fSSxy + nX * fY
      Next

      fMeanX = fMeanX / nItemCount
      fMeanY = fMeanY / nItemCount
      ' Consecutive x values make SSx positive whenever there are three or more points, so the
      ' slope division below never divides by zero.
      fSSx = fSSx - nItemCount * fMeanX * fMeanX
      fSSy = fSSy - nItemCount * fMeanY * fMeanY
      fSSxy = fSSxy - nItemCount * fMeanX * fMeanY

      ' Calculate coeficients.
      fCoefB = CSng(fSSxy / fSSx)
      fCoefA = CSng(fMeanY - fCoefB * fMeanX)
      If fSSy = 0 Then
        fCorrelationCoef = 1
      Else
        fCorrelationCoef = CSng(fSSxy * fSSxy / (fSSx * fSSy))
      End If

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub
#End Region

#Region "PointSlope"
  ' Calculate the coeficients from two points
  Public Shared Sub PointSlope( _
      ByVal nX1 As Integer, _
      ByVal fY1 As Single, _
      ByVal nX2 As Integer, _
      ByVal fY2 As Single, _
      ByRef fCoefA As Double, _
      ByRef fCoefB As Double, _
      ByRef fCorrelationCoef As Single)
    Dim sNativeInfo As String = String.Empty
    Try
      ' Calculate coeficients.
      fCoefB = (fY1 - fY2) / (nX1 - nX2)
      ' Slope comes from the two points and the intercept passes through the first. For example,
      ' (2, 5) and (4, 9) give B = (5 − 9) / (2 − 4) = 2 and A = 5 − 2·2 = 1. Equal x values
      ' divide by zero in Single arithmetic, giving Infinity or NaN.
      fCoefA = fY1 - fCoefB * nX1
      ' Two points always lie exactly on their own line, so the correlation is 1.
      fCorrelationCoef = 1

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ' Calculate the coeficients when you know the slope
  ' and a point
  Public Shared Function PointSlope( _
      ByVal nX1 As Single, _
      ByVal fY1 As Single, _
      ByVal fSlope As Double, _
      ByRef fCoefA As Double, _
      ByRef fCoefB As Double, _
      ByRef fCorrelationCoef As Single) As Double
    Dim sNativeInfo As String = String.Empty
    Try
      ' Calculate coeficients.
      fCoefB = fSlope
      ' Intercept from the given point and slope; for example, (3, 7) with slope 2 gives A = 1.
      ' The intercept is also the return value, which stays 0 if an exception is caught.
      fCoefA = fY1 - fCoefB * nX1
      fCorrelationCoef = 1
      PointSlope = fCoefA

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
#End Region

#Region "Linear"
  ' Calculate the value of an X.
  Public Shared Function Value( _
      ByVal fCoefA As Double, _
      ByVal fCoefB As Double, _
      ByVal fX As Single) As Double
    Dim sNativeInfo As String = String.Empty
    Try
      ' Evaluates A + B·x; if an exception is caught, the function returns 0.
      Value = fCoefA + fCoefB * fX

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
#End Region

#Region "Curve"
  ' Calculate the value of an X.
  Public Shared Function Value( _
      ByVal fCoefA As Single, _
      ByVal fCoefB As Single, _
      ByVal fCoefC As Single, _
      ByVal nX As Integer) As Single
    Dim sNativeInfo As String = String.Empty
    Try
      ' Evaluates the quadratic A + B·x + C·x² in Single arithmetic.
      Value = fCoefA + fCoefB * nX + fCoefC * nX * nX

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
#End Region

End Class
