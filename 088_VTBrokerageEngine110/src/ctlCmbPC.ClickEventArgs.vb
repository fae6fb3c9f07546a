#If Not TWS_ONLY Then
Imports ZenveLor

Partial Public Class ctlCmbPC
    Partial Public NotInheritable Class ClickEventArgs
        ''' <summary>The period the user chose (the control's Click and SelectedIndexChanged make it so).</summary>
        Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
        End Sub
    End Class
End Class
#End If
