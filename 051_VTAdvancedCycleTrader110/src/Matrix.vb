' Static dense-matrix helpers on zero-based Double arrays: products, determinant, transpose,
' Cholesky factorization and triangular solves, plus exception types for bad input. Sizes are read
' with GetUpperBound, so loops run from 0 to the upper index inclusive, and dimension checks
' compare upper bounds. CholeskyDecomp returns a lower-triangular factor that suits LowerSolve
' directly and, after Transpose, suits UpperSolve. Most public methods turn a failure to read
' bounds into MatrixNullException, which then meets the same filtered logging Catch. When the
' filter accepts an exception, the function ends returning its type's default value.
Imports ZenveLor

''' <summary>
''' Thrown by both Multiply overloads, Det, Transpose and SpecialMultiply when reading an argument's
''' bounds fails, which includes an argument of Nothing.
''' </summary>
Class MatrixNullException
    Inherits ApplicationException
    Public Sub New()
        MyBase.New("To do this operation, matrix can not be null")
    End Sub
End Class

''' <summary>
''' Thrown when the first operand's column count differs from the second operand's row count.
''' </summary>
Class MatrixDimensionException
    Inherits ApplicationException
    Public Sub New()
        MyBase.New("Dimension of the two matrices not suitable for this operation !")
    End Sub
End Class

''' <summary>
''' Thrown by Det when the row and column counts differ.
''' </summary>
Class MatrixNotSquare
    Inherits ApplicationException
    Public Sub New()
        MyBase.New("To do this operation, matrix must be a square matrix !")
    End Sub
End Class

Class MatrixDeterminentZero
    Inherits ApplicationException
    Public Sub New()
        MyBase.New("Determinent of matrix equals zero, inverse can't be found !")
    End Sub
End Class

