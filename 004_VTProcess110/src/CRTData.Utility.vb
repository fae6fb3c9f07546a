' Computes how long remains until the current bar of a time-based series closes, as HH:mm:ss text
' for the BarEnds statistic.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic 'This will allow usage of VB.AppActivate
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modRTDataAccessMethods
Imports VelnoMex.CUtility
Imports VelnoMex.modUtilityMain
Imports VTVotingEngine110.CDP
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class CRTData

    Private Function GetTimeTillBarComplete(ByVal oDP As ZenveLor.IOTDP) As String
    
        ' Taking two seconds off the clock makes the countdown read two seconds longer.
        Dim dtNow As Date = Now.AddMilliseconds(-2000)
        Dim dtBarClose As Date
        Dim dtSessionClose As Date
        
        ' No series, no trade period or a period that is not time based gives empty text.
        If oDP Is Nothing OrElse oDP.TradePeriodPC Is Nothing Then GoTo ReturnNothing
        
        ' Not sure if this a cDP or cRTDP...will crash in VB6
        If Not CType(oDP, VTVotingEngine110.CDP).Period.TimeBased Then GoTo ReturnNothing
        
        Dim sTimeTillBarComplete As String
        Dim tl As ZenveLor.INSTradePeriodPC
        
        Try
            tl = oDP.TradePeriodPC
            dtBarClose = tl.MakeBarCloseDate(dtNow)
            dtSessionClose = tl.MakeCloseDate(dtNow)
    
            ' The bar close is capped at the session close; if that is already past, the first bar
            ' close of the next trade date is used.
            If dtBarClose > dtSessionClose Then
                dtBarClose = dtSessionClose
            End If
            
            If dtBarClose < dtNow Then
                ' It's into the next day... return the time in the first bar
                dtBarClose = tl.MakeBarCloseDate(tl.NextTradeDate(dtNow))
            End If
            
            Dim tsDiff As System.TimeSpan = dtBarClose - dtNow
            ' Only the hours, minutes and seconds of the gap are kept, so whole days are dropped;
            ' e.g. 10:14:30 to 10:15:00 gives 00:00:30.
            Dim dtTemp As Date = New Date(dtNow.Year, dtNow.Month, dtNow.Day, tsDiff.Hours, tsDiff.Minutes, tsDiff.Seconds)
            sTimeTillBarComplete = Format(dtTemp, "HH:mm:ss")
        Catch ex As Exception
            sTimeTillBarComplete = ""
        End Try
        
        GetTimeTillBarComplete = sTimeTillBarComplete
        Exit Function
        
ReturnNothing:
        GetTimeTillBarComplete = ""
    
    End Function

End Class
