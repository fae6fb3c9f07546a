' Fits straight-line and quadratic least-squares trends to bars read forward or backward from a
' start index. For each window length up to the size passed to Create, it stores the coefficients,
' the explained and residual variance, and R-squared. Create must run first. ForwardFit or
' ReverseFit then refill every window through FitTrends, which can bend non-monotonic quadratics
' toward the line with Monotonize. Callers read results through the coefficient properties, Value,
' Slope, IsGoodFit, BestR2 and IsMonotonic. Positions count from 1 at the start bar in the
' direction of the fit.
Option Compare Binary
Imports System.Math

Class CTrendLine
	
	'constants
	Const mfALMOST_ZERO As Double = 0.000001
	''' <summary>
	''' This value goes through the RSquared setter, which squares it, so IsGoodFit actually
	''' compares against 0.9025.
	''' </summary>
	Const mfDEFAULT_R2 As Double = 0.95
	
	
	''' <summary>
	''' Orders double as the first index of the coefficient arrays; row 0 is allocated but not used.
	''' </summary>
	Enum enuPolyOrder
		enuLINE = 1
		enuQUAD = 2
	End Enum
	
	
	'local variable(s) to hold property value(s)
	Private mlSize As Integer 'local copy
	''' <summary>
	''' When True, each FitTrends call ends with Monotonize.
	''' </summary>
	Private mbMonotonize As Boolean 'local copy
	''' <summary>
	''' Chooses the anchor Monotonize bends the quadratic toward: position 0 when True, position 1
	''' when False. IsMonotonic shifts its accepted vertex range to match.
	''' </summary>
	Private mbMonoAtZero As Boolean
	'arrays for coefficients ( 1=linear, 2=quadratic )
	Private madblCoefA0(,) As Double
	''' <summary>
	''' Coefficient arrays are indexed (order, window bars). A0, B1 and B2 are the constant,
	''' position and squared-position terms. S2 is explained variance, E2 residual variance, and R2
	''' is S2 over the data variance.
	''' </summary>
	Private madblCoefB1(,) As Double
	Private madblCoefB2(,) As Double
	Private madblCoefR2(,) As Double
	Private madblCoefS2(,) As Double
	Private madblCoefE2(,) As Double
	''' <summary>
	''' Rows hold, per window, the data's covariance with position, its covariance with position
	''' squared, and the data's own variance; Monotonize uses them to rescore blended fits.
	''' </summary>
	Private madblDvarys(,) As Double
	''' <summary>
	''' Rows hold the variance of position, the covariance of position with its square, and the
	''' variance of position squared.
	''' </summary>
	Private madblXvarys(,) As Double
	
	Private mfRSquared As Double
	
	''' <summary>
	''' Get returns the squared value: setting 0.9 and reading back gives 0.81.
	''' </summary>
	Public Property RSquared() As Double
		Get
			RSquared = mfRSquared
		End Get
		Set(ByVal Value As Double)
			mfRSquared = Value ^ 2
		End Set
	End Property
	
	Public WriteOnly Property Monotonic() As Boolean
		Set(ByVal Value As Boolean)
			mbMonotonize = Value
		End Set
	End Property
	
	Default Public ReadOnly Property CoefA0(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Double
		Get
			CoefA0 = madblCoefA0(nOrder, lBars)
		End Get
	End Property
	
	Public ReadOnly Property CoefB1(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Double
		Get
			CoefB1 = madblCoefB1(nOrder, lBars)
		End Get
	End Property
	
	Public ReadOnly Property CoefB2(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Double
		Get
			CoefB2 = madblCoefB2(nOrder, lBars)
		End Get
	End Property
	
	Public ReadOnly Property CoefR2(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Double
		Get
			CoefR2 = madblCoefR2(nOrder, lBars)
		End Get
	End Property
	
	Public ReadOnly Property CoefS2(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Double
		Get
			CoefS2 = madblCoefS2(nOrder, lBars)
		End Get
	End Property
	
	Public ReadOnly Property CoefE2(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Double
		Get
			CoefE2 = madblCoefE2(nOrder, lBars)
		End Get
	End Property
	
	'normalized error squared at point (data - value)^2 / [s2 + e2]
	Public ReadOnly Property Error_Renamed(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer, ByVal lPoint As Integer, ByVal fData As Single) As Double
		Get
			' For directly fitted windows, S2 + E2 equals the data variance. On a window never
			' fitted, both are 0 and the Double division yields infinity or NaN instead of
			' throwing.
			Error_Renamed = ((Value(nOrder, lBars, lPoint) - fData) ^ 2) / (madblCoefS2(nOrder, lBars) + madblCoefE2(nOrder, lBars))
		End Get
	End Property
	
	
	''' <summary>
	''' Example: A0 100, B1 2 and B2 0 give 106 at point 3.
	''' </summary>
	Public Function Value(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer, ByVal lPoint As Integer) As Double
		
		Value = (madblCoefA0(nOrder, lBars) + madblCoefB1(nOrder, lBars) * lPoint) + madblCoefB2(nOrder, lBars) * lPoint * lPoint
		
	End Function
	
	''' <summary>
	''' Returns slope relative to level, or 0 when a denominator is near zero. At point 0 it
	''' compares the fitted ends: 100 at position 1 and 110 at lBars give 2·10/210, about 0.095. Any
	''' other point divides the derivative B1 + 2·B2·t by the fitted value, so B1 0.5, B2 0 and
	''' value 100 give 0.005.
	''' </summary>
	Public Function Slope(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer, ByVal lPoint As Integer) As Double
		
		Dim dblY0 As Double
		Dim dblY1 As Double
		Dim dblY2 As Double
		
		If lPoint = 0 Then
			dblY1 = Value(nOrder, lBars, 1)
			dblY2 = Value(nOrder, lBars, lBars)
			If Not IsZero(dblY2 + dblY1) Then
				dblY0 = 2 * (dblY2 - dblY1) / (dblY2 + dblY1)
			End If
		Else
			dblY2 = Value(nOrder, lBars, lPoint)
			dblY1 = madblCoefB1(nOrder, lBars) + 2 * madblCoefB2(nOrder, lBars) * lPoint
			If Not IsZero(dblY2) Then
				dblY0 = dblY1 / dblY2
			End If
		End If
		
		If IsZero(dblY0) Then dblY0 = 0
		Slope = dblY0
		
	End Function
	
	Public Function IsGoodFit(ByVal nOrder As enuPolyOrder, ByVal lBars As Integer) As Boolean
		
		IsGoodFit = madblCoefR2(nOrder, lBars) >= mfRSquared
		
	End Function
	
	''' <summary>
	''' Returns the window with the largest R2, the shortest one on ties because the test is strict.
	''' Returns 0 when no window's R2 exceeds 0.
	''' </summary>
	Public Function BestR2(ByVal nOrder As enuPolyOrder, ByVal nMin As Integer, ByVal nMax As Integer) As Integer
		
		Dim nB As Integer
		Dim nBestB As Integer
		Dim dblBestR2 As Double
		
		For nB = nMin To nMax
			If dblBestR2 < madblCoefR2(nOrder, nB) Then
				dblBestR2 = madblCoefR2(nOrder, nB)
				nBestB = nB
			End If
		Next 
		
		BestR2 = nBestB
		
	End Function
	
	''' <summary>
	''' Tests whether the parabola's vertex, -B1/(2·B2), lies outside the window. Example with the
	''' anchor at 1: B1 -4 and B2 1 put the vertex at 2, so a 10-bar window fails, while a vertex at
	''' 1 or at 10 passes.
	''' </summary>
	Public Function IsMonotonic(ByVal lBars As Integer) As Boolean
		
		Dim fPVCurve As Double
		
		If IsZero(madblCoefB2(enuPolyOrder.enuQUAD, lBars)) Then
			IsMonotonic = True
		Else
			fPVCurve = -madblCoefB1(enuPolyOrder.enuQUAD, lBars) / (2 * madblCoefB2(enuPolyOrder.enuQUAD, lBars))
			If mbMonoAtZero Then
				IsMonotonic = fPVCurve <= 0 Or fPVCurve >= (lBars + 1)
			Else
				IsMonotonic = fPVCurve <= 1 Or fPVCurve >= (lBars)
			End If
		End If
		
	End Function
	
	Public Sub Monotonize()
		
		Dim dblX As Double
		Dim dblY As Double
		Dim dblZ As Double
		Dim lBars As Integer 'points to active curve fit
		
		'for bars less than five use the first degree polynomial
		For lBars = 2 To 4
			madblCoefA0(enuPolyOrder.enuQUAD, lBars) = madblCoefA0(enuPolyOrder.enuLINE, lBars)
			madblCoefB1(enuPolyOrder.enuQUAD, lBars) = madblCoefB1(enuPolyOrder.enuLINE, lBars)
			madblCoefB2(enuPolyOrder.enuQUAD, lBars) = madblCoefB2(enuPolyOrder.enuLINE, lBars)
			madblCoefR2(enuPolyOrder.enuQUAD, lBars) = madblCoefR2(enuPolyOrder.enuLINE, lBars)
			madblCoefS2(enuPolyOrder.enuQUAD, lBars) = madblCoefS2(enuPolyOrder.enuLINE, lBars)
			madblCoefE2(enuPolyOrder.enuQUAD, lBars) = madblCoefE2(enuPolyOrder.enuLINE, lBars)
		Next 
		
		For lBars = 5 To mlSize
			If Not IsMonotonic(lBars) Then
				
				If mbMonoAtZero Then
					dblX = madblCoefB1(enuPolyOrder.enuLINE, lBars) - madblCoefB1(enuPolyOrder.enuQUAD, lBars)
				Else
					' X is the line slope minus the quadratic's derivative at position 1 (B1 +
					' 2·B2); at anchor zero, the derivative is just B1.
					dblX = (madblCoefB1(enuPolyOrder.enuLINE, lBars) - madblCoefB1(enuPolyOrder.enuQUAD, lBars)) - 2 * madblCoefB2(enuPolyOrder.enuQUAD, lBars)
				End If
				
				'avoid divide by zero
				If dblX = 0 Then
					dblZ = 0
					dblY = 1
				Else
					' The blend z·quadratic + (1 − z)·line has slope B1(line) − z·X at the anchor.
					' When B1(line)/X is positive, this weight makes that slope zero, which puts
					' the vertex on the window edge.
					dblZ = Abs(CoefB1(enuPolyOrder.enuLINE, lBars) / dblX)
					dblY = 1 - dblZ
					
				End If
				
				dblY = 1 - dblZ
				
				madblCoefA0(enuPolyOrder.enuQUAD, lBars) = (dblZ * madblCoefA0(enuPolyOrder.enuQUAD, lBars)) + dblY * madblCoefA0(enuPolyOrder.enuLINE, lBars)
				madblCoefB1(enuPolyOrder.enuQUAD, lBars) = (dblZ * madblCoefB1(enuPolyOrder.enuQUAD, lBars)) + dblY * madblCoefB1(enuPolyOrder.enuLINE, lBars)
				madblCoefB2(enuPolyOrder.enuQUAD, lBars) = dblZ * madblCoefB2(enuPolyOrder.enuQUAD, lBars) + dblY * madblCoefB2(enuPolyOrder.enuLINE, lBars)
				
				'Expression of r2 in terms of coefficients
				madblCoefS2(enuPolyOrder.enuQUAD, lBars) = (madblCoefB1(enuPolyOrder.enuQUAD, lBars) * madblDvarys(enuPolyOrder.enuLINE, lBars)) + (madblCoefB2(enuPolyOrder.enuQUAD, lBars) * madblDvarys(enuPolyOrder.enuQUAD, lBars))
				' This sum is the variance of the fitted values, B1²·var(t) + 2·B1·B2·cov(t,t²) +
				' B2²·var(t²). Multiplied by the data variance, it divides S2², so R2 becomes the
				' squared correlation between the blended fit and the data.
				dblX = madblCoefB1(enuPolyOrder.enuQUAD, lBars) * madblCoefB1(enuPolyOrder.enuQUAD, lBars) * madblXvarys(enuPolyOrder.enuLINE, lBars)
				dblY = 2 * madblCoefB1(enuPolyOrder.enuQUAD, lBars) * madblCoefB2(enuPolyOrder.enuQUAD, lBars) * madblXvarys(enuPolyOrder.enuQUAD, lBars)
				dblZ = madblCoefB2(enuPolyOrder.enuQUAD, lBars) * madblCoefB2(enuPolyOrder.enuQUAD, lBars) * madblXvarys(3, lBars)
				dblX = dblX + dblY + dblZ
				dblX = dblX * madblDvarys(3, lBars)
				
				If Not IsZero(dblX) Then
					madblCoefR2(enuPolyOrder.enuQUAD, lBars) = (madblCoefS2(enuPolyOrder.enuQUAD, lBars) ^ 2) / dblX
				End If
				
			End If
		Next 
		
	End Sub
	
	''' <summary>
	''' The window is capped at lStart + 1 bars so reads stop at index 0; for example, lStart 10
	''' with size 32 fits at most 11 bars.
	''' </summary>
	Public Sub ReverseFit(ByVal lData As Integer, ByVal lStart As Integer, ByRef afData() As Single)
		
		Dim lCount As Integer
		
		lCount = lStart + 1
		If lCount > mlSize Then lCount = mlSize
		
		FitTrends(lCount, lStart, -1, afData)
		
	End Sub
	
	''' <summary>
	''' Reads indices lStart to lData − 1 at most; for example, lData 100 and lStart 90 fit up to 10
	''' bars.
	''' </summary>
	Public Sub ForwardFit(ByVal lData As Integer, ByVal lStart As Integer, ByRef afData() As Single)
		
		Dim lCount As Integer
		
		lCount = lData - lStart
		If lCount > mlSize Then lCount = mlSize
		
		FitTrends(lCount, lStart, 1, afData)
		
	End Sub
	
	''' <summary>
	''' Keeps running sums and solves both fits after each bar, so one pass yields every window
	''' length. Bars whose value is exactly 0 stay out of the sums but still advance the position.
	''' </summary>
	Private Sub FitTrends(ByVal lCount As Integer, ByVal lStart As Integer, ByVal lStep As Integer, ByRef afData() As Single)
		
		Dim dblDet As Double
		Dim dblInvDenom As Double
		Dim dblDenom As Double
		Dim dblT As Double
		Dim lBars As Integer
		Dim lIndex As Integer
		Dim adblSum(4) As Double
		Dim adblSumT(4) As Double
		Dim adblAvgY(2) As Double
		Dim adblSumY(2) As Double
		Dim adblAvgXY(2) As Double
		Dim adblSumXY(2) As Double
		Dim adblVarys(3) As Double
		Dim adblVarxy(3) As Double
		
		lIndex = lStart
		
		' Clearing first means a window this data cannot fit reads as zero, not as the previous
		' call's fit.
		ZeroData()
		
		For lBars = 1 To lCount
			If afData(lIndex) <> 0 Then
				
				dblDenom = dblDenom + 1
				
				dblT = lBars
				adblSumT(1) = adblSumT(1) + dblT
				adblSumT(2) = adblSumT(2) + dblT * dblT
				adblSumT(3) = adblSumT(3) + dblT * dblT * dblT
				adblSumT(4) = adblSumT(4) + dblT * dblT * dblT * dblT
				
				adblSumY(enuPolyOrder.enuLINE) = adblSumY(enuPolyOrder.enuLINE) + afData(lIndex)
				adblSumY(enuPolyOrder.enuQUAD) = adblSumY(enuPolyOrder.enuQUAD) + afData(lIndex) ^ 2
				
				adblSumXY(enuPolyOrder.enuLINE) = adblSumXY(enuPolyOrder.enuLINE) + afData(lIndex) * dblT
				adblSumXY(enuPolyOrder.enuQUAD) = adblSumXY(enuPolyOrder.enuQUAD) + afData(lIndex) * (dblT * dblT)
				
			End If
			
			lIndex = lIndex + lStep
			
			If dblDenom <> 0 Then
				
				dblInvDenom = 1 / dblDenom
				
				adblSum(enuPolyOrder.enuLINE) = adblSumT(enuPolyOrder.enuLINE) * dblInvDenom
				adblSum(enuPolyOrder.enuQUAD) = adblSumT(enuPolyOrder.enuQUAD) * dblInvDenom
				adblSum(3) = adblSumT(3) * dblInvDenom
				adblSum(4) = adblSumT(4) * dblInvDenom
				
				adblAvgY(1) = adblSumY(1) * dblInvDenom
				adblAvgY(2) = adblSumY(2) * dblInvDenom
				
				adblAvgXY(1) = adblSumXY(1) * dblInvDenom
				adblAvgXY(2) = adblSumXY(2) * dblInvDenom
				
				'compute X variances (simplified)
				adblVarys(1) = adblSum(2) - (adblSum(1) * adblSum(1))
				adblVarys(2) = adblSum(3) - (adblSum(1) * adblSum(2))
				adblVarys(3) = adblSum(4) - (adblSum(2) * adblSum(2))
				
				'compute covariance
				adblVarxy(1) = adblAvgXY(1) - (adblSum(1) * adblAvgY(1))
				adblVarxy(2) = adblAvgXY(2) - (adblSum(2) * adblAvgY(1))
				adblVarxy(3) = adblAvgY(2) - (adblAvgY(1) * adblAvgY(1))
				
				'store variances
				
				madblDvarys(1, lBars) = adblVarxy(1)
				madblXvarys(1, lBars) = adblVarys(1)
				madblDvarys(2, lBars) = adblVarxy(2)
				madblXvarys(2, lBars) = adblVarys(2)
				madblDvarys(3, lBars) = adblVarxy(3)
				madblXvarys(3, lBars) = adblVarys(3)
				
				'compute regression coefficients
				If Not IsZero(adblVarxy(3)) And Not (IsZero(adblVarys(1))) Then
					
					'b1 coefficient
					madblCoefB2(enuPolyOrder.enuLINE, lBars) = 0
					' A fit happens only when both the data variance and the position variance are
					' non-zero. One bar has zero position variance, so window 1 and any flat run
					' keep their zeros.
					madblCoefB1(enuPolyOrder.enuLINE, lBars) = adblVarxy(1) / adblVarys(1)
					madblCoefA0(enuPolyOrder.enuLINE, lBars) = adblAvgY(1) - (adblSum(1) * madblCoefB1(enuPolyOrder.enuLINE, lBars))
					madblCoefS2(enuPolyOrder.enuLINE, lBars) = adblVarxy(1) * madblCoefB1(enuPolyOrder.enuLINE, lBars)
					madblCoefR2(enuPolyOrder.enuLINE, lBars) = madblCoefS2(enuPolyOrder.enuLINE, lBars) / adblVarxy(3)
					madblCoefE2(enuPolyOrder.enuLINE, lBars) = adblVarxy(3) - madblCoefS2(enuPolyOrder.enuLINE, lBars)
					
					'b2 coefficient
					dblDet = adblVarys(2) * adblVarys(2) - (adblVarys(1) * adblVarys(3))
					
					' The determinant's sign is flipped in numerator and denominator alike. With
					' only two non-zero bars it is exactly 0, for example 0.75² − 0.25·2.25, so
					' quadratics start at three bars.
					If Not IsZero(dblDet) Then
						
						madblCoefB2(enuPolyOrder.enuQUAD, lBars) = ((adblVarxy(1) * adblVarys(2)) - (adblVarxy(2) * adblVarys(1))) / dblDet
						madblCoefB1(enuPolyOrder.enuQUAD, lBars) = ((adblVarxy(2) * adblVarys(2)) - (adblVarxy(1) * adblVarys(3))) / dblDet
						madblCoefA0(enuPolyOrder.enuQUAD, lBars) = adblAvgY(1) - (adblSum(1) * madblCoefB1(enuPolyOrder.enuQUAD, lBars)) - (adblSum(2) * madblCoefB2(enuPolyOrder.enuQUAD, lBars))
						
						madblCoefS2(enuPolyOrder.enuQUAD, lBars) = (adblVarxy(1) * madblCoefB1(enuPolyOrder.enuQUAD, lBars)) + (adblVarxy(2) * madblCoefB2(enuPolyOrder.enuQUAD, lBars))
						
						madblCoefR2(enuPolyOrder.enuQUAD, lBars) = madblCoefS2(enuPolyOrder.enuQUAD, lBars) / adblVarxy(3)
						
						'this form is good only for directly determined quantities
						
						madblCoefE2(enuPolyOrder.enuQUAD, lBars) = adblVarxy(3) - madblCoefS2(enuPolyOrder.enuQUAD, lBars)
						
					End If
				End If
			End If
		Next 
		
		' Runs only after all windows are filled, since Monotonize walks every window length.
		If mbMonotonize Then Monotonize()
		
	End Sub
	
	Private Function IsZero(ByVal fArg As Double) As Boolean
		
		IsZero = (Abs(fArg) < mfALMOST_ZERO)
		
	End Function
	
	Private Function IsGoodIndex(ByVal lBars As Integer) As Boolean
		
		IsGoodIndex = lBars >= 1 And lBars <= mlSize
		
	End Function
	
	Private Sub ZeroData()
		
		Dim nFit As Integer
		Dim lBars As Integer
		
		For lBars = 1 To mlSize
			For nFit = 1 To 2
				madblCoefA0(nFit, lBars) = 0
				madblCoefB1(nFit, lBars) = 0
				madblCoefB2(nFit, lBars) = 0
				madblCoefR2(nFit, lBars) = 0
				madblCoefS2(nFit, lBars) = 0
				madblCoefE2(nFit, lBars) = 0
			Next 
			madblDvarys(1, lBars) = 0
			madblDvarys(2, lBars) = 0
			madblDvarys(3, lBars) = 0
			madblXvarys(1, lBars) = 0
			madblXvarys(2, lBars) = 0
			madblXvarys(3, lBars) = 0
		Next 
		
	End Sub
	
	
	''' <summary>
	''' The default goes through RSquared so it is squared like any caller-supplied value; mlSize 0
	''' leaves the arrays unallocated until Create.
	''' </summary>
	Private Sub Class_Initialize_Renamed()
		
		mlSize = 0
		mbMonotonize = False
		mbMonoAtZero = False
		RSquared = mfDEFAULT_R2
		
	End Sub
	
	Public Sub New()
		
		Class_Initialize_Renamed()
		
	End Sub
	
	''' <summary>
	''' Must run before any fit. Index 0 of each dimension goes unused, and calling Create again
	''' reallocates the arrays and discards earlier fits.
	''' </summary>
	Public Sub Create(ByVal nSize As Integer)
		
		mlSize = nSize
		ReDim madblCoefA0(2, mlSize)
		ReDim madblCoefB1(2, mlSize)
		ReDim madblCoefB2(2, mlSize)
		ReDim madblCoefR2(2, mlSize)
		ReDim madblCoefE2(2, mlSize)
		ReDim madblCoefS2(2, mlSize)
		ReDim madblDvarys(3, mlSize)
		ReDim madblXvarys(3, mlSize)
		
	End Sub
	
End Class
