' Stores a trade plan's option finder and option search settings, plus the search's equivalency
' and distance rules, and turns each into a fixed binary layout with ToBinary and FromBinary.
' Everything else is built on that layout. Save and Load keep it as Base64 text in an Ini-style
' table. CompareTo compares the Base64 of two objects' layouts. Clone of the search settings
' copies through it, and Dirty compares a fresh Base64 image with the snapshot taken at
' construction, read or save. COptionSearchSettings writes its two rule lists after its own
' fields, each as a count followed by every item's own layout, so reading must follow the write
' order exactly and any new field must go into both sides at the same place.
Imports System.IO
Imports System.Collections.Generic

''' <summary>The option finder's settings that a trade plan keeps (target, filters, labels).</summary>
Public Class COptionFinderSettings
    Implements IOptionFinderSettings

    Public Property TargetType As IOptionFinderSettings.enuOptionTargetType Implements IOptionFinderSettings.TargetType
    ''' <summary>
    ''' The fifteen text fields from PointPrice to DoubleRangePrice4 go into ToBinary's array and
    ''' come back one by one in FromBinary, so their order must be the same in both places.
    ''' </summary>
    Public Property PointPrice As String = "" Implements IOptionFinderSettings.PointPrice
    Public Property PointTime As String = "" Implements IOptionFinderSettings.PointTime
    Public Property PointLoss As String = "" Implements IOptionFinderSettings.PointLoss
    Public Property RangePrice1 As String = "" Implements IOptionFinderSettings.RangePrice1
    Public Property RangeTime1 As String = "" Implements IOptionFinderSettings.RangeTime1
    Public Property RangePrice2 As String = "" Implements IOptionFinderSettings.RangePrice2
    Public Property RangeTime2 As String = "" Implements IOptionFinderSettings.RangeTime2
    Public Property RangeLoss1 As String = "" Implements IOptionFinderSettings.RangeLoss1
    Public Property RangeLoss2 As String = "" Implements IOptionFinderSettings.RangeLoss2
    Public Property DoubleRangePrice1 As String = "" Implements IOptionFinderSettings.DoubleRangePrice1
    Public Property DoubleRangeTime1 As String = "" Implements IOptionFinderSettings.DoubleRangeTime1
    Public Property DoubleRangePrice2 As String = "" Implements IOptionFinderSettings.DoubleRangePrice2
    Public Property DoubleRangeTime2 As String = "" Implements IOptionFinderSettings.DoubleRangeTime2
    Public Property DoubleRangePrice3 As String = "" Implements IOptionFinderSettings.DoubleRangePrice3
    Public Property DoubleRangePrice4 As String = "" Implements IOptionFinderSettings.DoubleRangePrice4
    Public Property ApplyFilters As Boolean Implements IOptionFinderSettings.ApplyFilters
    Public Property RunAllPlans As Boolean Implements IOptionFinderSettings.RunAllPlans
    Public Property RiskFixedLoss As Boolean Implements IOptionFinderSettings.RiskFixedLoss
    ''' <summary>
    ''' The three curve-label flags, OptionLabelJustify and the four gain limits are not part of the
    ''' binary layout: Save never stores them, and they reach Dirty only through the text Image
    ''' appends.
    ''' </summary>
    Public Property CurveLabelsPercent As Boolean Implements IOptionFinderSettings.CurveLabelsPercent
    Public Property CurveLabelsPoints As Boolean Implements IOptionFinderSettings.CurveLabelsPoints
    Public Property CurveLabelsTotalGain As Boolean Implements IOptionFinderSettings.CurveLabelsTotalGain
    Public Property MarginMin As Double Implements IOptionFinderSettings.MarginMin
    Public Property MarginMax As Double Implements IOptionFinderSettings.MarginMax
    Public Property PriceMin As Single Implements IOptionFinderSettings.PriceMin
    Public Property PriceMax As Single Implements IOptionFinderSettings.PriceMax
    Public Property VolumeMin As Single Implements IOptionFinderSettings.VolumeMin
    Public Property VolumeMax As Single Implements IOptionFinderSettings.VolumeMax
    Public Property BidAskSpreadMin As Single Implements IOptionFinderSettings.BidAskSpreadMin
    Public Property BidAskSpreadMax As Single Implements IOptionFinderSettings.BidAskSpreadMax
    ''' <summary>
    ''' Unlike the other limits, which start at 0, the percent spread limits start at the two ends
    ''' of the Single range.
    ''' </summary>
    Public Property BidAskSpreadPercentMin As Single = Single.MinValue Implements IOptionFinderSettings.BidAskSpreadPercentMin
    Public Property BidAskSpreadPercentMax As Single = Single.MaxValue Implements IOptionFinderSettings.BidAskSpreadPercentMax
    Public Property IVMin As Single Implements IOptionFinderSettings.IVMin
    Public Property IVMax As Single Implements IOptionFinderSettings.IVMax
    Public Property GainUnitMin As Single Implements IOptionFinderSettings.GainUnitMin
    Public Property GainUnitMax As Single Implements IOptionFinderSettings.GainUnitMax
    Public Property GainTotalValueMin As Single Implements IOptionFinderSettings.GainTotalValueMin
    Public Property GainTotalValueMax As Single Implements IOptionFinderSettings.GainTotalValueMax
    Public Property LossAmount As Double Implements IOptionFinderSettings.LossAmount
    Public Property AdjustedLossAmount1 As Double Implements IOptionFinderSettings.AdjustedLossAmount1
    Public Property AdjustedLossAmount2 As Double Implements IOptionFinderSettings.AdjustedLossAmount2
    ''' <summary>
    ''' Starts at 1, not 0, so a new object's layout already holds 1 here.
    ''' </summary>
    Public Property IVMultiplier As Single = 1 Implements IOptionFinderSettings.IVMultiplier
    Public Property CalcMarginMax As Double Implements IOptionFinderSettings.CalcMarginMax
    Public Property CalcRiskMax As Double Implements IOptionFinderSettings.CalcRiskMax
    Public Property MaxPriceAtExpiration As Single Implements IOptionFinderSettings.MaxPriceAtExpiration
    Public Property OptionFinderDirection As IOptionFinderSettings.enuOptionFinderDirection Implements IOptionFinderSettings.OptionFinderDirection
    Public Property OptionLabelJustify As IOptionFinderSettings.enuOptionLabelJustify Implements IOptionFinderSettings.OptionLabelJustify

    ''' <summary>
    ''' Image text taken at construction, after FromBinary and after Save; Dirty is True whenever
    ''' the current Image differs from it.
    ''' </summary>
    Private msSaved As String = ""

    Public Sub New()
        ' Property initializers have already run, so the snapshot holds the defaults (IVMultiplier
        ' 1, the full percent-spread range) and a new object reports Dirty = False.
        msSaved = Image()
    End Sub

    ''' <summary>Changed since it was last loaded, saved or read.</summary>
    Public ReadOnly Property Dirty As Boolean Implements IOptionFinderSettings.Dirty
        Get
            ' Each read serializes the whole object again and rebuilds the text, so the cost grows
            ' with the lengths of the text fields.
            Return Image() <> msSaved
        End Get
    End Property

    ''' <summary>The settings in the layout the 2016 PR3D update writes them.</summary>
    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements IOptionFinderSettings.ToBinary
        ' Enums go as 4-byte Int32 and come back through a cast, which accepts any number,
        ' including one that matches no member.
        oWriter.Write(CInt(TargetType))
        For Each sValue As String In New String() {PointPrice, PointTime, PointLoss, RangePrice1, RangeTime1, RangePrice2, RangeTime2, RangeLoss1, RangeLoss2,
                                                    DoubleRangePrice1, DoubleRangeTime1, DoubleRangePrice2, DoubleRangeTime2, DoubleRangePrice3, DoubleRangePrice4}
            ' BinaryWriter.Write(String) throws on Nothing, so a null text is stored as an empty
            ' string and reads back as "" rather than Nothing.
            oWriter.Write(If(sValue, ""))
        Next
        ' The fixed part follows: a Boolean, two Doubles, ten Singles, two Booleans, five Doubles,
        ' two Singles and an Int32. With all texts empty (one length byte each) the whole layout
        ' is 4+15+1+16+40+2+40+8+4 = 130 bytes, or 176 Base64 characters.
        oWriter.Write(RiskFixedLoss)
        oWriter.Write(MarginMin)
        oWriter.Write(MarginMax)
        oWriter.Write(PriceMin)
        oWriter.Write(PriceMax)
        oWriter.Write(VolumeMin)
        oWriter.Write(VolumeMax)
        oWriter.Write(BidAskSpreadMin)
        oWriter.Write(BidAskSpreadMax)
        oWriter.Write(BidAskSpreadPercentMin)
        oWriter.Write(BidAskSpreadPercentMax)
        oWriter.Write(IVMin)
        oWriter.Write(IVMax)
        oWriter.Write(RunAllPlans)
        oWriter.Write(ApplyFilters)
        oWriter.Write(LossAmount)
        oWriter.Write(AdjustedLossAmount1)
        oWriter.Write(AdjustedLossAmount2)
        oWriter.Write(CalcMarginMax)
        oWriter.Write(CalcRiskMax)
        oWriter.Write(IVMultiplier)
        oWriter.Write(MaxPriceAtExpiration)
        oWriter.Write(CInt(OptionFinderDirection))
    End Sub

    ''' <summary>
    ''' Reads in exactly the ToBinary order with no version marker. A shorter stream raises
    ''' EndOfStreamException part-way through, and the fields already read keep their new values.
    ''' </summary>
    Public Sub FromBinary(ByVal oReader As BinaryReader) Implements IOptionFinderSettings.FromBinary
        TargetType = CType(oReader.ReadInt32, IOptionFinderSettings.enuOptionTargetType)
        PointPrice = oReader.ReadString : PointTime = oReader.ReadString : PointLoss = oReader.ReadString
        RangePrice1 = oReader.ReadString : RangeTime1 = oReader.ReadString : RangePrice2 = oReader.ReadString
        RangeTime2 = oReader.ReadString : RangeLoss1 = oReader.ReadString : RangeLoss2 = oReader.ReadString
        DoubleRangePrice1 = oReader.ReadString : DoubleRangeTime1 = oReader.ReadString : DoubleRangePrice2 = oReader.ReadString
        DoubleRangeTime2 = oReader.ReadString : DoubleRangePrice3 = oReader.ReadString : DoubleRangePrice4 = oReader.ReadString
        RiskFixedLoss = oReader.ReadBoolean
        MarginMin = oReader.ReadDouble
        MarginMax = oReader.ReadDouble
        PriceMin = oReader.ReadSingle
        PriceMax = oReader.ReadSingle
        VolumeMin = oReader.ReadSingle
        VolumeMax = oReader.ReadSingle
        BidAskSpreadMin = oReader.ReadSingle
        BidAskSpreadMax = oReader.ReadSingle
        BidAskSpreadPercentMin = oReader.ReadSingle
        BidAskSpreadPercentMax = oReader.ReadSingle
        IVMin = oReader.ReadSingle
        IVMax = oReader.ReadSingle
        RunAllPlans = oReader.ReadBoolean
        ApplyFilters = oReader.ReadBoolean
        LossAmount = oReader.ReadDouble
        AdjustedLossAmount1 = oReader.ReadDouble
        AdjustedLossAmount2 = oReader.ReadDouble
        CalcMarginMax = oReader.ReadDouble
        CalcRiskMax = oReader.ReadDouble
        IVMultiplier = oReader.ReadSingle
        MaxPriceAtExpiration = oReader.ReadSingle
        OptionFinderDirection = CType(oReader.ReadInt32, IOptionFinderSettings.enuOptionFinderDirection)
        ' Snapshot taken after reading, so freshly read settings count as not Dirty.
        msSaved = Image()
    End Sub

    ''' <summary>
    ''' Base64 of the binary layout followed by the fields that layout leaves out, converted to text
    ''' and joined with no separators. Booleans become "True" or "False", Singles follow the current
    ''' culture's number format, and the defaults give the tail "FalseFalseFalse00000".
    ''' </summary>
    Private Function Image() As String
        Dim oStream As New MemoryStream
        ToBinary(New BinaryWriter(oStream))
        Return Convert.ToBase64String(oStream.ToArray) & CurveLabelsPercent & CurveLabelsPoints & CurveLabelsTotalGain & CInt(OptionLabelJustify) & GainUnitMin & GainUnitMax & GainTotalValueMin & GainTotalValueMax
    End Function

    Public Function Clone() As IOptionFinderSettings Implements IOptionFinderSettings.Clone
        ' MemberwiseClone copies every field, msSaved included, so the copy is Dirty exactly when
        ' the original is; all the fields are value types or strings, so the two objects share
        ' nothing that can change in place.
        Return CType(Me.MemberwiseClone, COptionFinderSettings)
    End Function

    ''' <summary>
    ''' Nothing returns 1. Otherwise the two layouts' Base64 texts are compared ordinally: 0 means
    ''' every binary field matches, and the fields outside the layout are ignored. A nonzero sign
    ''' follows the text, not any setting's value.
    ''' </summary>
    Public Function CompareTo(ByVal oSettings As IOptionFinderSettings) As Integer Implements IOptionFinderSettings.CompareTo
        If oSettings Is Nothing Then Return 1
        Dim oOther As New MemoryStream
        oSettings.ToBinary(New BinaryWriter(oOther))
        Dim oMine As New MemoryStream
        ToBinary(New BinaryWriter(oMine))
        Return String.CompareOrdinal(Convert.ToBase64String(oMine.ToArray), Convert.ToBase64String(oOther.ToArray))
    End Function

    ''' <summary>The settings from (and to) a row of an Ini-style table of a Jet database.</summary>
    Public Sub Load(ByVal sPath As String, ByVal sTableName As String) Implements IOptionFinderSettings.Load
        Dim oIni As New CIni(sPath, sTableName)
        Dim sData As String = CStr(oIni.LoadData("OptionFinder", "Settings", ""))
        oIni.Dispose()
        ' An empty value from the table leaves every setting unchanged and msSaved as it was.
        If sData.Length = 0 Then Exit Sub
        ' Convert.FromBase64String throws FormatException on text that is not Base64, and it does
        ' so before any field is changed.
        FromBinary(New BinaryReader(New MemoryStream(Convert.FromBase64String(sData))))
        ' The stored layout holds no curve-label flags, so all three are switched off after every
        ' load that finds data.
        CurveLabelsPercent = False : CurveLabelsPoints = False : CurveLabelsTotalGain = False
    End Sub

    Public Sub Save(ByVal sPath As String, ByVal sTableName As String) Implements IOptionFinderSettings.Save
        Dim oStream As New MemoryStream
        ' Only the ToBinary layout is stored, as Base64 under the same "OptionFinder" / "Settings"
        ' pair that Load reads.
        ToBinary(New BinaryWriter(oStream))
        Dim oIni As New CIni(sPath, sTableName)
        oIni.SaveData("OptionFinder", "Settings", Convert.ToBase64String(oStream.ToArray))
        oIni.Dispose()
        ' The new snapshot clears Dirty.
        msSaved = Image()
    End Sub

