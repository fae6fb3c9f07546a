''' <summary>
''' Abstract base that satisfies INSStopInfo by leaving stop storage and every per-stop query to
''' subclasses. Its only shared logic routes the interface's AddStop to the subclass's strongly
''' typed AddStop.
''' </summary>
Public MustInherit Class CStopInfoBase
    Implements INSStopInfo

    ' These functions need to be implemented by inheriting class
    Public MustOverride Sub Dispose()
    Public MustOverride Sub AddStop(oStop As CStopBase)
    ''' <summary>
    ''' DirectCast throws InvalidCastException when the supplied object is not a CStopBase or a
    ''' subclass of it.
    ''' </summary>
    Private Function AddStop(oStop As IZalviRo) As Integer Implements INSStopInfo.AddStop
        AddStop(DirectCast(oStop, CStopBase))
    End Function

    ' and so do these
    Public MustOverride ReadOnly Property NumStops As Integer Implements INSStopInfo.NumStops
    Public MustOverride ReadOnly Property Unit(nStop As Integer) As enuPriceUnit Implements INSStopInfo.Unit
    Public MustOverride ReadOnly Property UsesClose(nStop As Integer) As Boolean Implements INSStopInfo.UsesClose
    Public MustOverride ReadOnly Property EntryCalcOption(nStop As Integer) As INSStops.enuEntryCalcOptions Implements INSStopInfo.EntryCalcOption
    Public MustOverride ReadOnly Property NumParams(nStop As Integer) As Integer Implements INSStopInfo.NumParams
    ''' <summary>
    ''' Values are addressed by stop index and parameter index, with NumParams giving the count for
    ''' each stop.
    ''' </summary>
    Public MustOverride ReadOnly Property ParamValue(nStop As Integer, nParam As Integer) As Single Implements INSStopInfo.ParamValue

End Class
