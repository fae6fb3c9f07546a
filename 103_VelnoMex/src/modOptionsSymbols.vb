Option Explicit On

Imports System.Globalization

''' <summary>
''' Reading option symbols back into their parts: the inverses of BuildOptionSymbolOSI and
''' BuildOptionSymbolDalriza.
''' </summary>
Partial Public Module modOptionsUtils

    ''' <summary>
    ''' OSI: six characters of underlying (blank padded), YYMMDD, C or P, and the strike times 1000
    ''' in eight digits, e.g. "ABC   240315C00047500". False when the symbol is not in that form.
    ''' </summary>
    Public Function ParseOptionSymbolOSI(ByVal sSymbol As String, _
                                         ByRef bCall As Boolean, _
                                         ByRef sUnderlyingSymbol As String, _
                                         ByRef dExpirationDate As Date, _
                                         ByRef fStrikePrice As Single) As Boolean
        Dim nYear, nMonth, nDay As Integer
        Dim nStrike As Long

        If sSymbol Is Nothing OrElse sSymbol.Length <> 21 Then Return False
        If Not (Integer.TryParse(sSymbol.Substring(6, 2), nYear) AndAlso Integer.TryParse(sSymbol.Substring(8, 2), nMonth) AndAlso _
                Integer.TryParse(sSymbol.Substring(10, 2), nDay) AndAlso Long.TryParse(sSymbol.Substring(13, 8), nStrike)) Then Return False
        If nMonth < 1 OrElse nMonth > 12 OrElse nDay < 1 OrElse nDay > Date.DaysInMonth(2000 + nYear, nMonth) Then Return False
        Select Case Char.ToUpper(sSymbol(12))
            Case "C"c
                bCall = True
            Case "P"c
                bCall = False
            Case Else
                Return False
        End Select
        sUnderlyingSymbol = sSymbol.Substring(0, 6).TrimEnd()
        dExpirationDate = New Date(2000 + nYear, nMonth, nDay)
        fStrikePrice = CSng(nStrike / 1000.0#)
        Return True
    End Function

    ''' <summary>
    ''' Dalriza: UNDERLYING/MMDDYY, C or P, and the strike, e.g. "ABC/031524C47.5". False when the
    ''' symbol is not in that form.
    ''' </summary>
    Public Function ParseOptionSymbolDalriza(ByVal sSymbol As String, _
                                             ByRef bCall As Boolean, _
                                             ByRef sUnderlyingSymbol As String, _
                                             ByRef dExpirationDate As Date, _
                                             ByRef fStrikePrice As Single) As Boolean
        Dim nSlash As Integer
        Dim nYear, nMonth, nDay As Integer
        Dim fStrike As Single

        If sSymbol Is Nothing Then Return False
        nSlash = sSymbol.LastIndexOf("/"c)
        If nSlash < 1 OrElse sSymbol.Length < nSlash + 9 Then Return False
        If Not (Integer.TryParse(sSymbol.Substring(nSlash + 1, 2), nMonth) AndAlso Integer.TryParse(sSymbol.Substring(nSlash + 3, 2), nDay) AndAlso _
                Integer.TryParse(sSymbol.Substring(nSlash + 5, 2), nYear)) Then Return False
        If nMonth < 1 OrElse nMonth > 12 OrElse nDay < 1 OrElse nDay > Date.DaysInMonth(2000 + nYear, nMonth) Then Return False
        If Not Single.TryParse(sSymbol.Substring(nSlash + 8), NumberStyles.Float, CultureInfo.CurrentCulture, fStrike) Then Return False
        Select Case Char.ToUpper(sSymbol(nSlash + 7))
            Case "C"c
                bCall = True
            Case "P"c
                bCall = False
            Case Else
                Return False
        End Select
        sUnderlyingSymbol = sSymbol.Substring(0, nSlash)
        dExpirationDate = New Date(2000 + nYear, nMonth, nDay)
        fStrikePrice = fStrike
        Return True
    End Function
End Module
