Option Explicit On

Imports System.Runtime.InteropServices

Partial Public Module modCommonPattern

    Partial Public Structure structPatternKey

        ''' <summary>
        ''' Orders keys by end record, then start record, then pattern type, as
        ''' clsCompareTypePatternResult orders results by end date, then start date.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim p1 As structPatternKey, p2 As structPatternKey

            If Not TypeOf x Is structPatternKey OrElse Not TypeOf y Is structPatternKey Then
                Throw New ArgumentException("object is not a structPatternKey")
            End If
            p1 = DirectCast(x, structPatternKey)
            p2 = DirectCast(y, structPatternKey)

            Compare = p1.nEndRec.CompareTo(p2.nEndRec)
            If Compare = 0 Then Compare = p1.nStartRec.CompareTo(p2.nStartRec)
            If Compare = 0 Then Compare = CInt(p1.nType).CompareTo(CInt(p2.nType))
        End Function

    End Structure

End Module
