' Declares the settings of an option finder. A target type selects a point, range, double-range or
' expiration target, each with its own group of price, time and loss strings. Filters, min/max
' bounds, margin and risk limits and label display choices sit alongside. The settings can be
' cloned, compared, written to or read from a binary stream, and loaded from or saved to a named
' table at a path. A read-only Dirty flag is exposed.
Option Explicit On

Imports System.IO

<System.Runtime.InteropServices.Guid("9CF6E24A-7399-4028-9EA1-5BC03B82165A")> _
Public Interface IOptionFinderSettings
#Region " Enums "
    ''' <summary>
    ''' Nested enums are named through the interface, as IOptionFinderSettings.enuOptionTargetType.
    ''' Values follow declaration order, enuPoint 0 to enuExpiration 3, so inserting a member in the
    ''' middle would shift every later number.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("3FB0F0D8-3D51-4CE1-8C48-D006C485ACB4")> Enum enuOptionTargetType
        enuPoint
        enuRange
        enuDoubleRange
        enuExpiration
    End Enum
    ''' <summary>
    ''' enuBullish is 0 and enuNeutralBearish 4.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("68E1A783-2571-4FD1-867D-75609CE995BD")> Enum enuOptionFinderDirection
        enuBullish
        enuBearish
        enuNeutral
        enuNeutralBullish
        enuNeutralBearish
    End Enum
   ''' <summary>
   ''' enuLeft is 0, enuCenter 1 and enuRight 2.
   ''' </summary>
   <System.Runtime.InteropServices.Guid("75422314-E716-4B32-AFF0-2124130C36B7")> Enum enuOptionLabelJustify
        enuLeft
        enuCenter
        enuRight
    End Enum

#End Region

#Region " Methods "
    Sub ToBinary(oWriter As BinaryWriter)
    Sub FromBinary(oReader As BinaryReader)

    Function Clone() As IOptionFinderSettings
    ''' <summary>
    ''' The interface does not inherit IComparable, unlike IOption, so this CompareTo accepts only
    ''' another IOptionFinderSettings.
    ''' </summary>
    Function CompareTo(oSettings As IOptionFinderSettings) As Integer

    ''' <summary>
    ''' Load and Save take both a path and a table name, so one file can hold several named settings
    ''' tables.
    ''' </summary>
    Sub Load(sPath As String, sTableName As String)
    Sub Save(sPath As String, sTableName As String)
#End Region

#Region " Properties "

    Property TargetType() As enuOptionTargetType

    'Target Parameters
    Property PointPrice() As String
    Property PointTime() As String
    Property PointLoss() As String

    ''' <summary>
    ''' Target prices, times and losses are typed String, so anyone reading them as numbers must
    ''' parse them and handle empty or malformed text.
    ''' </summary>
    Property RangePrice1() As String
    Property RangeTime1() As String
    Property RangePrice2() As String
    Property RangeTime2() As String
    Property RangeLoss1() As String
    Property RangeLoss2() As String

    Property DoubleRangePrice1() As String
    Property DoubleRangeTime1() As String
    Property DoubleRangePrice2() As String
    Property DoubleRangeTime2() As String
    Property DoubleRangePrice3() As String
    Property DoubleRangePrice4() As String

    'Filters
    Property ApplyFilters() As Boolean

    'Technical
    Property RunAllPlans() As Boolean
    Property RiskFixedLoss() As Boolean

    'Options
    Property CurveLabelsPercent() As Boolean
    Property CurveLabelsPoints() As Boolean
    Property CurveLabelsTotalGain() As Boolean
    ''' <summary>
    ''' Margin, loss and calculated limits are Double, while price, volume, spread, IV and gain
    ''' bounds are Single. A value moved from a Double property to a Single one can lose precision
    ''' beyond about seven significant digits.
    ''' </summary>
    Property MarginMin() As Double
    Property MarginMax() As Double
    Property PriceMin() As Single
    Property PriceMax() As Single
    Property VolumeMin() As Single
    Property VolumeMax() As Single
    Property BidAskSpreadMin() As Single
    Property BidAskSpreadMax() As Single
    Property BidAskSpreadPercentMin() As Single
    Property BidAskSpreadPercentMax() As Single
    Property IVMin() As Single
    Property IVMax() As Single
    Property GainUnitMin() As Single
    Property GainUnitMax() As Single
    Property GainTotalValueMin() As Single
    Property GainTotalValueMax() As Single

    Property LossAmount() As Double

    Property AdjustedLossAmount1() As Double
    Property AdjustedLossAmount2() As Double
    Property IVMultiplier() As Single


    Property CalcMarginMax As Double
    Property CalcRiskMax As Double
    Property MaxPriceAtExpiration As Single

    Property OptionFinderDirection As enuOptionFinderDirection
    Property OptionLabelJustify As enuOptionLabelJustify

    ReadOnly Property Dirty() As Boolean

#End Region

End Interface
