' Models one filter rule for symbol lists: its display text, the filter expression built from it,
' optional lower and upper bounds on a named field, and the timeframe, trading session and
' permission flags that go with it. Constructors pick the rule type, and the range constructors go
' through SetRange, which stores the bounds and builds both the filter and the display text in one
' step. Reading SQLText returns the stored filter, except for percentage range rules, whose filter
' is rebuilt on each read from goSymbolListManager's data points. CopyTo copies one rule into
' another, and Script writes the rule as a single CriteriaRule XML element. Each property getter
' and CopyTo wrap their work in a native-exception filter that logs what it catches.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.enuTradingSession
Imports VelnoMex
Imports VelnoMex.modDBUtils
Imports VelnoMex.Constants
Imports VelnoMex.modUtility
Imports QuariVex.Constants
Imports VelnoMex.Constants.enuODBCFields

''' <summary>
''' Exposed to COM under these fixed class, interface and event GUIDs, so changing any of them gives
''' the COM class a new identity.
''' </summary>
<ComClass("F27C0717-6E13-4271-B14B-8905CE2EE38B", "982B9A89-4D51-47E1-995A-5D3392CA4BD6", "10D5E8F9-D4A7-4CAC-8E4A-047CE1C95D89")> _
Public Class CCriteriaRule

#Region " Private Property Variables "
	Private msName As String
	Private msRuleText As String
	''' <summary>
	''' Filter expression; for percentage range rules the SQLText getter builds a fresh one instead
	''' of returning this field.
	''' </summary>
	Private msSQLText As String
	''' <summary>
	''' Field key that the field and range constructors wrap in square brackets when they build
	''' filters.
	''' </summary>
	Private msFieldShortName As String
	Private msFieldDisplayName As String
	Private msDescription As String
   Private msSymbol As String
	Private moTimeframe As CPeriod
	Private mbUseCurrentSessionOnly As Boolean
	Private mnTradingSession As enuTradingSession
	''' <summary>
	''' Range bounds; a one-sided range stores 0 in the bound it does not use. The setters change
	''' only these fields, not the stored texts.
	''' </summary>
	Private mdecUpperValue As Decimal
	Private mdecLowerValue As Decimal
	Private mnSymbolCount As Integer
	Private mnCriteriaType As enuCriteriaRuleType
	''' <summary>
	''' Second rule type held beside the main one; CopyTo carries it over, but Script does not write
	''' it.
	''' </summary>
	Private mnCriteriaTypeTemp As enuCriteriaRuleType
	Private mbIsDeletable As Boolean
	Private mbIsEditable As Boolean
	Private mbIsViewable As Boolean
	Private mbIsClonable As Boolean
	''' <summary>
	''' The range constructors set this before SetRange runs, because SetRange reads it to decide on
	''' the % suffix.
	''' </summary>
	Private mbIsUsingPercentage As Boolean
#End Region

