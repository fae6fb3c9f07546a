Option Strict On
Option Explicit On

Friend Module modMain
    ''' <summary>
    ''' Fixed GUID strings; changing either one changes the identity they name.
    ''' </summary>
    Friend Const CSystemsLibClassId As String = "FF49DE77-F08B-4F6E-8188-6B9D05BCBA50"
    Friend Const CSystemsLibInterfaceId As String = "ED845D4D-F6BB-4F47-B70F-5B76A1EB4FD6"
    ''' <summary>
    ''' Candle measurements for bar nRec and the bars before it, as the candle systems read them:
    ''' the bodies (close - open, positive for a rising bar) of bars nRec to nRec - 4 and the upper
    ''' (high - body top) and lower (body bottom - low) shadows of bars nRec to nRec - 2. nRec must
    ''' be at least 4.
    ''' </summary>
    Friend Sub CandleMeasurements(ByVal afOpen() As Single, ByVal afClose() As Single, ByVal afHigh() As Single, ByVal afLow() As Single,
                                  ByRef fBody0 As Single, ByRef fBody1 As Single, ByRef fBody2 As Single, ByRef fBody3 As Single, ByRef fBody4 As Single,
                                  ByRef fUpShadow0 As Single, ByRef fUpShadow1 As Single, ByRef fUpShadow2 As Single,
                                  ByRef fLoShadow0 As Single, ByRef fLoShadow1 As Single, ByRef fLoShadow2 As Single, ByVal nRec As Integer)
        Dim afBody(4) As Single, afUp(2) As Single, afLo(2) As Single
        For nBack As Integer = 0 To 4
            afBody(nBack) = afClose(nRec - nBack) - afOpen(nRec - nBack)
            If nBack <= 2 Then
                afUp(nBack) = afHigh(nRec - nBack) - Math.Max(afOpen(nRec - nBack), afClose(nRec - nBack))
                afLo(nBack) = Math.Min(afOpen(nRec - nBack), afClose(nRec - nBack)) - afLow(nRec - nBack)
            End If
        Next nBack
        fBody0 = afBody(0) : fBody1 = afBody(1) : fBody2 = afBody(2) : fBody3 = afBody(3) : fBody4 = afBody(4)
        fUpShadow0 = afUp(0) : fUpShadow1 = afUp(1) : fUpShadow2 = afUp(2)
        fLoShadow0 = afLo(0) : fLoShadow1 = afLo(1) : fLoShadow2 = afLo(2)
    End Sub
End Module
