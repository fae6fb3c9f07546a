' Holds the settings shared by straight-line drawings and saves them to a binary stream or loads
' them back after the base-class fields. One class serves four graph types: segment, support, ray
' and line. CheckGraphType accepts any of them, and the constructor starts as a segment. The
' layout differs from the siblings: the chart zone is a single byte, flags and periodicity are
' Int16 values, and a template string follows the exchange.
Option Strict On
Option Explicit On
Imports ZenveLor

Friend Class CDrawSettingsTrendline
    Inherits CDrawSettingsLineBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const VERSION_2 As Short = 2
    Private Const CURRENT_VERSION As Short = VERSION_2

    Friend nRealLine As Byte
    ''' <summary>
    ''' nChartZone is a plain Byte here, not the enum the sibling classes use, so it takes one byte
    ''' on disk.
    ''' </summary>
    Friend nChartZone As Byte
    Friend lTag As Integer
    Friend bAlert As Boolean
    Friend nPeriod As enuPeriodicity
    Friend bEnabled As Boolean
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend sTemplate As String
    Friend bShowAcrossTimeframes As Boolean

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        mnGraphType = enuGraphType.enuGraphTypeSegment
        bAlert = False
        bShowAcrossTimeframes = True
        lTag = -1

        ' mnVersion is set to 2, the current version of this layout.
        mnVersion = CURRENT_VERSION

        sTPExchange = ""
        sTemplate = ""

    End Sub

#End Region
#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        nChartZone = oReader.ReadByte                                                                                   'nChartZone ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        ' CBool treats any non-zero Int16 as True. CShort(True) in ToBinary writes -1.
        bAlert = CBool(oReader.ReadInt16)                                                                               'bAlert ~ 2 bytes
        nPeriod = CType(oReader.ReadInt16, enuPeriodicity)                                                              'nPeriod ~ 2 bytes
        bEnabled = CBool(oReader.ReadInt16)
        nCompression = oReader.ReadInt16
        ' Two length-prefixed strings follow each other, exchange then template. Both must stay in
        ' this order in ToBinary.
        sTPExchange = oReader.ReadString
        sTemplate = oReader.ReadString
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0                                                                  'bShowAcrossTimeframes ~ 2 bytes

    End Sub

    ''' <summary>
    ''' Writes the fields in the order FromBinary reads them.
    ''' </summary>
    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(nRealLine)
        oWriter.Write(nChartZone)
        oWriter.Write(lTag)
        oWriter.Write(CShort(bAlert))
        oWriter.Write(CShort(nPeriod))
        oWriter.Write(CShort(bEnabled))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(sTemplate)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Or evaluates all four comparisons. The result is True if the graph type is any of
        ' segment, support, ray or line.
        CheckGraphType = (mnGraphType = enuGraphType.enuGraphTypeSegment) Or (mnGraphType = enuGraphType.enuGraphTypeSupport) _
        Or (mnGraphType = enuGraphType.enuGraphTypeRay) Or (mnGraphType = enuGraphType.enuGraphTypeLine)
    End Function
#End Region

End Class
