' Holds one pattern's name, fixed at construction, together with the date of its last bar and the
' time it was last analyzed; callers may later update the two dates through the writable
' properties.
Option Strict On
Option Explicit On

Friend Class CPatternStatistic
       Private msPatternName As String
       Private mdLastBarDate As Date
       Private mdLastAnalyzed As Date

	Public Sub New(ByVal sPatternName As String, ByVal dLastBarDate As Date, ByVal dLastAnalyzed As Date)
		msPatternName = sPatternName
		mdLastBarDate = dLastBarDate
		mdLastAnalyzed = dLastAnalyzed
	End Sub

	''' <summary>
	''' Read-only, so the name given to the constructor cannot change; only the two dates are
	''' writable.
	''' </summary>
	Public ReadOnly Property PatternName() As String
		Get
			PatternName = msPatternName
		End Get
	End Property

       Public Property LastBarDate() As Date
           Get
               LastBarDate = mdLastBarDate
           End Get
           Set(ByVal dValue As Date)
               mdLastBarDate = dValue
           End Set
       End Property

       Public Property LastAnalyzed() As Date
		Get
			LastAnalyzed = mdLastAnalyzed
		End Get
		Set(ByVal Value As Date)
			mdLastAnalyzed = Value
		End Set
	End Property
End Class