Public Class Matrix
    ''' <summary>
    ''' Gives the upper index, one less than the length. An empty array gives -1, and Nothing
    ''' throws, which callers turn into MatrixNullException.
    ''' </summary>
    Private Shared Sub Find_R_C(ByVal Mat() As Double, ByRef Row As Integer)
        Row = Mat.GetUpperBound(0)
    End Sub

    Private Shared Sub Find_R_C(ByVal Mat(,) As Double, ByRef Row As Integer, ByRef Col As Integer)
        Row = Mat.GetUpperBound(0)
        Col = Mat.GetUpperBound(1)
    End Sub

    ''' <summary>
    ''' Triple-loop product. A 2×3 times 3×4 product has Row1 = 1, Col1 = 2, Row2 = 2 and Col2 = 3,
    ''' passes the check, and yields a 2×4 result.
    ''' </summary>
    Public Shared Function Multiply(ByVal Mat1(,) As Double, ByVal Mat2(,) As Double) As Double(,)
        Dim sSource As String = String.Empty

        Try
            Dim Col1, Col2, Row1, Row2 As Integer
            Dim Sum As Double = 0
            Dim Res As Double(,)

            Try
                Find_R_C(Mat1, Row1, Col1)
                Find_R_C(Mat2, Row2, Col2)
            Catch ex As System.Exception
                Throw New MatrixNullException()
            End Try
            If Col1 <> Row2 Then Throw New MatrixDimensionException()

            Dim i, j, k As Integer
            ReDim Res(Row1, Col2)
            For i = 0 To Row1
                For j = 0 To Col2
                    For k = 0 To Col1
                        Sum += Mat1(i, k) * Mat2(k, j)
                    Next
                    Res(i, j) = Sum
                    ' Sum is reset after each cell so every entry starts from zero.
                    Sum = 0
                Next
            Next
            Return Res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ' Any exception accepted by the filter, including the ones thrown above, is logged,
            ' and the function then returns Nothing.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Matrix times column vector: a 2×3 matrix and a 3-element vector give a 2-element result.
    ''' </summary>
    Public Shared Function Multiply(ByVal Mat1(,) As Double, ByVal Mat2() As Double) As Double()
        Dim sSource As String = String.Empty

        Try
            Dim Col1, Row1 As Integer
            Dim Sum As Double = 0
            Dim Res() As Double
            Dim Row2 As Integer

            Try
                Find_R_C(Mat1, Row1, Col1)
                Row2 = Mat2.GetUpperBound(0)
            Catch ex As System.Exception
                Throw New MatrixNullException()
            End Try
            If Col1 <> Row2 Then Throw New MatrixDimensionException()


            Dim i, j As Integer
            ReDim Res(Row1)
            For i = 0 To Row1
                For j = 0 To Col1
                    Sum += Mat1(i, j) * Mat2(j)
                Next
                Res(i) = Sum
                Sum = 0
            Next
            Return Res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Gaussian elimination on a clone, so the caller's array is unchanged. The determinant is the
    ''' product of the pivots, with its sign flipped once per column swap. For [[2,1],[4,3]], pivot
    ''' 2 leaves 3 - 4 × (1 / 2) = 1, giving 2.
    ''' </summary>
    Public Shared Function Det(ByVal Mat(,) As Double) As Double
        Dim sSource As String = String.Empty

        Try
            Dim Temp As Double
            Dim index, jndex, kndex, lndex, nRow, nCol As Integer
            Dim Mat0(,) As Double

            Try
                Mat0 = DirectCast(Mat.Clone, Double(,))
                Find_R_C(Mat, nRow, nCol)
            Catch ex As System.Exception
                Throw New MatrixNullException()
            End Try

            If nRow <> nCol Then Throw New MatrixNotSquare()

            Dim detVal, Div As Double
            detVal = 1
            For index = 0 To nRow
                ' A zero pivot triggers a search along the same row for a nonzero column.
                ' [[0,1],[1,0]] swaps columns 0 and 1, becomes the identity, and gives -1.
                If Mat0(index, index) = 0 Then
                    jndex = index
                    ' The scan stops on reaching the last column without testing it; the test
                    ' below decides whether that column is zero as well.
                    Do While jndex < nRow AndAlso Mat0(index, jndex) = 0
                        jndex = jndex + 1
                    Loop
                    ' If the row is zero from the diagonal to the end, the determinant is 0.
                    If Mat0(index, jndex) = 0 Then Return 0
                    ' The swap covers only rows index and below, because the rows above already
                    ' hold their pivots and are not read again.
                    For kndex = index To nRow
                        Temp = Mat0(kndex, jndex)
                        Mat0(kndex, jndex) = Mat0(kndex, index)
                        Mat0(kndex, index) = Temp
                    Next
                    detVal = -detVal
                End If
                Div = Mat0(index, index)
                detVal = detVal * Div
                If index < nRow Then
                    lndex = index + 1
                    For kndex = lndex To nRow
                        For jndex = lndex To nRow
                            ' Updates only the lower-right block beyond the pivot; the column
                            ' below the pivot is never read again, so it is not zeroed.
                            Mat0(kndex, jndex) = Mat0(kndex, jndex) - Mat0(kndex, index) * (Mat0(index, jndex) / Div)
                        Next
                    Next
                End If
            Next
            Return detVal

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    Public Shared Function Transpose(ByVal Mat(,) As Double) As Double(,)
        Dim sSource As String = String.Empty

        Try
            Dim cCol, rRow As Integer
            Dim Res(,) As Double

            Try
                Find_R_C(Mat, rRow, cCol)
            Catch ex As System.Exception
                Throw New MatrixNullException()
            End Try

            ' Swapped bounds make a 2×3 input give a 3×2 result.
            ReDim Res(cCol, rRow)
            Dim i, j As Integer

            For i = 0 To rRow
                For j = 0 To cCol
                    Res(j, i) = Mat(i, j)
                Next
            Next
            Return Res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a lower-triangular L with L × Lᵀ equal to the input, one column at a time. The
    ''' diagonal entry is the square root of the input diagonal minus the squares already in that
    ''' row, and the entries below it are divided by that diagonal. For [[4,2],[2,5]] this gives
    ''' [[2,0],[1,2]]. The upper triangle stays 0.
    ''' </summary>
    Public Shared Function CholeskyDecomp(ByVal MatIn(,) As Double) As Double(,)
        Dim sSource As String = String.Empty

        Try
            Dim Mat(,) As Double = DirectCast(MatIn.Clone, Double(,))
            Dim index, jndex, lndex As Integer
            Dim conVal As Double

            Dim res(Mat.GetUpperBound(0), Mat.GetUpperBound(1)) As Double

            For jndex = 0 To Mat.GetUpperBound(1)
                conVal = 0
                For lndex = 0 To jndex - 1
                    conVal += (res(jndex, lndex) * res(jndex, lndex))
                Next
                ' A negative remainder has no real square root, so the whole column from the
                ' diagonal down is set to 0. When the remainder is exactly zero, the diagonal
                ' becomes 0 and the divisions below give infinities or NaN rather than an
                ' exception.
                If (Mat(jndex, jndex) >= conVal) Then
                    res(jndex, jndex) = CDbl(Math.Sqrt(CType(Mat(jndex, jndex) - conVal, Double)))
                    For index = jndex + 1 To Mat.GetUpperBound(0)
                        conVal = 0
                        For lndex = 0 To jndex - 1
                            conVal += (res(jndex, lndex) * res(index, lndex))
                        Next
                        res(index, jndex) = (Mat(index, jndex) - conVal) / res(jndex, jndex)
                    Next
                Else
                    res(jndex, jndex) = 0
                    For index = jndex + 1 To Mat.GetUpperBound(0)
                        res(index, jndex) = 0
                    Next
                End If
            Next
            Return res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Computes only entries with j ≥ i and mirrors each one to (j, i), which halves the work. This
    ''' requires a square, symmetric result, such as a matrix times its own transpose.
    ''' </summary>
    Public Shared Function SpecialMultiply(ByVal Mat1(,) As Double, ByVal Mat2(,) As Double) As Double(,)
        Dim sSource As String = String.Empty

        Try
            Dim Col1, Col2, Row1, Row2 As Integer
            Dim Sum As Double = 0
            Dim Res(,) As Double

            Try
                Find_R_C(Mat1, Row1, Col1)
                Find_R_C(Mat2, Row2, Col2)
            Catch ex As System.Exception
                Throw New MatrixNullException()
            End Try
            If Col1 <> Row2 Then Throw New MatrixDimensionException()

            Dim i, j, k As Integer
            ReDim Res(Row1, Col2)

            For i = 0 To Row1
                For j = i To Col2
                    For k = 0 To Col1
                        Sum += Mat1(i, k) * Mat2(k, j)
                    Next
                    Res(i, j) = Sum
                    Res(j, i) = Sum
                    Sum = 0
                Next
            Next
            Return Res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Back substitution for an upper-triangular Mat, from the last row upward. The size comes from
    ''' Vec, and a zero diagonal gives infinities or NaN. For [[2,1],[0,4]] and [5,8], x1 = 8 / 4 =
    ''' 2 and x0 = (5 - 1 × 2) / 2 = 1.5.
    ''' </summary>
    Public Shared Function UpperSolve(ByVal Mat(,) As Double, ByVal Vec() As Double) As Double()
        Dim sSource As String = String.Empty

        Try
            Dim conVal As Double
            Dim index, jndex As Integer
            Dim Res(Vec.GetUpperBound(0)) As Double
            For index = Vec.GetUpperBound(0) To 0 Step -1
                conVal = 0
                For jndex = index + 1 To Vec.GetUpperBound(0)
                    conVal = conVal + (Mat(index, jndex) * Res(jndex))
                Next
                Res(index) = (Vec(index) - conVal) / Mat(index, index)
            Next
            Return Res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    ''' <summary>
    ''' Forward substitution for a lower-triangular Mat, from the first row downward. For
    ''' [[2,0],[1,4]] and [4,10], x0 = 4 / 2 = 2 and x1 = (10 - 1 × 2) / 4 = 2.
    ''' </summary>
    Public Shared Function LowerSolve(ByVal Mat(,) As Double, ByVal Vec() As Double) As Double()
        Dim sSource As String = String.Empty

        Try
            Dim conVal As Double
            Dim index, jndex As Integer
            Dim Res(Vec.GetUpperBound(0)) As Double

            For index = 0 To Vec.GetUpperBound(0)
                conVal = 0
                For jndex = 0 To index - 1
                    conVal = conVal + (Mat(index, jndex) * Res(jndex))
                Next
                Res(index) = (Vec(index) - conVal) / Mat(index, index)
            Next
            Return Res
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
End Class
