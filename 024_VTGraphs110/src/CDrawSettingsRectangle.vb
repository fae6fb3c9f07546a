' Holds the settings for a rectangle drawing, which also serves as an in-range rectangle, and
' saves them to a binary stream or loads them. The InRange property and mnGraphType are kept in
' step. Setting InRange picks the graph type, and CheckGraphType accepts only the pairing that
' matches mbInRange. Field order in FromBinary and ToBinary must match.
Option Strict On
Imports System.Runtime.InteropServices
Imports VelnoMex
Imports ZenveLor

Public Class CDrawSettingsRectangle
    Inherits CDrawSettingsLineBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Integer
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    ''' <summary>
    ''' This flag is neither written nor read by the binary methods. It keeps whatever value it held
    ''' before FromBinary ran.
    ''' </summary>
    Private mbInRange As Boolean
    Friend bShowAcrossTimeframes As Boolean
#End Region

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeRectangle
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
    End Sub

#Region "Methods"
    ''' <summary>
    ''' The fields are read in the order ToBinary writes them, after the base class has consumed its
    ''' own part of the stream.
    ''' </summary>
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'nPeriod ~ 1 byte
        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        ' The length-prefixed string makes the record size depend on the exchange text.
        sTPExchange = oReader.ReadString
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0                                                                  'bShowAcrossTimeframes ~ 2 bytes

    End Sub

    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

        MyBase.ToBinary(oWriter)

        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(CType(nChartZone, Integer))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        'Rectangles and In Range Rectangles have different graph types.
        If (mbInRange) AndAlso (mnGraphType = enuGraphType.enuGraphTypeInsideRange) Then
            CheckGraphType = True
        ElseIf Not (mbInRange) AndAlso (mnGraphType = enuGraphType.enuGraphTypeRectangle) Then
            CheckGraphType = True
        Else
            CheckGraphType = False
        End If
    End Function

    Public Property InRange As Boolean
        Get
            ' Filled by FilterNativeException while the exception filter runs. It is then added to
            ' the logged stack text.
            Dim sNativeError As String = String.Empty

            Try
                Return mbInRange
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
#If VT_DEBUGGING Then
                ' Compiled only when VT_DEBUGGING is defined, so release builds just log.
                Debug.Assert(False, "LOGIC ERROR")
#End If
            End Try
        End Get
        Set(value As Boolean)
            ' Setting True switches the graph type to the in-range type, and setting False back to
            ' the rectangle, so CheckGraphType holds either way.
            mbInRange = value
            If mbInRange Then
                mnGraphType = enuGraphType.enuGraphTypeInsideRange
            Else
                mnGraphType = enuGraphType.enuGraphTypeRectangle
            End If

        End Set
    End Property

#End Region

End Class
