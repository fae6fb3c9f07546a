Option Strict Off
Option Explicit On

Partial Public Class CADOConnection

    ''' <summary>
    ''' A connection without a database yet: Open(sConnectionString) names it (065's trade period
    ''' manager, 084, 088, 089 and 096 create it so).
    ''' </summary>
    Public Sub New()
        Init(String.Empty, Nothing, Nothing)
    End Sub
End Class
