' Shared constants: second, minute and hour tolerances in day fractions, a half-second epsilon,
' and an OLE DB provider prefix.
Partial Public Class CMWUtils
    Public Const DATE_SECOND As Double = 1.1574074074074073E-05
    Public Const DATE_MINUTE As Double = 6.944444444444445E-04
    Public Const DATE_HOUR As Double = 4.1666666666666664E-02
    Public Const DATE_EPSILON As Double = 5.787037037037037E-06

    Public Const ADOCNS As String = "Provider=Microsoft.Jet.OLEDB.4.0"
End Class
