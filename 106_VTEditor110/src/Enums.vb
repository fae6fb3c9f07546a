Namespace Global.Editor

    Public Class Enums

        ''' <summary>
        ''' The kinds of script that may not use a language function (CProperty's last argument); a
        ''' function is left out where its mask shares a bit with the kind of script being edited.
        ''' </summary>
        <Flags()> _
        Public Enum ExcludedUserType
            None = 0
            BuySellScript = &H1
            SignalStudyOnly = &H2
        End Enum

    End Class

End Namespace
