''' <summary>
''' Declares the scrollbar event handler signature and a scroll axis enum in which Horizontal is 0
''' and Vertical is 1.
''' </summary>
Public Delegate Sub ScrollbarEventHandler(ByVal sender As Object, ByVal e As ScrollbarEventArgs)

<System.Runtime.InteropServices.Guid("3B7F218A-1278-476D-B926-7584324B97C8")> _
Public Enum ScrollDirection
    Horizontal
    Vertical
End Enum
