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

        ''' <summary>
        ''' The kind of script an editor or formula builder is opened for. Its bits are those of
        ''' ExcludedUserType, so a function whose exclusion mask shares a bit with it is not
        ''' offered. The script IDE offers everything; the formula builders (scan criteria,
        ''' conditions, inputs and targets) write formulas that return a value and give no trading
        ''' signal, so the signal constants are not offered there.
        ''' </summary>
        <Flags()> _
        Public Enum UserType
            None = 0
            eNothing = None
            eStandard = None
            BuySellScript = ExcludedUserType.BuySellScript
            SignalStudyOnly = ExcludedUserType.SignalStudyOnly
            ValviRo = SignalStudyOnly
            Institutional = SignalStudyOnly
            Expert = SignalStudyOnly
            Pro = SignalStudyOnly
            enuEndUser = SignalStudyOnly
            eVBATarget = SignalStudyOnly
            UT_Advanced = SignalStudyOnly
            Gene = SignalStudyOnly
        End Enum

    End Class

End Namespace
