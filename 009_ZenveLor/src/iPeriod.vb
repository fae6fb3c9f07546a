Imports System.Runtime.InteropServices

''' <summary>
''' Only the description strings and NumBarsToLoad are writable through this interface.
''' Periodicity, compression, their base pair and the flags below are read-only, so a period's
''' identity cannot be changed through it.
''' </summary>
<Guid("6040E385-C631-49F2-B2F6-5FF99EC3B54F")> Public Interface IPeriod

    ''' <summary>
    ''' The periodicity of the period.
    ''' </summary>
    ReadOnly Property Periodicity() As enuPeriodicity

    ''' <summary>
    ''' The compression of the period, for intraday periodicities.
    ''' </summary>
    ReadOnly Property Compression() As Short

    ''' <summary>
    ''' The base periodicity of the period.
    ''' </summary>
    ReadOnly Property BasePeriodicity() As enuPeriodicity

    ''' <summary>
    ''' The base compression of the period.
    ''' </summary>
    ReadOnly Property BaseCompression() As Short

    ReadOnly Property Parameters() As String
    ''' <summary>
    ''' Compression is documented as meaningful for intraday periodicities, so check this flag
    ''' before relying on Compression or BaseCompression.
    ''' </summary>
    ReadOnly Property Intraday() As Boolean
    ''' <summary>
    ''' This is a separate flag from Intraday; neither is derived from the other anywhere in
    ''' this contract.
    ''' </summary>
    ReadOnly Property TimeBased() As Boolean

    ''' <summary>
    ''' Indicates whether the period is a calculated period.
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property Calculated() As Boolean

    ''' <summary>
    ''' Gets and sets the description of the period.
    ''' </summary>
    ''' <value>The description of the period.</value>
    ''' <remarks></remarks>
    Property Description() As String

    ''' <summary>
    ''' Gets and sets the description of the period (a variable that can be localized).
    ''' </summary>
    ''' <value>The description of the period.</value>
    ''' <remarks></remarks>
    Property DescriptionTL() As String

    ''' <summary>
    ''' Gets and sets the short description of the period.
    ''' </summary>
    ''' <value>The short description of the period.</value>
    ''' <remarks>For example if the description is "Daily", the short description is "D".</remarks>
    Property ShortDescription() As String

    ''' <summary>
    ''' Gets and sets the short description of the period (a variable that can be localized).
    ''' </summary>
    ''' <value>The short description of the period.</value>
    ''' <remarks>For example if the description is "Daily", the short description is "D".</remarks>
    Property ShortDescriptionTL() As String

    ''' <summary>
    ''' Gets and sets an alternate (rarely needed short description) of the period.
    ''' </summary>
    ''' <value>The short description of the period.</value>
    ''' <remarks></remarks>
    Property XShortDescription() As String


    ''' <summary>
    ''' Gets and sets an alternate (rarely needed short description) of the period (a variable that can be localized).
    ''' </summary>
    ''' <value>The short description of the period.</value>
    ''' <remarks></remarks>
    Property XShortDescriptionTL() As String

    ''' <summary>
    ''' Gets and sets the default number of bars to load.
    ''' </summary>
    ''' <value>The number of bars the data subscriber component should default to loading.</value>
    ''' <remarks></remarks>
    Property NumBarsToLoad() As Integer

End Interface
