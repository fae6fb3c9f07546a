' Holds the saved settings of an eights drawing, including division count, line extension, price
' labels, alert setup and scale type, and writes them after the base line settings. ToBinary and
' FromBinary walk the same field sequence, with booleans stored as Int16 values and a
' length-prefixed exchange string near the end. CheckGraphType accepts two type codes, so an
' instance typed as either eights or Fibonacci retracement passes the check.
Imports ZenveLor

Friend Class CDrawSettingsEights
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nDivideBy As Short
    Friend bExtendLines As Boolean
    Friend bPriceLabels As Boolean
    Friend fWidth As Single
    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Int32
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    ''' <summary>
    ''' Still read and written at its old position so that the stream layout stays aligned for every
    ''' field after it.
    ''' </summary>
    Friend bAlert As Boolean       'obsolete (see bAlertEnabled)
    Friend bAlertEnabled As Boolean
    Friend nAlertLine As Short
    Friend bAutoCalcAlert As Boolean
    Friend bAlertAbove As Boolean
    ''' <summary>
    ''' Holds a graph type code, not a plain count; the constructor seeds it with the eights type.
    ''' </summary>
    Friend nSubType As Short
    Friend nScaleType As Int32
    Friend sTPExchange As String
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================


    Sub New()
        mnGraphType = enuGraphType.enuGraphTypeEights
        lTag = -1
        nDivideBy = 8
        fWidth = 0.0!
        bExtendLines = False
        bPriceLabels = True
        nScaleType = CDrawEights.enuScaleType.enuScaleTypeAbsValue
        mnVersion = VERSION_1
        ' This later assignment overrides the 0.0 set above, so new instances start with a width
        ' of 14.
        fWidth = 14
        nAlertLine = 0
        bAlertEnabled = True
        bAutoCalcAlert = True
        'default to original setting of 7
        nSubType = enuGraphType.enuGraphTypeEights
        sTPExchange = ""
        bShowAcrossTimeframes = True
    End Sub

    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        nDivideBy = oReader.ReadInt16()
        ' Each flag takes two bytes, and any nonzero value, including the -1 written for True,
        ' reads as True.
        bExtendLines = (oReader.ReadInt16() <> 0)
        bPriceLabels = (oReader.ReadInt16() <> 0)
        fWidth = oReader.ReadSingle()
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32()
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16()
        bAlert = (oReader.ReadInt16() <> 0)
        bAlertEnabled = (oReader.ReadInt16() <> 0)
        nAlertLine = oReader.ReadInt16
        bAutoCalcAlert = (oReader.ReadInt16() <> 0)
        bAlertAbove = (oReader.ReadInt16() <> 0)
        nSubType = oReader.ReadInt16()
        nScaleType = oReader.ReadInt32
        sTPExchange = oReader.ReadString
        bShowAcrossTimeframes = (oReader.ReadInt16() <> 0)
        ' A stored subtype of zero is mapped back to the eights type, so a stream whose subtype
        ' field holds 0 still loads with the same subtype the constructor would give.
        If nSubType = 0 Then nSubType = enuGraphType.enuGraphTypeEights
    End Sub

    ' ===============================================================
    ' Purpose: Write the object's data to a binary stream.
    ' In: stream to which to write data.
    ' ===============================================================
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(nDivideBy)
        oWriter.Write(CShort(bExtendLines))
        oWriter.Write(CShort(bPriceLabels))
        oWriter.Write(fWidth)
        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(nChartZone)
        oWriter.Write(nCompression)
        oWriter.Write(CShort(bAlert))
        oWriter.Write(CShort(bAlertEnabled))
        oWriter.Write(nAlertLine)
        oWriter.Write(CShort(bAutoCalcAlert))
        oWriter.Write(CShort(bAlertAbove))
        oWriter.Write(nSubType)
        oWriter.Write(nScaleType)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        ' Or on two Booleans gives the logical result here, so either type code passes.
        Return (mnGraphType = enuGraphType.enuGraphTypeEights) Or (mnGraphType = enuGraphType.enuGraphTypeFibonacciRetracement)
    End Function


End Class
