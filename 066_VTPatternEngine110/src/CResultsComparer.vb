Option Strict On
Option Explicit On
Option Compare Binary

Imports CyvoVio

''' <summary>
''' Orders pattern analysis results for sorting.
''' </summary>
Friend Class CResultsComparer
    Implements IComparer

    Public Function Compare(ByVal oX As Object, ByVal oY As Object) As Integer Implements IComparer.Compare
        ' Used to sort the pattern analysis results collection by end date, strength and start date.
        Dim tX As ZenveLor.CPatternBase.TypePatternResult, tY As ZenveLor.CPatternBase.TypePatternResult
        Dim iCompare As Integer

        ' If either item is not a pattern result, the method returns Nothing, which converts
        ' to 0, so such pairs count as equal.
        If TypeOf oX Is ZenveLor.CPatternBase.TypePatternResult AndAlso TypeOf oY Is ZenveLor.CPatternBase.TypePatternResult Then
            tX = CType(oX, ZenveLor.CPatternBase.TypePatternResult)
            tY = CType(oY, ZenveLor.CPatternBase.TypePatternResult)

            ' Ascending order by end date
            iCompare = Date.Compare(tX.dEndDate, tY.dEndDate)
            If iCompare <> 0 Then
                Return iCompare
            End If

            ' Ascending order by strength
            iCompare = tX.nStrength.CompareTo(tY.nStrength)
            If iCompare <> 0 Then
                Return iCompare
            End If

            ' Ascending order by start date
            iCompare = Date.Compare(tX.dStartDate, tY.dStartDate)
            Return iCompare

        End If

        Return Nothing
    End Function
End Class
