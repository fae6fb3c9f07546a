Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' What CTradePeriodMgr keeps of every calendar it hands out, time-based (CTradePeriodPC) or not
''' (CTradePeriodPCNT): the periodicity it was made for, its offset and holiday rule (parts of its
''' cache key), and the clients holding a reference, who are told when it changes.
''' </summary>
Public MustInherit Class CTradePeriodPCBase

    Protected mnPeriodicity As enuPeriodicity
    Protected mnCompression As Short
    Protected mnBasePeriodicity As enuPeriodicity
    Protected mnBaseCompression As Short
    Protected mnOffset As Integer
    Protected mnOffsetPeriodicity As enuPeriodicity
    Protected mbIgnoreHolidays As Boolean
    ''' <summary>One entry per reference taken, Nothing for a reference taken without a client.</summary>
    Protected mcolNotify As New List(Of ITradePeriodNotify)
    Protected mlRefCount As Integer

    Friend Property Offset() As Integer
        Get
            Offset = mnOffset
        End Get
        Set(ByVal Value As Integer)
            mnOffset = Value
        End Set
    End Property

    Friend Property OffsetPeriodicity() As enuPeriodicity
        Get
            OffsetPeriodicity = mnOffsetPeriodicity
        End Get
        Set(ByVal Value As enuPeriodicity)
            mnOffsetPeriodicity = Value
        End Set
    End Property

    Friend Property IgnoreHolidays() As Boolean
        Get
            IgnoreHolidays = mbIgnoreHolidays
        End Get
        Set(ByVal Value As Boolean)
            mbIgnoreHolidays = Value
        End Set
    End Property

    Friend ReadOnly Property ReferenceCount() As Integer
        Get
            ReferenceCount = mlRefCount
        End Get
    End Property

    Friend Sub AddReference(ByVal oNotify As ITradePeriodNotify)
        mlRefCount = mlRefCount + 1
        mcolNotify.Add(oNotify)
    End Sub

    Friend Sub FreeReference(ByVal oNotify As ITradePeriodNotify)
        mlRefCount = mlRefCount - 1
        mcolNotify.Remove(oNotify)
    End Sub

    Friend MustOverride Sub Initialize(ByVal oTradePeriod As CTradePeriod, _
                ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
                ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short)
    Friend MustOverride Sub Refresh(ByVal oTradePeriod As CTradePeriod)
    Friend MustOverride Sub Terminate()
    Friend MustOverride Sub Destroy()
    Friend MustOverride Sub Reset()
    Friend MustOverride ReadOnly Property Country() As String
    Friend MustOverride ReadOnly Property Exchange() As String
    Friend MustOverride ReadOnly Property CalculatedTimeZone() As enuNSTimeZone
End Class