End Class

''' <summary>How the option search looks for a plan's contracts.</summary>
Public Class COptionSearchSettings
    Implements IOptionSearchSettings

    ''' <summary>
    ''' Equivalencies and Distances hand out these same lists, so edits made through them change
    ''' Dirty, CompareTo and the next ToBinary.
    ''' </summary>
    Private mcolEquivalencies As New List(Of IOptionSearchEquivalency)
    Private mcolDistances As New List(Of IOptionSearchDistance)
    ''' <summary>
    ''' Image snapshot for Dirty; set only in New and FromBinary.
    ''' </summary>
    Private msSaved As String

    Public Sub New()
        ' Highest's initializer (True) has already run, so the snapshot includes it and a new
        ' object starts with Dirty = False.
        msSaved = Image()
    End Sub

    Public Property SearchOptionSpace As Boolean Implements IOptionSearchSettings.SearchOptionSpace
    Public Property SearchObjective As IOptionSearchSettings.enuOptionSearchObjective Implements IOptionSearchSettings.SearchObjective
    Public Property Highest As Boolean = True Implements IOptionSearchSettings.Highest
    Public Property AllowCrossATM As Boolean Implements IOptionSearchSettings.AllowCrossATM
    Public Property AllowExpiration As Boolean Implements IOptionSearchSettings.AllowExpiration
    Public Property StrikeMinOffset As Integer Implements IOptionSearchSettings.StrikeMinOffset
    Public Property StrikeMaxOffset As Integer Implements IOptionSearchSettings.StrikeMaxOffset
    Public Property ExpMinOffset As Integer Implements IOptionSearchSettings.ExpMinOffset
    Public Property ExpMaxOffset As Integer Implements IOptionSearchSettings.ExpMaxOffset
    Public Property AllowWeeklyOptions As Boolean Implements IOptionSearchSettings.AllowWeeklyOptions

    Public ReadOnly Property Equivalencies As List(Of IOptionSearchEquivalency) Implements IOptionSearchSettings.Equivalencies
        Get
            Return mcolEquivalencies
        End Get
    End Property

    Public ReadOnly Property Distances As List(Of IOptionSearchDistance) Implements IOptionSearchSettings.Distances
        Get
            Return mcolDistances
        End Get
    End Property

    Public ReadOnly Property Dirty As Boolean Implements IOptionSearchSettings.Dirty
        Get
            Return Image() <> msSaved
        End Get
    End Property

    ''' <summary>
    ''' Here the image is the Base64 of the layout alone, because every property and both lists are
    ''' in the layout.
    ''' </summary>
    Private Function Image() As String
        Dim oStream As New MemoryStream
        ToBinary(New BinaryWriter(oStream))
        Return Convert.ToBase64String(oStream.ToArray)
    End Function

    ''' <summary>The settings in the layout the 2016 PR3D update writes them.</summary>
    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements IOptionSearchSettings.ToBinary
        ' Layout: Boolean, the objective as Int32, Boolean, four Int32 offsets and three Booleans,
        ' then each list as an Int32 count and its items. A search with no rules takes
        ' 1+4+1+16+3+4+4 = 33 bytes.
        oWriter.Write(SearchOptionSpace)
        oWriter.Write(CInt(SearchObjective))
        oWriter.Write(Highest)
        oWriter.Write(StrikeMinOffset)
        oWriter.Write(StrikeMaxOffset)
        oWriter.Write(ExpMinOffset)
        oWriter.Write(ExpMaxOffset)
        oWriter.Write(AllowCrossATM)
        oWriter.Write(AllowExpiration)
        oWriter.Write(AllowWeeklyOptions)
        oWriter.Write(mcolEquivalencies.Count)
        For Each oItem As IOptionSearchEquivalency In mcolEquivalencies
            oItem.ToBinary(oWriter)
        Next
        oWriter.Write(mcolDistances.Count)
        For Each oItem As IOptionSearchDistance In mcolDistances
            oItem.ToBinary(oWriter)
        Next
    End Sub

    Public Sub FromBinary(ByVal oReader As BinaryReader) Implements IOptionSearchSettings.FromBinary
        Dim nCount As Integer
        SearchOptionSpace = oReader.ReadBoolean
        SearchObjective = CType(oReader.ReadInt32, IOptionSearchSettings.enuOptionSearchObjective)
        Highest = oReader.ReadBoolean
        StrikeMinOffset = oReader.ReadInt32
        StrikeMaxOffset = oReader.ReadInt32
        ExpMinOffset = oReader.ReadInt32
        ExpMaxOffset = oReader.ReadInt32
        AllowCrossATM = oReader.ReadBoolean
        AllowExpiration = oReader.ReadBoolean
        AllowWeeklyOptions = oReader.ReadBoolean
        ' The list is cleared first so that reading replaces it rather than appending to it; a
        ' count of 0 or below leaves it empty.
        mcolEquivalencies.Clear()
        nCount = oReader.ReadInt32
        For nIndex As Integer = 0 To nCount - 1
            ' Items always come back as the concrete classes of this file, whatever types the list
            ' held when it was written.
            Dim oItem As IOptionSearchEquivalency = New COptionSearchEquivalency
            oItem.FromBinary(oReader)
            mcolEquivalencies.Add(oItem)
        Next
        mcolDistances.Clear()
        nCount = oReader.ReadInt32
        For nIndex As Integer = 0 To nCount - 1
            Dim oItem As IOptionSearchDistance = New COptionSearchDistance
            oItem.FromBinary(oReader)
            mcolDistances.Add(oItem)
        Next
        ' Snapshot after reading, so the result is not Dirty.
        msSaved = Image()
    End Sub

    ''' <summary>
    ''' Copies through the binary layout, so the clone gets its own lists and its own new rule
    ''' objects, and its FromBinary leaves it not Dirty.
    ''' </summary>
    Public Function Clone() As IOptionSearchSettings Implements IOptionSearchSettings.Clone
        Dim oStream As New MemoryStream
        ToBinary(New BinaryWriter(oStream))
        ' Rewinds to the start; without this the reader would begin at the end of the stream and
        ' throw EndOfStreamException at once.
        oStream.Position = 0
        Dim oClone As New COptionSearchSettings
        oClone.FromBinary(New BinaryReader(oStream))
        Return oClone
    End Function

    Public Function CompareTo(ByVal oSettings As IOptionSearchSettings) As Integer Implements IOptionSearchSettings.CompareTo
        If oSettings Is Nothing Then Return 1
        Dim oStream As New MemoryStream
        oSettings.ToBinary(New BinaryWriter(oStream))
        ' This object's Image is compared ordinally with the other's Base64 layout; 0 needs the
        ' same fields and the same rules in the same order.
        Return String.CompareOrdinal(Image(), Convert.ToBase64String(oStream.ToArray))
    End Function

    Public Sub UpdateEquivalencies(ByVal listEquivalencies As List(Of IOptionSearchEquivalency)) Implements IOptionSearchSettings.UpdateEquivalencies
        ' The list is copied, so later changes to the caller's list don't show here, but the rule
        ' objects themselves are shared. A list obtained earlier from Equivalencies is no longer
        ' this object's. A Nothing argument makes the List constructor throw.
        mcolEquivalencies = New List(Of IOptionSearchEquivalency)(listEquivalencies)
    End Sub

    Public Sub UpdateDistances(ByVal listDistances As List(Of IOptionSearchDistance)) Implements IOptionSearchSettings.UpdateDistances
        ' Same as UpdateEquivalencies: a new list holding the caller's distance objects.
        mcolDistances = New List(Of IOptionSearchDistance)(listDistances)
    End Sub

End Class

''' <summary>A rule of the option search tying one leg's strike to another's.</summary>
Public Class COptionSearchEquivalency
    Implements IOptionSearchEquivalency

    Public Property LegA1 As Integer Implements IOptionSearchEquivalency.LegA1
    Public Property LegA2 As Integer Implements IOptionSearchEquivalency.LegA2
    Public Property LegB1 As Integer Implements IOptionSearchEquivalency.LegB1
    Public Property LegB2 As Integer Implements IOptionSearchEquivalency.LegB2
    Public Property LegOperator As IOptionSearchEquivalency.enuLegOperator Implements IOptionSearchEquivalency.LegOperator

    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements IOptionSearchEquivalency.ToBinary
        ' Five Int32 values, 20 bytes, in the same order FromBinary reads them.
        oWriter.Write(LegA1) : oWriter.Write(LegA2) : oWriter.Write(LegB1) : oWriter.Write(LegB2)
        oWriter.Write(CInt(LegOperator))
    End Sub

    Public Sub FromBinary(ByVal oReader As BinaryReader) Implements IOptionSearchEquivalency.FromBinary
        LegA1 = oReader.ReadInt32 : LegA2 = oReader.ReadInt32 : LegB1 = oReader.ReadInt32 : LegB2 = oReader.ReadInt32
        LegOperator = CType(oReader.ReadInt32, IOptionSearchEquivalency.enuLegOperator)
    End Sub

    ''' <summary>
    ''' Nothing returns 1. Otherwise the result is decided by the first field that differs, in the
    ''' order LegA1, LegA2, LegB1, LegB2, then the operator's number: (1,2,3,4) against (1,2,5,0) is
    ''' decided at LegB1 and is negative.
    ''' </summary>
    Public Function CompareTo(ByVal oEquivalency As IOptionSearchEquivalency) As Integer Implements IOptionSearchEquivalency.CompareTo
        If oEquivalency Is Nothing Then Return 1
        Dim nResult As Integer = LegA1.CompareTo(oEquivalency.LegA1)
        If nResult = 0 Then nResult = LegA2.CompareTo(oEquivalency.LegA2)
        If nResult = 0 Then nResult = LegB1.CompareTo(oEquivalency.LegB1)
        If nResult = 0 Then nResult = LegB2.CompareTo(oEquivalency.LegB2)
        If nResult = 0 Then nResult = CInt(LegOperator).CompareTo(CInt(oEquivalency.LegOperator))
        Return nResult
    End Function

End Class

''' <summary>A rule of the option search on how far apart two legs' strikes and expirations lie.</summary>
Public Class COptionSearchDistance
    Implements IOptionSearchDistance

    Public Property Leg1 As Integer Implements IOptionSearchDistance.Leg1
    Public Property Leg2 As Integer Implements IOptionSearchDistance.Leg2
    Public Property MinStrikeDistance As Integer Implements IOptionSearchDistance.MinStrikeDistance
    Public Property MinExpirationDistance As Integer Implements IOptionSearchDistance.MinExpirationDistance
    Public Property MaxStrikeDistance As Integer Implements IOptionSearchDistance.MaxStrikeDistance
    Public Property MaxExpirationDistance As Integer Implements IOptionSearchDistance.MaxExpirationDistance

    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements IOptionSearchDistance.ToBinary
        ' Six Int32 values, 24 bytes. Min and Max alternate strike and expiration, and FromBinary
        ' reads them in that same order.
        oWriter.Write(Leg1) : oWriter.Write(Leg2)
        oWriter.Write(MinStrikeDistance) : oWriter.Write(MinExpirationDistance)
        oWriter.Write(MaxStrikeDistance) : oWriter.Write(MaxExpirationDistance)
    End Sub

    Public Sub FromBinary(ByVal oReader As BinaryReader) Implements IOptionSearchDistance.FromBinary
        Leg1 = oReader.ReadInt32 : Leg2 = oReader.ReadInt32
        MinStrikeDistance = oReader.ReadInt32 : MinExpirationDistance = oReader.ReadInt32
        MaxStrikeDistance = oReader.ReadInt32 : MaxExpirationDistance = oReader.ReadInt32
    End Sub

    ''' <summary>
    ''' Nothing returns 1. Otherwise fields are compared in their written order, and the first one
    ''' that differs gives the result.
    ''' </summary>
    Public Function CompareTo(ByVal oDistance As IOptionSearchDistance) As Integer Implements IOptionSearchDistance.CompareTo
        If oDistance Is Nothing Then Return 1
        Dim nResult As Integer = Leg1.CompareTo(oDistance.Leg1)
        If nResult = 0 Then nResult = Leg2.CompareTo(oDistance.Leg2)
        If nResult = 0 Then nResult = MinStrikeDistance.CompareTo(oDistance.MinStrikeDistance)
        If nResult = 0 Then nResult = MinExpirationDistance.CompareTo(oDistance.MinExpirationDistance)
        If nResult = 0 Then nResult = MaxStrikeDistance.CompareTo(oDistance.MaxStrikeDistance)
        If nResult = 0 Then nResult = MaxExpirationDistance.CompareTo(oDistance.MaxExpirationDistance)
        Return nResult
    End Function

End Class
