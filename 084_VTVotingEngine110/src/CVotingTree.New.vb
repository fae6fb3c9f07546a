''' <summary>
''' The constructors of the strategy tree (CVotingSignals.FiltersAndTree.vb holds the rest of the class).
''' </summary>
Partial Public Class CVotingTree

    ''' <summary>A node without a block and without children.</summary>
    Public Sub New()
        maoTree = New CVotingTree() {}
    End Sub

    ''' <summary>A node for oBlock under the id sUniqueID, with nNumChildren empty child slots.</summary>
    Public Sub New(ByVal oBlock As ZenveLor.CStrategyBlockBase, ByVal sUniqueID As String, ByVal nNumChildren As Integer)
        moBlock = oBlock
        moBlock.UniqueID = sUniqueID
        ReDim maoTree(nNumChildren - 1)
    End Sub

End Class
