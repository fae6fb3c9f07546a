Option Strict Off
Option Explicit On

imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Public Module modGraphUtils

	Public Const FLT_CEIL As Single = 3.4028235E+38!
	Public Const FLT_FLOOR As Single = -3.4028235E+38!
	Public Const GWL_HWNDPARENT As Short = -8
	Public Const BOX_DIM As Short = 3
	Public Const SELECTEDCOLOR As Integer = &HFFFFFF40 'This is just a tranformed 64 COLOR

	'Find if the Pt (x,y) is no more than
	'"dTolerance" far from the segment (X0,Y0)-(X1,Y1)
	'Return True if it is, False otherwise
	Function PointOnLine(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal fTolerance As Single) As Boolean
		Dim sErr As String
		Dim fDist As Double

		sErr = String.Empty
		' Exceptions are caught only when FilterNativeException returns True; others propagate.
		' After a logged error, a function returns its type's default value, such as False or 0.
		Try
			If (x1 = x0) And (y1 = y0) Then
				'this is a point, not a line
				PointOnLine = (x = x0 And y = y0)
				Exit Function
			End If

			' This is the perpendicular distance to the infinite line through both points, so
			' points beyond the ends also match. Example: line (0,0)-(10,0) with point (5,3) gives
			' 30 / 10 = 3.
			fDist = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))
			PointOnLine = (fDist <= fTolerance)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'Find if the Pt (x,y) is no more than
	'"dTolerance" far from the arc (X0,Y0)-(X1,Y1)
	'Return True if it is, False otherwise
	Function PointOnArc(ByVal x As Single, ByVal y As Single, ByVal xLeft As Single, ByVal yTOp As Single, ByVal xRight As Single, ByVal yBottom As Single, ByVal fTolerance As Single) As Boolean
		Dim X0 As Single
		Dim Y0 As Single
		Dim X1 As Single
		Dim Y1 As Single
		Dim xm As Single
		Dim ym As Single
		Dim fDeltaX As Single
		Dim bRet As Boolean
		Dim sErr As String
		Dim fDist As Double

		sErr = String.Empty
		Try
			' A degenerate box returns False here, unlike PointOnLine, which tests for equality.
			If xLeft = xRight And yTOp = yBottom Then
				'this is a point, not an arc
				PointOnArc = False
				Exit Function
			End If

			xm = (xLeft + xRight) / 2
			ym = (yTOp + yBottom) / 2

			X1 = Math.Abs(xm - xLeft)
			Y1 = Math.Abs(ym - yTOp)

			Dim TG As Single
			TG = (ym - y) / (xm - x)
			' xm and ym are the centre, and X1 and Y1 are the half-axes of the bounding ellipse.
			' fDeltaX is the x offset, from the centre, of the ellipse point on the line of slope
			' TG through the centre and (x, y). Both points where that line crosses the ellipse
			' are tested. Example: box 0,0-20,10 with point (20,5) gives TG = 0, fDeltaX = 10 and
			' the point (20,5), at distance 0.
			fDeltaX = Math.Sqrt((X1 * Y1) ^ 2 / (Y1 ^ 2 + (X1 * TG) ^ 2))
			Y0 = TG * fDeltaX + ym
			X0 = xm + fDeltaX
			'Distance between this PT and the EndPoint 1
			fDist = Math.Sqrt((x - X0) ^ 2 + (y - Y0) ^ 2)
			bRet = (fDist <= fTolerance)

			If Not bRet Then
				Y0 = ym - (TG * fDeltaX)
				X0 = xm - fDeltaX
				'Distance between thos PT and the EndPoint 2
				fDist = Math.Sqrt((x - X0) ^ 2 + (y - Y0) ^ 2)
				bRet = (fDist <= fTolerance)
			End If

			PointOnArc = bRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'Find if the Pt (x,y) is no more than
	'"dTolerance" far from the segment (X0,Y0)-(X1,Y1)
	'Return True if it is, False otherwise
	Function PointOnSegment(ByVal x As Single, ByVal y As Single, ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single, ByVal fTolerance As Single) As Boolean
		Dim fDist As Single
		Dim sErr As String

		sErr = String.Empty
		Try
			If (x0 = x1) And (y0 = y1) Then
				'this is a point, not a segment
				PointOnSegment = (x = x0 And y = y0)
				Exit Function
			End If

			'If the (X, Y) point is far from the segment rectangle, then exit
			If Not (x >= Math.Min(x0, x1) - fTolerance And x <= Math.Max(x0, x1) + fTolerance And (y >= Math.Min(y0, y1) - fTolerance And y <= Math.Max(y0, y1) + fTolerance)) Then Exit Function

			'calculate the distance from this line that
			'is perpendicular from the point and the line
			fDist = Math.Abs(((y0 - y1) * x + (x1 - x0) * y + (x0 * y1 - x1 * y0)) / Math.Sqrt((x1 - x0) * (x1 - x0) + (y1 - y0) * (y1 - y0)))
			PointOnSegment = (fDist <= fTolerance)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'Find if the Pt (x,y) is no more than
	'"dTolerance" far from the segment (X0,Y0)-(X1,Y1)
	'Return True if it is, False otherwise
	Function PointOnSegmentEx(ByRef tyP As ZenveLor.TypePoint, ByRef tyP1 As ZenveLor.TypePoint, ByRef tyP2 As ZenveLor.TypePoint, ByVal dTolerance As Double) As Boolean
		Dim dDist As Double
		Dim sErr As String
		Dim dX0 As Double
		Dim dY0 As Double
		Dim dX1 As Double
		Dim dY1 As Double


		sErr = String.Empty
		Try
			If (tyP1.dX = tyP2.dX) And (tyP1.dY = tyP2.dY) Then
				'this is a point, not a segment
				PointOnSegmentEx = (tyP.dX = tyP1.dX) And (tyP.dY = tyP1.dY)

				Exit Function
			End If

			' The box bounds are narrowed to Single, while the distance below uses Double.
			dX0 = Math.Min(CSng(tyP1.dX), CSng(tyP2.dX))
			dX1 = Math.Max(CSng(tyP1.dX), CSng(tyP2.dX))
			dY0 = Math.Min(CSng(tyP1.dY), CSng(tyP2.dY))
			dY1 = Math.Max(CSng(tyP1.dY), CSng(tyP2.dY))

			'If the (X, Y) point is far from the segment rectangle, then exit
			If Not (tyP.dX >= dX0 - dTolerance And tyP.dX <= dX1 + dTolerance And tyP.dY >= dY0 - dTolerance And tyP.dY <= dY1 + dTolerance) Then
				PointOnSegmentEx = False

				Exit Function
			End If

			'calculate the distance from this line that
			'is perpendicular from the point and the line
			dDist = Math.Abs(((tyP1.dY - tyP2.dY) * tyP.dX + (tyP2.dX - tyP1.dX) * tyP.dY + (tyP1.dX * tyP2.dY - tyP2.dX * tyP1.dY)) / Math.Sqrt((tyP2.dX - tyP1.dX) * (tyP2.dX - tyP1.dX) + (tyP2.dY - tyP1.dY) * (tyP2.dY - tyP1.dY)))
			PointOnSegmentEx = (dDist <= dTolerance)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try

	End Function
	'Round the TWO points fX0, fY0, fX1, fY1 so
	'that the line the so comed line will be parallel to
	'any line as the vector (fX0, fY0, fX1, fY)
	'This line is like to have a very small angle with
	'a line horizontal or vertical
	Sub RoundLineX(ByRef fX0 As Single, ByRef fY0 As Single, ByRef fX1 As Single, ByRef fY1 As Single)
		Dim fAng As Double
		Dim sErr As String

		sErr = String.Empty
		Try
			' For a horizontal line, or one that is vertical once rounded, only x is rounded and y
			' is left alone.
			If fY1 = fY0 Or Math.Round(fX1) = Math.Round(fX0) Then
				fX0 = Math.Round(fX0)
				fX1 = Math.Round(fX1)
				Exit Sub
			End If

			fAng = (fX1 - fX0) / (fY1 - fY0)

			fX0 = Math.Round(fX0)
			fX1 = Math.Round(fX1)

			' The two lines must stay in this order. fY1 = fY0 + (fX1 - fX0) / fAng keeps the
			' original slope over the rounded x span, and fY0 is then rebuilt from the new fY1,
			' which gives back fY0. Example: (0.4,0)-(10.6,2) gives fAng = 5.1, x = 0 and 11, and
			' fY1 = 11 / 5.1 ≈ 2.157, while fY0 stays 0.
			fY1 = (fX1 - fX0 + fY0 * fAng) / fAng
			fY0 = (fX0 - fX1 + fY1 * fAng) / fAng
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Sub
	'Find if the Pt (x,y) is inside the triangle
	'(X1, Y1), (X2, Y2), (X3, Y3)
	Function PointInsideTriangle(ByVal fX As Single, ByVal fY As Single, ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByVal fX3 As Single, ByVal fY3 As Single) As Boolean
		Dim sErr As String
		Dim fPe1, fPe2, fPe3 As Single

		sErr = String.Empty
		Try
			fPe1 = (fY - fY1) * (fX2 - fX1) - (fX - fX1) * (fY2 - fY1)
			fPe2 = (fY - fY3) * (fX1 - fX3) - (fX - fX3) * (fY1 - fY3)
			fPe3 = (fY - fY2) * (fX3 - fX2) - (fX - fX2) * (fY3 - fY2)

			'It is inside, if the signs of the PVectors are the same as the scalar products
			If fPe1 * fPe3 > 0 And fPe3 * fPe2 > 0 Then
				PointInsideTriangle = True
				Exit Function
			End If

			PointInsideTriangle = False
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'Give the string sVal to the byteArray abyVal assuming:
	'   the len(abyVal)>Len(sVal)
	' (It assign the static array in the very right way)
	Sub StringToByteArray(ByVal sVal As String, ByRef abyVal() As Byte)
		Dim sErr As String
		Dim i As Integer
		Dim nLen As Integer

		sErr = String.Empty
		Try
			' A string as long as the buffer or longer is cut to UBound - 1 characters, which leaves room
			' for the terminating 0. Example: "ABCDE" into a 4-byte array stores "AB" followed by
			' 0.
			If Len(sVal) > UBound(abyVal) Then sVal = Mid(sVal, 1, UBound(abyVal) - 1)

			nLen = Len(sVal)
			For i = 1 To nLen
				abyVal(i - 1) = CByte(Asc(Mid(sVal, i, 1)))
			Next i
			' For an empty string the loop does not run and i stays 1, so only abyVal(0) is set to
			' 0.
			abyVal(i - 1) = 0
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Sub

	Function ByteArrayToString(ByRef abyVal() As Byte) As String
		Dim sErr As String
		Dim i As Integer
		Dim sRet As String

		sErr = String.Empty
		Try
			sRet = ""
			' Reading stops at the first 0. The last element is never read, so at most UBound
			' characters come back.
			For i = 0 To UBound(abyVal) - 1
				If abyVal(i) = 0 Then Exit For
				sRet = sRet & Chr(CInt(abyVal(i)))
			Next i

			ByteArrayToString = sRet
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function

	'Find if a Point is inside a rectangle, or inside the extended
	'rectangle when the borders are TRUE
	Public Function PointInRect(ByRef tyP As ZenveLor.TypePoint, ByRef tyR1 As ZenveLor.TypePoint, ByRef tyR2 As ZenveLor.TypePoint, ByVal bBorders As Boolean) As Boolean
		Dim sErr As String

		sErr = String.Empty
		Try
			'If to check extrimes
			If bBorders = True Then
				' tyR1 must be the min corner and tyR2 the max corner. If they are swapped, the
				' result is always False.
				PointInRect = tyP.dX >= tyR1.dX And tyP.dX <= tyR2.dX And tyP.dY >= tyR1.dY And tyP.dY <= tyR2.dY
				Exit Function
			End If

			PointInRect = tyP.dX > tyR1.dX And tyP.dX < tyR2.dX And tyP.dY > tyR1.dY And tyP.dY < tyR2.dY
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function

	Public Function DisTypePoints(ByRef p1 As ZenveLor.TypePoint, ByRef p2 As ZenveLor.TypePoint) As Single
		Dim sErr As String

		sErr = String.Empty
		Try
			' The result is narrowed to Single.
			DisTypePoints = Math.Sqrt(Math.Abs((p2.dX - p1.dX) ^ 2 + (p2.dY - p1.dY) ^ 2))
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'find the intersection point between
	' segment A (TyA1, TyA2) and
	' segment B (TyB1, TyB2)
	' IP (X, Y) is the IntersectionPoint
	Public Function IntersectLineLine(ByRef tyA1 As ZenveLor.TypePoint, ByRef tyA2 As ZenveLor.TypePoint, ByRef tyB1 As ZenveLor.TypePoint, ByRef tyB2 As ZenveLor.TypePoint, ByRef tyIP As ZenveLor.TypePoint) As Boolean
		Dim sErr As String
		Dim dUA_Num, dUB_Num, dU_Den, dUA, dUB As Double

		sErr = String.Empty
		Try
			dUA_Num = (tyB2.dX - tyB1.dX) * (tyA1.dY - tyB1.dY) - (tyB2.dY - tyB1.dY) * (tyA1.dX - tyB1.dX)
			dUB_Num = (tyA2.dX - tyA1.dX) * (tyA1.dY - tyB1.dY) - (tyA2.dY - tyA1.dY) * (tyA1.dX - tyB1.dX)

			dU_Den = (tyB2.dY - tyB1.dY) * (tyA2.dX - tyA1.dX) - (tyB2.dX - tyB1.dX) * (tyA2.dY - tyA1.dY)

			'if the lines are parallel
			If dU_Den = 0 Then
				IntersectLineLine = False

				Exit Function
			End If

			' dUA and dUB are the positions along A and B. Both must lie in [0,1] for the hit to
			' be on both segments. Example: A (0,0)-(2,2) and B (0,2)-(2,0) give -4 / -8 = 0.5, so
			' the hit is (1,1). Collinear segments also give dU_Den = 0. tyIP is written only on a
			' True result.
			dUA = dUA_Num / dU_Den
			dUB = dUB_Num / dU_Den

			If dUA >= 0 And dUA <= 1 And dUB >= 0 And dUB <= 1 Then
				tyIP.dX = tyA1.dX + dUA * (tyA2.dX - tyA1.dX)
				tyIP.dY = tyA1.dY + dUA * (tyA2.dY - tyA1.dY)

				IntersectLineLine = True

				Exit Function
			End If

			'If here, the lines have not intersection points so exit
			IntersectLineLine = False
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try

	End Function
	'find the intersection point between
	' segment A (TyA1, TyA2) and
	' segment B (TyB1, TyB2)
	' IP (X, Y) is the IntersectionPoint
	Public Function IntersectRayRay(ByRef tyA1 As ZenveLor.TypePoint, ByRef tyA2 As ZenveLor.TypePoint, ByRef tyB1 As ZenveLor.TypePoint, ByRef tyB2 As ZenveLor.TypePoint, ByRef tyIP As ZenveLor.TypePoint) As Boolean
		Dim sErr As String
		Dim dUA_Num, dUB_Num, dU_Den, dUA As Double

		sErr = String.Empty
		Try
			dUA_Num = (tyB2.dX - tyB1.dX) * (tyA1.dY - tyB1.dY) - (tyB2.dY - tyB1.dY) * (tyA1.dX - tyB1.dX)
			dUB_Num = (tyA2.dX - tyA1.dX) * (tyA1.dY - tyB1.dY) - (tyA2.dY - tyA1.dY) * (tyA1.dX - tyB1.dX)

			dU_Den = (tyB2.dY - tyB1.dY) * (tyA2.dX - tyA1.dX) - (tyB2.dX - tyB1.dX) * (tyA2.dY - tyA1.dY)

			'if the lines are parallel
			If dU_Den = 0 Then
				IntersectRayRay = False

				Exit Function
			End If

			' There is no range check on dUA, so this is the crossing of the two infinite lines,
			' and any pair that is not parallel returns True.
			dUA = dUA_Num / dU_Den

			tyIP.dX = tyA1.dX + dUA * (tyA2.dX - tyA1.dX)
			tyIP.dY = tyA1.dY + dUA * (tyA2.dY - tyA1.dY)

			IntersectRayRay = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'find the intersection point between
	' ray A (TyA1, TyA2) and
	' segment B (TyB1, TyB2)
	' IP (X, Y) is the IntersectionPoint
	Public Function IntersectRayLine(ByRef tyA1 As ZenveLor.TypePoint, ByRef tyA2 As ZenveLor.TypePoint, ByRef tyB1 As ZenveLor.TypePoint, ByRef tyB2 As ZenveLor.TypePoint, ByRef tyIP As ZenveLor.TypePoint) As Boolean
		Dim sErr As String
		Dim dUA_Num, dUB_Num, dU_Den, dUA As Double

		sErr = String.Empty
		Try
			dUA_Num = (tyB2.dX - tyB1.dX) * (tyA1.dY - tyB1.dY) - (tyB2.dY - tyB1.dY) * (tyA1.dX - tyB1.dX)
			dUB_Num = (tyA2.dX - tyA1.dX) * (tyA1.dY - tyB1.dY) - (tyA2.dY - tyA1.dY) * (tyA1.dX - tyB1.dX)

			dU_Den = (tyB2.dY - tyB1.dY) * (tyA2.dX - tyA1.dX) - (tyB2.dX - tyB1.dX) * (tyA2.dY - tyA1.dY)

			'if the lines are parallel
			If dU_Den = 0 Then
				IntersectRayLine = False

				Exit Function
			End If

			dUA = dUA_Num / dU_Den

			tyIP.dX = tyA1.dX + dUA * (tyA2.dX - tyA1.dX)
			tyIP.dY = tyA1.dY + dUA * (tyA2.dY - tyA1.dY)


			' The hit must lie within 0.005 of segment B, which checks it against B's ends as
			' well.
			IntersectRayLine = PointOnSegmentEx(tyIP, tyB1, tyB2, 0.005)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function
	'given a line described by the couple of point TyP1, TyP2 an a
	'rect described by the point tyR1, TyR2 as
	'top-left point, bottom-right point, it assign
	' TyPI1 the first instersection point and TyPI2 the second intersection point
	' if the inputs points tyP1, tyP2 are inside the rect the TyPI1 is = &
	' same for TyPI2 whit typ2
	Public Function IntersectLineRect(ByRef tyP1 As ZenveLor.TypePoint, ByRef tyP2 As ZenveLor.TypePoint, ByRef tyR1 As ZenveLor.TypePoint, ByRef tyR2 As ZenveLor.TypePoint, ByRef tyPI1 As ZenveLor.TypePoint, ByRef tyPI2 As ZenveLor.TypePoint) As Boolean
		Dim sErr As String
		Dim tyR(4) As ZenveLor.TypePoint
		Dim tyPI(3) As ZenveLor.TypePoint
		Dim bIsPI(3) As Boolean
		Dim nPI As Short
		Dim bP1InRect As Boolean
		Dim bP2InRect As Boolean
		Dim lIntersImage As Short
		Dim dDist, dMin As Double

		sErr = String.Empty
		Try
			' Strict test, so an end point lying on the border counts as outside.
			bP1InRect = PointInRect(tyP1, tyR1, tyR2, False)
			bP2InRect = PointInRect(tyP2, tyR1, tyR2, False)

			'if both the p1 and p2 point of the segmento are inside the Rect
			'exit with the tyPI1 = tyP1 and tyPI2 = typ2
			If bP1InRect And bP2InRect Then
				tyPI1.dX = tyP1.dX
				tyPI1.dY = tyP1.dY
				tyPI2.dX = tyP2.dX
				tyPI2.dY = tyP2.dY

				IntersectLineRect = True
				Exit Function
			End If

			' Five corners, with the last repeating the first, so that edge nPI runs from tyR(nPI)
			' to tyR(nPI + 1) for nPI = 0..3 without wrapping.
			tyR(0).dX = tyR1.dX
			tyR(0).dY = tyR1.dY
			tyR(1).dX = tyR1.dX
			tyR(1).dY = tyR2.dY
			tyR(2).dX = tyR2.dX
			tyR(2).dY = tyR2.dY
			tyR(3).dX = tyR2.dX
			tyR(3).dY = tyR1.dY
			tyR(4).dX = tyR1.dX
			tyR(4).dY = tyR1.dY

			'check for intersection point with the segment (p1, p2)
			' and the segments of the rect
			For nPI = 0 To 3

				' IntersectRayLine treats tyP1-tyP2 as an infinite line, so a hit may lie beyond
				' the segment's ends. A line through a corner counts on both edges that meet
				' there.
				bIsPI(nPI) = IntersectRayLine(tyP1, tyP2, tyR(nPI), tyR(nPI + 1), tyPI(nPI))

				If bIsPI(nPI) Then
					lIntersImage = lIntersImage + 1
				End If

			Next nPI

			'if no points image were found then exit
			If lIntersImage = 0 Then
				IntersectLineRect = False
				Exit Function
			End If

			'here is possible that there are really something so
			'update tyPI1 and tyPI2 with the ites that are closer to
			'typ1 and typ2 inputs point
			Dim nNearSegment As Short

			nNearSegment = -1

			If Not bP1InRect Then
				' FLT_CEIL is the largest Single, so any real distance replaces it.
				dMin = FLT_CEIL

				For nPI = 0 To 3
					If bIsPI(nPI) Then

						dDist = DisTypePoints(tyP1, tyPI(nPI))

						If dDist < dMin Then
							dMin = dDist
							tyPI1.dX = tyPI(nPI).dX
							tyPI1.dY = tyPI(nPI).dY
							nNearSegment = nPI
						End If
					End If
				Next nPI
			Else
				'If the point 1 of the segment is inside the rect
				'this point as first intersection point
				tyPI1.dX = tyP1.dX
				tyPI1.dY = tyP1.dY
			End If

			If Not bP2InRect Then
				dMin = FLT_CEIL
				' Ranking is by distance from tyP1 or tyP2 to the intersection point tyPI(nPI).
				For nPI = 0 To 3
					' The edge already chosen for tyPI1 is skipped unless it is the only hit. When
					' P1 is inside, nNearSegment stays -1 and no edge is skipped. With a single
					' hit and both ends outside, tyPI1 and tyPI2 get the same point.
					If bIsPI(nPI) And (lIntersImage = 1 Or Not nPI = nNearSegment) Then

						dDist = DisTypePoints(tyP2, tyPI(nPI))

						If dDist < dMin Then
							dMin = dDist
							tyPI2.dX = tyPI(nPI).dX
							tyPI2.dY = tyPI(nPI).dY
						End If
					End If
				Next nPI
			Else
				'If the point 2 of the segment is inside the rect
				'this point as first intersection point
				tyPI2.dX = tyP2.dX
				tyPI2.dY = tyP2.dY
			End If

			IntersectLineRect = True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function

	'XOR with 16777215 and then from very ugly to
	'high readable
	Public Function HighLightColor(ByVal lColor As Integer) As Integer
		Dim sErr As String
		Dim nR, nG, nB As Integer

		sErr = String.Empty
		Try
			'Remove the first 8 bits that are 0 (actived) when an 'Or VB_HELP'
			'its full 'color element is used
			lColor = lColor And 16777215

			' Input is read as &H00BBGGRR (blue in the high byte), and the output is opaque
			' &HFFRRGGBB. Each channel flips to the far extreme: 153 becomes 0 and 51 becomes 255.
			' Example: &H00336699 gives &HFF00FFFF.
			nB = lColor \ 65536 Mod 256
			nG = lColor \ 256 Mod 256
			nR = lColor \ 1 Mod 256

			nR = IIf(nR < 128, 255, 0)
			nG = IIf(nG < 128, 255, 0)
			nB = IIf(nB < 128, 255, 0)

			' An all-black result is turned into red and an all-white one into (255,255,64), so
			' neither of these two is ever returned.
			If nB = 0 And nG = 0 And nR = 0 Then
				nR = 255
			ElseIf nR = 255 And nG = 255 And nB = 255 Then
				nB = 64
			End If

			HighLightColor = -16777216 + nR * 65536 + nG * 256 + nB
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
		End Try
	End Function

End Module
