''' <summary>
''' Marks a strategy block whose parameters COptimizator searches (CDP.Optimizator: its constructor takes
''' the block as an INSOptimize). The searches themselves are COptimizator's Shared functions,
''' which take the trial-signal builder as a delegate, so the interface names no member; no block
''' of this part implements it and nothing creates a COptimizator.
''' </summary>
Public Interface INSOptimize
End Interface
