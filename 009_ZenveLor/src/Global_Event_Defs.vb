''' <summary>
''' Handler signature for column-size events: takes the sender and a ColumnSizeEventArgs.
''' </summary>
Public Delegate Sub ColumnSizeEventHandler(ByVal sender As Object, ByVal e As ColumnSizeEventArgs)
