' Holds the display settings of a strategy-finder curve. It keeps one colour, line style and width
' per strategy in parallel arrays indexed by strategy number, and saves them to a binary stream or
' loads them back after the base-class fields. A fixed header (zone, periodicity, compression,
' exchange) is followed by one 10-byte record per strategy, looping from 0 to mnNumStrategies - 1.
' The indexed properties read and write single array entries.
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CDrawSettingsStrategyFinderCurve
    Inherits CDrawSettingsBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = VERSION_1

    ''' <summary>
    ''' nPeriodicity, nCompression and nChartZone are Public, unlike the Friend fields of the other
    ''' settings classes. The exchange text stays Friend.
    ''' </summary>
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Friend sTPExchange As String
    Public nChartZone As enuPCDChartZone

    ''' <summary>
    ''' These are parallel arrays: index n in each belongs to strategy n. The binary methods touch
    ''' indices 0 to mnNumStrategies - 1, so each array must hold at least that many elements.
    ''' </summary>
    Private manColor() As Integer
    Private manLineWidth() As Short
    Private manLineStyle() As enuLineStyle

    ''' <summary>
    ''' This sets the number of strategy records read and written. At zero or below, the loops do
    ''' not run and only the header fields are stored.
    ''' </summary>
    Private mnNumStrategies As Integer

#End Region
#Region "Properties"
    ''' <summary>
    ''' Maps strategy indices 0 to 19 to fixed named colours, each passed through ReverseColor. Any
    ''' other index, negative ones included, gets black.
    ''' </summary>
    Private Function DefaultColor(ByVal nStrategy As Integer) As Integer
        Select Case nStrategy
            Case 0 'STRATEGY_SFVTNN
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Blue.ToArgb)
            Case 1 'STRATEGY_SFVTNN2
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Fuchsia.ToArgb)
            Case 2 'STRATEGY_SFVTNN3
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Maroon.ToArgb)
            Case 3 'STRATEGY_SFPF
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.DarkGreen.ToArgb)
            Case 4 'STRATEGY_SFPVD
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Crimson.ToArgb)
            Case 5 'STRATEGY_SFDWF
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Orange.ToArgb)
            Case 6 'STRATEGY_SFL 
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.BlueViolet.ToArgb)
            Case 7 'STRATEGY_SFR
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Red.ToArgb)
            Case 8  'STRATEGY_SFDRP
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Brown.ToArgb)
            Case 9 'STRATEGY_TUSIOC
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Goldenrod.ToArgb)
            Case 10 'STRATEGY_IBS
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Tomato.ToArgb)
            Case 11  'STRATEGY_OSWS
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.DarkSeaGreen.ToArgb)
            Case 12    'STRATEGY_PATGF
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Aqua.ToArgb)
            Case 13    'STRATEGY_PATBF
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.DarkSlateGray.ToArgb)
            Case 14    'STRATEGY_NW
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.CornflowerBlue.ToArgb)
            Case 15    'STRATEGY_FC
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Firebrick.ToArgb)
            Case 16    'STRATEGY_WS
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Salmon.ToArgb)
            Case 17    'STRATEGY_SSST
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Olive.ToArgb)
            Case 18 ' STRATEGY_PDMM
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Orchid.ToArgb)
            Case 19 'STRATEGY_SFSTO
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.PeachPuff.ToArgb)
            Case Else
                Return VelnoMex.CGDIPlus.ReverseColor(System.Drawing.Color.Black.ToArgb)
        End Select
    End Function

    ''' <summary>
    ''' As the Default property, obj(n) reads or writes manColor(n). The getter logs only exceptions
    ''' the native filter accepts and then returns 0. The setter has no handler, so a bad index
    ''' raises to the caller.
    ''' </summary>
    Default Public Property Color(ByVal nStrategy As Integer) As Integer
        Get
            Dim sNativeError As String = String.Empty
            Try
                Color = manColor(nStrategy)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
        Set(value As Integer)
            manColor(nStrategy) = value
        End Set
    End Property

    ''' <summary>
    ''' Width for one strategy. The getter logs filtered exceptions and returns 0 after them, and
    ''' the setter lets an out-of-range index throw.
    ''' </summary>
    Public Property LineWidth(ByVal nStrategy As Integer) As Short
        Get
            Dim sNativeError As String = String.Empty
            Try
                Return manLineWidth(nStrategy)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
        Set(nLineWidth As Short)
            manLineWidth(nStrategy) = nLineWidth
        End Set
    End Property

    ''' <summary>
    ''' Line style for one strategy. Its error handling is the same as LineWidth's.
    ''' </summary>
    Public Property LineStyle(ByVal nStrategy As Integer) As enuLineStyle
        Get
            Dim sNativeError As String = String.Empty
            Try
                Return manLineStyle(nStrategy)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
        Set(nLineStyle As enuLineStyle)
            manLineStyle(nStrategy) = nLineStyle
        End Set
    End Property

#End Region

#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
        Dim nStrategy As Integer

        MyBase.FromBinary(oReader)

        ' This class stores the periodicity as a 4-byte Int32, not the single byte the line-based
        ' settings use.
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          '4bytes
        nPeriodicity = CType(oReader.ReadInt32, enuPeriodicity)                                                         '4bytes
        nCompression = oReader.ReadInt16                                                                                '2bytes
        sTPExchange = oReader.ReadString()
        ' Each pass reads 10 bytes: colour 4, style 4, width 2. With 3 strategies, 30 bytes follow
        ' the exchange string.
        For nStrategy = 0 To mnNumStrategies - 1
            manColor(nStrategy) = oReader.ReadInt32                                                                     '4bytes
            manLineStyle(nStrategy) = CType(oReader.ReadInt32, enuLineStyle)                                            '4bytes
            manLineWidth(nStrategy) = oReader.ReadInt16                                                                 '2bytes  

            ' A stored width of 0 is loaded as 1. Saving a zero width and loading it back
            ' therefore yields 1.
            If manLineWidth(nStrategy) = 0 Then manLineWidth(nStrategy) = 1
        Next

    End Sub

    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        Dim nStrategy As Integer

        MyBase.ToBinary(oWriter)

        oWriter.Write(CType(nChartZone, Integer))
        oWriter.Write(CType(nPeriodicity, Integer))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        ' Records are written colour, style, width, the order FromBinary reads them.
        For nStrategy = 0 To mnNumStrategies - 1
            oWriter.Write(manColor(nStrategy))
            oWriter.Write(CType(manLineStyle(nStrategy), Integer))
            oWriter.Write(manLineWidth(nStrategy))
        Next

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the strategy-finder-curve graph type.
        Return (mnGraphType = enuGraphType.enuGraphTypeStrategyFinderCurve)
    End Function
#End Region

End Class
