' Saves the settings of a Fibonacci arc drawing after the line settings of CDrawSettingsLineBase.
' ToBinary appends a fixed sequence of fields and FromBinary reads the same sequence back, so both
' must change together to keep saved streams readable. CheckGraphType accepts only the Fibonacci
' arc type code.
Imports ZenveLor

Public Class CDrawsettingsFibonacciArc
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Int32
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeFibonacciArc
        mnVersion = CURRENT_VERSION
        lTag = -1
        ' Empty rather than Nothing, since BinaryWriter.Write rejects a null string and ToBinary
        ' writes this field every time.
        sTPExchange = ""
        bShowAcrossTimeframes = True
    End Sub


    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32
        ' Read as Int32, so the chart zone enum written by ToBinary must stay four bytes wide.
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16
        sTPExchange = oReader.ReadString
        ' Any nonzero Int16 reads as True; ToBinary writes -1 for True and 0 for False.
        bShowAcrossTimeframes = (oReader.ReadInt16 <> 0)
    End Sub

    ' ===============================================================
    ' Purpose: Write the object's data to a binary stream.
    ' In: stream to which to write data.
    ' ===============================================================
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        ' Periodicity goes through PeriodicityToByte so that it takes a single byte, matching the
        ' ReadByte in FromBinary.
        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(nChartZone)
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeFibonacciArc)
    End Function


End Class
