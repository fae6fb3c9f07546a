Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
''' <summary>
''' One forecast for a symbol and bar. The manager caches it and uses CompareTo to decide whether it
''' can be reused.
''' </summary>
Public Class CTradeScopeResult
	
	
	''' <summary>
	''' Arrays are stored and returned by reference, so changing an element changes the cached
	''' result.
	''' </summary>
	Private mafPriceBoundaries() As Single
	Private mafProbabilities() As Single
	Private mnOutlook As Integer
	Private mnNumSamples As Integer
    Private mfAnchor As Single
    Private mdDate As Date
    ''' <summary>
    ''' Build date of the scope that produced this result. A later build makes the result stale.
    ''' </summary>
    Private mdDateBuilt As Date
    Private msScope As String
    Private mbSymbol As Boolean
    ''' <summary>
    ''' Kept apart from mbSymbol. CompareTo ignores this flag.
    ''' </summary>
    Private mbSymbolRun As Boolean

    ''' <summary>
    ''' Fields are compared in order: scope, symbol flag, build date, date, and the first difference
    ''' decides. For example, with equal scope and flag and an argument build date later than the
    ''' stored one, the result is positive.
    ''' </summary>
    ''' <summary>
    ''' A forecast: the price boundaries and their probabilities, from nNumSamples samples of the
    ''' scope sScope (built dDateBuilt) for the bar of dDate, measured from fAnchor. bSymbol tells a
    ''' symbol's own lookup from the global one; bSymbolRun is kept apart from it.
    ''' </summary>
    Public Sub New(ByVal afPriceBoundaries() As Single, ByVal afProbabilities() As Single, ByVal nOutlook As Integer, ByVal nNumSamples As Integer, ByVal sScope As String, ByVal bSymbol As Boolean, ByVal bSymbolRun As Boolean, ByVal fAnchor As Single, ByVal dDate As Date, ByVal dDateBuilt As Date)
        mafPriceBoundaries = afPriceBoundaries
        mafProbabilities = afProbabilities
        mnOutlook = nOutlook
        mnNumSamples = nNumSamples
        msScope = sScope
        mbSymbol = bSymbol
        mbSymbolRun = bSymbolRun
        mfAnchor = fAnchor
        mdDate = dDate
        mdDateBuilt = dDateBuilt
    End Sub

    Public Function CompareTo(ByVal sScope As String, ByVal bSymbol As Boolean, ByVal dDate As Date, ByVal dDateBuilt As Date) As Integer
'**********************************************************************************
'Description: Compares sScope, bSymbol and dDateBuilt to the object's scope, 
'             symbol flag and build date.  If sScope > msScope, or bSymbol is true
'             and mbSymbol is False, or dDateBuilt > mdDateBuilt, or dDate > mdDate, 
'             returns a positive integer.  If sScope < msScope or bSymbol is False
'             and mbSymbol is True, or dDateBuilt < mdDateBuilt, or dDate < mdDate, 
'             returns a negative integer.  If all are equal, returns 0.
'
'Parameters: sScope - string
'            bSymbol - Boolean - True if symbol run
'            dDate - run date
'            dDateBuilt - trade scope date
'
'Returns:    Positive, Negative, or zero - as described above
'
'Modification history:
'
' Date      By      Reason
'**********************************************************************************
        Dim sError As String = String.Empty

        Try
            Dim lComp As Integer

            ' String.CompareTo returns a positive value when msScope is Nothing, so a result with
            ' no scope never matches.
            lComp = sScope.CompareTo(msScope)

            If lComp <> 0 Then
                CompareTo = lComp
                Exit Function
            End If

            ' False sorts before True. A True argument against a stored False gives a positive
            ' value.
            lComp = bSymbol.CompareTo(mbSymbol)

            If lComp <> 0 Then
                CompareTo = lComp
                Exit Function
            End If

            lComp = dDateBuilt.CompareTo(mdDateBuilt)

            If lComp <> 0 Then
                CompareTo = lComp
                Exit Function
            End If

            ' Time of day counts, so dates must carry the same time to compare equal.
            lComp = dDate.CompareTo(mdDate)

            CompareTo = lComp

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

	Public Property PriceBoundaries() As Single()
		Get
			Dim sError As String = String.Empty

			Try
				PriceBoundaries = mafPriceBoundaries
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Single())
			mafPriceBoundaries = value
		End Set
	End Property
	
	Public Property Probabilities() As Single()
		Get
			Dim sError As String = String.Empty

			Try
				Probabilities = mafProbabilities
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Single())
			mafProbabilities = value
		End Set
	End Property

	Public Property Outlook() As Integer
		Get
			Dim sError As String = String.Empty

			Try
				Outlook = mnOutlook
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Integer)
			mnOutlook = value
		End Set
	End Property
	
	Public Property Anchor() As Single
		Get
			Dim sError As String = String.Empty

			Try
				Anchor = mfAnchor
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Single)
			mfAnchor = value
		End Set
	End Property
	
	Public Property NumSamples() As Integer
		Get
			Dim sError As String = String.Empty

			Try
				NumSamples = mnNumSamples
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Integer)
			mnNumSamples = value
		End Set
	End Property
	
	''' <summary>
	''' This is the flag CompareTo checks against bSymbol.
	''' </summary>
	Public Property Symbol() As Boolean
		Get
			Dim sError As String = String.Empty

			Try
				Symbol = mbSymbol
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbSymbol = value
		End Set
	End Property
	
	Public Property SymbolRun() As Boolean
		Get
			Dim sError As String = String.Empty

			Try
				SymbolRun = mbSymbolRun
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
			End Try
		End Get
		Set(ByVal value As Boolean)
			mbSymbolRun = value
		End Set
	End Property
	

End Class
