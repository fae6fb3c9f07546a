' Holds the settings of a chart text that are saved and loaded as bytes. The constructor sets the
' defaults. FromBinary and ToBinary add period, placed flag, tag, compression, text and the
' across-timeframes flag after the base class's fields, and CheckGraphType accepts only the Text
' graph type.
Option Strict On
Imports ZenveLor

''' <summary>
''' Settings for the Text drawing type: where the text stands (the line base's first point), its
''' colour, and the text itself.
''' </summary>
Friend Class CDrawSettingsText
    Inherits CDrawSettingsLineBase

    Private Const VERSION_1 As Short = 1
    ''' <summary>
    ''' Version 1 is the only layout, and New stamps it into mnVersion.
    ''' </summary>
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Integer
    Friend nCompression As Short
    Friend sText As String
    Friend bShowAcrossTimeframes As Boolean

    Public Sub New()
        MyBase.New()
        mnGraphType = enuGraphType.enuGraphTypeText
        mnVersion = CURRENT_VERSION
        lTag = -1
        ' Starts as "" rather than Nothing, because BinaryWriter.Write(String) throws on Nothing.
        sText = ""
        bShowAcrossTimeframes = True
    End Sub

    ''' <summary>Reads in exactly the order ToBinary writes.</summary>
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
        MyBase.FromBinary(oReader)
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32
        nCompression = oReader.ReadInt16
        sText = oReader.ReadString
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0
    End Sub

    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(nCompression)
        oWriter.Write(sText)
        ' CShort(True) is -1 and CShort(False) is 0, and FromBinary reads any nonzero value as
        ' True.
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        CheckGraphType = (mnGraphType = enuGraphType.enuGraphTypeText)
    End Function

End Class