#Region " Constructors "
	''' <summary>
	''' A formula rule: its text is also its filter. The caller sets the rule type.
	''' </summary>
	Public Sub New(ByVal sRuleText As String)
		' For example, New("Close > Open") gives RuleText and SQLText both "Close > Open", and
		' IsBlankRule stays True until CriteriaRuleType is set.
		Me.New(sRuleText, sRuleText, enuCriteriaRuleType.enuBlank)
	End Sub

	''' <summary>
	''' Every other constructor chains here, so each rule starts with a daily period of compression
	''' 1, the regular session and all four permission flags on. Name, symbol, description and field
	''' names are not set here.
	''' </summary>
	Public Sub New(ByVal sRuleText As String, ByVal sSQLText As String, ByVal nType As enuCriteriaRuleType)
		msRuleText = sRuleText
		msSQLText = sSQLText
		mnCriteriaType = nType
		moTimeframe = New CPeriod(enuPeriodicity.enuPeriodDaily, 1)
		mnTradingSession = enuTradingSession.enuRTH
		mbIsEditable = True
		mbIsViewable = True
		mbIsDeletable = True
		mbIsClonable = True
	End Sub

	''' <summary>
	''' A fundamental field rule (a list's sort by a field): the field itself, no bounds.
	''' </summary>
	Public Sub New(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String)
		' The display name becomes the rule text and the bracketed short name the filter: "PE" and
		' "P/E" give filter "[PE]" and text "P/E". Both names are stored after the chained call,
		' before any range constructor reaches SetRange.
		Me.New(sFieldDisplayName, "[" & sFieldShortName & "]", enuCriteriaRuleType.enuFundamentalField)
		msFieldShortName = sFieldShortName
		msFieldDisplayName = sFieldDisplayName
	End Sub

	''' <summary>
	''' A range rule with one bound: the upper one when bUpper, else the lower one.
	''' </summary>
	Public Sub New(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decValue As Decimal, ByVal bUpper As Boolean, Optional ByVal bUsePercent As Boolean = False)
		' Chaining to the field constructor stores both names before SetRange formats them with
		' those names.
		Me.New(sFieldShortName, sFieldDisplayName)
		mbIsUsingPercentage = bUsePercent
		If bUpper Then
			' The unused bound is stored as 0: bUpper True with 50 gives lower 0 and upper 50, and
			' a filter on "<= 50" only.
			SetRange(enuCriteriaRuleType.enuFundamentalRangeUpperOnly, 0, decValue)
		Else
			SetRange(enuCriteriaRuleType.enuFundamentalRangeLowerOnly, decValue, 0)
		End If
	End Sub

	''' <summary>
	''' Takes the upper bound before the lower one, while SetRange takes the lower one first, so the
	''' two swap at the call below. A Boolean fourth argument selects the one-bound overload
	''' instead.
	''' </summary>
	Public Sub New(ByVal sFieldShortName As String, ByVal sFieldDisplayName As String, ByVal decUpperValue As Decimal, ByVal decLowerValue As Decimal, Optional ByVal bUsePercent As Boolean = False)
		Me.New(sFieldShortName, sFieldDisplayName)
		mbIsUsingPercentage = bUsePercent
		SetRange(enuCriteriaRuleType.enuFundamentalRangeBoth, decLowerValue, decUpperValue)
	End Sub

	''' <summary>
	''' The bounds, the filter and the text of a range rule, as the list manager's UpdateRule_Range
	''' writes them.
	''' </summary>
	Private Sub SetRange(ByVal nType As enuCriteriaRuleType, ByVal decLower As Decimal, ByVal decUpper As Decimal)
		' The % sign goes only into the display text; the filter always gets the raw bounds.
		Dim sPercent As String = TIIf(mbIsUsingPercentage, "%", "")

		mnCriteriaType = nType
		mdecLowerValue = decLower
		mdecUpperValue = decUpper
		' With field "PE", display "P/E", lower 5, upper 20 and percent on, the both-bounds case
		' gives the filter "[PE] >= 5 AND [PE] <= 20 AND [PE] IS NOT NULL" (bounds as NumericToUS
		' writes them) and the text "P/E 5% To 20%". Every filter adds IS NOT NULL, so rows
		' without the field drop out. The text formats decimals through String.Format's current
		' culture, while the filter uses NumericToUS.
		Select Case nType
			Case enuCriteriaRuleType.enuFundamentalRangeBoth
				msSQLText = String.Format("[{0}] >= {1} AND [{0}] <= {2} AND [{0}] IS NOT NULL", msFieldShortName, NumericToUS(decLower), NumericToUS(decUpper))
				msRuleText = String.Format("{0} {1}{3} To {2}{3}", msFieldDisplayName, decLower, decUpper, sPercent)
			Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly
				msSQLText = String.Format("[{0}] >= {1} AND [{0}] IS NOT NULL", msFieldShortName, NumericToUS(decLower))
				msRuleText = String.Format("{0} >= {1}{2}", msFieldDisplayName, decLower, sPercent)
			Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly
				msSQLText = String.Format("[{0}] <= {1} AND [{0}] IS NOT NULL", msFieldShortName, NumericToUS(decUpper))
				msRuleText = String.Format("{0} <= {1}{2}", msFieldDisplayName, decUpper, sPercent)
		End Select
	End Sub
#End Region

	Public Property Name() As String
		Get
			Dim sNativeStack As String = String.Empty
			' The When clause passes the current exception pointers to FilterNativeException,
			' which fills sNativeStack. Only when it returns True is the exception caught and
			' logged with that stack, and the getter then returns Nothing. Each getter below uses
			' the same guard and returns its type's default after a logged exception.
			Try
				Name = msName
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			msName = value
		End Set
	End Property

	Public ReadOnly Property IsNamed() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' True only for a name with at least one character; it reads through Name and so
				' shares that getter's guard.
				IsNamed = (Name.Length > 0)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	'the back end rule db text
	Public Property RuleText() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				RuleText = msRuleText
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			' Replaces only the display text. The filter and bounds keep their values, so a
			' formula rule needs both RuleText and SQLText set to change what it selects.
			msRuleText = value
		End Set
	End Property

	'the SQL Version of the Criteria rule
	'used to generate result sets using SQL (for formulas)
	'also used in rule add/edit
	Public Property SQLText() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Every read recomputes the filter for range-based percentage rules, so a value
				' stored through the setter is ignored in that case. Other types use the stored
				' text.
				If IsFundamentalRule AndAlso IsUsingPercentage Then
					' The result is whatever goSymbolListManager yields at the time of the read,
					' so two reads need not agree.
					SQLText = CreateDynamicSQLText()
				Else
					'otherwise, just use the stored text
					'the only things that need dynamic SQL are
					'range-based fundamental rules
					'that aren't using explicit values
					SQLText = msSQLText
				End If
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			msSQLText = value
		End Set
	End Property

	'display text for SQL Preview
	Public ReadOnly Property RuleDisplayText() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Replaces each CR-LF pair with one space, so "A > 1" & vbCrLf & "AND B" becomes
				' "A > 1 AND B"; a lone CR or LF stays as it is.
				RuleDisplayText = msRuleText.Replace(vbCrLf, " ")
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public Property Symbol() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Symbol = msSymbol
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			msSymbol = value
		End Set
	End Property

	Public Property Timeframe() As CPeriod
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Timeframe = moTimeframe
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As CPeriod)
			moTimeframe = value
		End Set
	End Property

	Public Property UseCurrentSessionOnly() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				UseCurrentSessionOnly = mbUseCurrentSessionOnly
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbUseCurrentSessionOnly = value
		End Set
	End Property

	Public Property TradingSession() As enuTradingSession
		Get
			Dim sNativeStack As String = String.Empty
			Try
				TradingSession = mnTradingSession
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As enuTradingSession)
			mnTradingSession = value
		End Set
	End Property

	Public ReadOnly Property TradingSessionDisplay() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Pre- and post-market get their own labels. Any other session, RTH included,
				' shows CurrentOnly or Regular according to the current-session flag, so that flag
				' never shows for pre- or post-market.
				Select Case mnTradingSession
					Case enuTradingSession.enuPreMarket
						TradingSessionDisplay = "PreMarket"
					Case enuTradingSession.enuPostMarket
						TradingSessionDisplay = "PostMarket"
					Case Else
						If mbUseCurrentSessionOnly Then
							TradingSessionDisplay = "CurrentOnly"
						Else
							TradingSessionDisplay = "Regular"
						End If
				End Select
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property SymbolDisplay() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' An empty symbol shows as "Current". IIf evaluates both branches and returns
				' Object, which Option Strict Off converts back to String.
				SymbolDisplay = IIf(msSymbol.Length > 0, msSymbol, "Current")
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public Property SymbolCount() As Integer
		Get
			Dim sNativeStack As String = String.Empty
			Try
				SymbolCount = mnSymbolCount
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Integer)
			mnSymbolCount = value
		End Set
	End Property

	Public ReadOnly Property SymbolCountText() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				SymbolCountText = Convert.ToString(mnSymbolCount)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public Property CriteriaRuleType() As enuCriteriaRuleType
		Get
			Dim sNativeStack As String = String.Empty
			Try
				CriteriaRuleType = mnCriteriaType
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As enuCriteriaRuleType)
			mnCriteriaType = value
		End Set
	End Property

	Public Property CriteriaRuleTypeTemp() As enuCriteriaRuleType
		Get
			Dim sNativeStack As String = String.Empty
			Try
				CriteriaRuleTypeTemp = mnCriteriaTypeTemp
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As enuCriteriaRuleType)
			mnCriteriaTypeTemp = value
		End Set
	End Property

	Public Property IsUsingPercentage() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				IsUsingPercentage = mbIsUsingPercentage
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			' Changing the flag later does not rewrite msRuleText, so its % suffix keeps the state
			' SetRange saw, while SQLText reads the flag on every call.
			mbIsUsingPercentage = value
		End Set
	End Property

	Public ReadOnly Property IsTechnicalRule() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Only the technical formula type counts here.
				IsTechnicalRule = CriteriaRuleType = enuCriteriaRuleType.enuTechnicalFormula
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property IsFundamentalRule() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Only the three range types count: the field-only and fundamental formula types
				' return False, so SQLText never takes the dynamic path for them.
				IsFundamentalRule = (CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeBoth _
					  OrElse CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeUpperOnly _
					  OrElse CriteriaRuleType = enuCriteriaRuleType.enuFundamentalRangeLowerOnly)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public ReadOnly Property IsBlankRule() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				IsBlankRule = (CriteriaRuleType = enuCriteriaRuleType.enuBlank)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

	Public Property FieldShortName() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				FieldShortName = msFieldShortName
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			msFieldShortName = value
		End Set
	End Property

	Public Property FieldDisplayName() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				FieldDisplayName = msFieldDisplayName
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			msFieldDisplayName = value
		End Set
	End Property

	Public Property Description() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				Description = msDescription
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As String)
			msDescription = value
		End Set
	End Property

	Public Property UpperValue() As Decimal
		Get
			Dim sNativeStack As String = String.Empty
			Try
				UpperValue = mdecUpperValue
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Decimal)
			' A new bound reaches Script and the percentage filter at once, but the stored filter
			' and rule text keep the old value until they are rebuilt.
			mdecUpperValue = value
		End Set
	End Property

	Public Property LowerValue() As Decimal
		Get
			Dim sNativeStack As String = String.Empty
			Try
				LowerValue = mdecLowerValue
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Decimal)
			mdecLowerValue = value
		End Set
	End Property

	Public Property IsEditable() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' All four permission flags start True in the main constructor; this class only
				' stores them and copies them in CopyTo.
				IsEditable = mbIsEditable
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbIsEditable = value
		End Set
	End Property

	Public Property IsViewable() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				IsViewable = mbIsViewable
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbIsViewable = value
		End Set
	End Property

	Public Property IsDeletable() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				IsDeletable = mbIsDeletable
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbIsDeletable = value
		End Set
	End Property

	Public Property IsClonable() As Boolean
		Get
			Dim sNativeStack As String = String.Empty
			Try
				IsClonable = mbIsClonable
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbIsClonable = value
		End Set
	End Property

	''' <summary>
	''' Copies every stored setting of this rule into oCriteriaRule, and the name only when
	''' bIncludeName is True; otherwise the target keeps its own name.
	''' </summary>
	Public Sub CopyTo(ByVal oCriteriaRule As CCriteriaRule, ByVal bIncludeName As Boolean)
		Dim sNativeStack As String = String.Empty
		Try
			With oCriteriaRule
				If bIncludeName Then
					.Name = Me.Name
				End If
				' Writes the target's private field directly, which is allowed between instances
				' of the same class.
				.msRuleText = Me.RuleText
				' Reads through the getter, so a percentage range rule hands over its freshly
				' computed filter rather than its stored one. The target rebuilds the filter on
				' its own reads once the type and percentage flag below are copied.
				.SQLText = Me.SQLText
				.SymbolCount = Me.SymbolCount
				.UpperValue = Me.UpperValue
				.LowerValue = Me.LowerValue
				.CriteriaRuleType = Me.CriteriaRuleType
				.CriteriaRuleTypeTemp = Me.CriteriaRuleTypeTemp
				.Description = Me.Description
				.FieldDisplayName = Me.FieldDisplayName
				.FieldShortName = Me.FieldShortName
				.IsClonable = Me.IsClonable
				.IsDeletable = Me.IsDeletable
				.IsEditable = Me.IsEditable
				.IsViewable = Me.IsViewable
				.IsUsingPercentage = Me.IsUsingPercentage
				.Symbol = Me.Symbol
				' A new CPeriod built from periodicity and compression, so the two rules do not
				' share one period object.
				.Timeframe = New CPeriod(Me.Timeframe.Periodicity, Me.Timeframe.Compression)
				.TradingSession = Me.TradingSession
				.UseCurrentSessionOnly = Me.UseCurrentSessionOnly
			End With
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			' If an exception is caught midway, fields already assigned stay in the target and the
			' rest keep their earlier values.
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub

	'not thread safe
	Private Function CreateDynamicSQLText() As String
		' Builds the filter for a percentage range rule from the field's data points in the shared
		' goSymbolListManager. GetDataPointValue maps each stored bound through those points, and
		' the result goes into the same clause forms SetRange uses. SQLText calls this only when
		' IsFundamentalRule is True, so one of the three cases below always matches.
		Dim dblDataPoints() As Double = Nothing
		Dim decUpper As Double
		Dim decLower As Double
		Dim strDynamicSQLText As String = ""
		Dim oSymbolList As CSymbolListManager = goSymbolListManager

		' When the data points cannot be fetched, the filter is the text "False" rather than an
		' empty string.
		If Not oSymbolList.GetFieldDataPoints(dblDataPoints, FieldShortName) Then
			Return "False"
		End If

		Select Case CriteriaRuleType
			Case enuCriteriaRuleType.enuFundamentalRangeBoth
				decUpper = oSymbolList.GetDataPointValue(dblDataPoints, UpperValue)
				decLower = oSymbolList.GetDataPointValue(dblDataPoints, LowerValue)
				strDynamicSQLText = String.Format("[{0}] >= {1} AND [{0}] <= {2} AND [{0}] IS NOT NULL", FieldShortName, NumericToUS(decLower), NumericToUS(decUpper))
			Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly
				decUpper = oSymbolList.GetDataPointValue(dblDataPoints, UpperValue)
				strDynamicSQLText = String.Format("[{0}] <= {1} AND [{0}] IS NOT NULL", FieldShortName, NumericToUS(decUpper))

			Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly
				decLower = oSymbolList.GetDataPointValue(dblDataPoints, LowerValue)
				strDynamicSQLText = String.Format("[{0}] >= {1} AND [{0}] IS NOT NULL", FieldShortName, NumericToUS(decLower))
		End Select
		' Clears only the local reference; goSymbolListManager still holds the manager.
		oSymbolList = Nothing

		Return strDynamicSQLText

	End Function

	Public ReadOnly Property Script() As String
		Get
			Dim sNativeStack As String = String.Empty
			Try
				' Builds the XML in memory as a single CriteriaRule element with common
				' attributes, then type-specific attributes and text. WriteStartDocument is never
				' called, so the output carries no XML declaration. The filter text is never
				' written.
				Dim objMemoryStream As New IO.MemoryStream()
				Dim strXML As String
				Dim objStreamReader As IO.StreamReader
				Dim xmlTextWriter As New Xml.XmlTextWriter(objMemoryStream, System.Text.Encoding.UTF8)

				With xmlTextWriter
					.WriteStartElement("CriteriaRule")
					.WriteAttributeString("name", Name)
					' The type is written as its number, as are periodicity and compression;
					' currentSessionOnly is 1 or 0, and tradingSession is the enum's integer.
					.WriteAttributeString("type", NumericToUS(mnCriteriaType))
					.WriteAttributeString("count", NumericToUS(mnSymbolCount))
					.WriteAttributeString("desc", Description)
					.WriteAttributeString("symbol", Symbol)
					.WriteAttributeString("periodicity", NumericToUS(Timeframe.Periodicity))
					.WriteAttributeString("compression", NumericToUS(Timeframe.Compression))
					.WriteAttributeString("currentSessionOnly", TIIf(mbUseCurrentSessionOnly, 1, 0).ToString)
					.WriteAttributeString("tradingSession", CInt(mnTradingSession).ToString)

					Select Case CriteriaRuleType

						' Formula rules keep their text as the element's content and write no
						' field attributes.
						Case enuCriteriaRuleType.enuFundamentalFormula

							.WriteString(msRuleText)

						Case enuCriteriaRuleType.enuTechnicalFormula

							.WriteString(msRuleText)

						Case enuCriteriaRuleType.enuFundamentalField

							' A field-only rule writes just the two field names, with no bounds
							' and no content.
							.WriteAttributeString("field", FieldShortName)
							.WriteAttributeString("fieldDisplay", FieldDisplayName)

						Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly,
							enuCriteriaRuleType.enuFundamentalRangeLowerOnly,
							enuCriteriaRuleType.enuFundamentalRangeBoth

							' Attributes must come before WriteString, so the percent flag and
							' bounds precede the rule text. Only the bounds the type uses are
							' written; an upper-only rule has no lowerValue attribute.
							.WriteAttributeString("field", FieldShortName)
							.WriteAttributeString("fieldDisplay", FieldDisplayName)
							.WriteAttributeString("usePercent", TIIf(IsUsingPercentage, "1", "0"))

							Select Case CriteriaRuleType

								Case enuCriteriaRuleType.enuFundamentalRangeBoth

									.WriteAttributeString("upperValue", NumericToUS(UpperValue))
									.WriteAttributeString("lowerValue", NumericToUS(LowerValue))

								Case enuCriteriaRuleType.enuFundamentalRangeUpperOnly

									.WriteAttributeString("upperValue", NumericToUS(UpperValue))

								Case enuCriteriaRuleType.enuFundamentalRangeLowerOnly

									.WriteAttributeString("lowerValue", NumericToUS(LowerValue))

							End Select
							.WriteString(msRuleText)

						' A blank rule ends up with only the common attributes.
						Case enuCriteriaRuleType.enuBlank

					End Select

					.WriteEndElement()
				End With

				' Flush pushes buffered output into the memory stream, and the seek rewinds it
				' from the end of the writes before reading. The writer is closed last because
				' closing it also closes the stream.
				xmlTextWriter.Flush()
				objStreamReader = New IO.StreamReader(objMemoryStream)
				objMemoryStream.Seek(0, IO.SeekOrigin.Begin)
				strXML = objStreamReader.ReadToEnd()
				xmlTextWriter.Close()

				Script = strXML
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
			End Try
		End Get
	End Property

End Class
