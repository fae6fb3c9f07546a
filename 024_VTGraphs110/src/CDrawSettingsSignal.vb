' Holds the settings of a signal marker placed at one date and value. It saves them to a binary
' stream, or loads them back, after the base-class fields. The marker kind, the anchor point, the
' width, the no-clip flag and the chart placement are written in one fixed order that FromBinary
' mirrors. A new object defaults to width 1 and clipping on.
Option Strict On
Option Explicit On
Imports ZenveLor

Friend Class CDrawSettingsSignal
    Inherits CDrawSettingsBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend nSignal As enuSignals
    ''' <summary>
    ''' The anchor: dX1 is the date on the X axis and fY1 the value on the Y axis.
    ''' </summary>
    Friend dX1 As Date
    Friend fY1 As Single
    Friend fWidth As Single
    Friend nPeriod As enuPeriodicity
    Friend bNoClip As Boolean
    Friend lTag As Integer
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend bShowAcrossTimeframes As Boolean

#End Region

#Region "Constructor"
    Public Sub New()

        MyBase.New()

        mnGraphType = enuGraphType.enuGraphTypeSignal
        lTag = -1
        mnVersion = CURRENT_VERSION
        fWidth = 1
        bNoClip = False
        bShowAcrossTimeframes = True
        sTPExchange = ""

    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' The signal kind is stored as its 4-byte integer value.
        nSignal = CType(oReader.ReadInt32, enuSignals)                                                                  'nSignal ~ 4 bytes
        ' Dates travel as OLE Automation doubles, which ToBinary produces with ToOADate.
        dX1 = Date.FromOADate(oReader.ReadDouble)                                                                       'dX1 ~ 8 bytes
        fY1 = oReader.ReadSingle                                                                                        'fY1 ~ 4 bytes
        fWidth = oReader.ReadSingle                                                                                     'fWidth ~ 4 bytes
        ' The periodicity is a 2-byte Int16 here, not the single byte that ByteToPeriodicity
        ' handles in the line-based classes.
        nPeriod = CType(oReader.ReadInt16, enuPeriodicity)                                                              'nPeriod ~ 2 bytes
        ' Any non-zero value means no clipping. The writer stores True as -1.
        bNoClip = oReader.ReadInt16 <> 0                                                                                'bNoClip ~ 2 bytes
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        ' The length-prefixed string makes the total size vary with the exchange text.
        sTPExchange = oReader.ReadString
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0                                                                  'bShowAcrossTimeframes ~ 2 bytes

    End Sub

    ''' <summary>
    ''' Writes the fields in the order FromBinary reads them.
    ''' </summary>
    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        ' Each Write overload fixes the byte count by argument type. CInt gives 4 bytes and CShort
        ' gives 2, and these must equal the Read calls in FromBinary.
        oWriter.Write(CInt(nSignal))
        oWriter.Write(dX1.ToOADate)
        oWriter.Write(fY1)
        oWriter.Write(fWidth)
        oWriter.Write(CShort(nPeriod))
        oWriter.Write(CShort(bNoClip))
        oWriter.Write(lTag)
        oWriter.Write(CInt(nChartZone))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the signal graph type.
        Return (mnGraphType = enuGraphType.enuGraphTypeSignal)
    End Function

#End Region

End Class
