Option Strict On
Option Explicit On

Imports CyvoVio
Imports VTStops110
Imports VTReportingEngine110
Imports VTDataStoreAPI110
Imports ZenveLor

''' <summary>
''' Holds one pattern's plot settings. CompareTo orders by every setting in turn, and Clone
''' rebuilds the sub-pattern list.
''' </summary>
Public Class CPatternSettings
	Implements IComparable
	Implements ICloneable

       ' Determines what patterns to plot and how
	Friend sPatternID As String     ' GUID represents the unique count of the pattern ( decoded as plotname_vtplotarea_vtplottype )
       Friend bEnabled As Boolean
       Friend nPatternTerm As CPatternPlotManager.enuPatternTerm
       Friend bDisplayInFL As Boolean

       ' Custom pattern?
       Friend bCPRM3 As Boolean
       Public bCustom As Boolean

       ' Pointer to the pattern
       Friend oPlotInfo As VelnoMex.CPlotTemplate

       ' Pattern-level custom strength
       Friend bCustomStrength As Boolean
	''' <summary>
	''' Indexed by enuPatternPower minus 1. CompareTo reads indexes 0 to 4, so when
	''' bCustomStrength is set this array and afMinProfit need at least five entries.
	''' </summary>
	Friend anMinHits() As Integer       ' Uses ZenveLor.enuPatternPower
       Friend anMinHitsAuto() As Integer   ' For AutoPilot - no defined values at this point.
       Friend afMinProfit() As Single      ' Uses ZenveLor.enuPatternPower
       Friend afMinProfitAuto() As Single  ' For AutoPilot - no defined values at this point.
       Friend colStrength As SortedList

       ' Used by Bank Mode
       Public colSubPatterns As New SortedList(Of String, CSubPatternSettings)(System.StringComparer.CurrentCultureIgnoreCase)

       ''' <summary>
       ''' Compares this object to the match type object by the
       ''' value(s) of it's member variable(s).
       ''' </summary>
       ''' <param name="oObject">The object to compare this object to.</param>
       ''' <returns>0 if equal, non-zero otherwise.</returns>
       ''' <remarks>Implements the IComparable.CompareTo function.</remarks>
       Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
           Dim sNativeStack As String = String.Empty

           Try
               ' Nothing sorts before any settings object.
               If oObject Is Nothing Then
                   Return 1
               End If

               If Not (TypeOf oObject Is CPatternSettings) Then
                   Throw New ArgumentException("Invalid object type (!=TypePatternPlotSettings).", oObject.ToString)
               End If

               Dim oComp As CPatternSettings = CType(oObject, CPatternSettings)

               ' The order of these checks sets the sort order. Moving a check changes how lists
               ' of settings are ordered. False sorts before True.
               Dim iRes As Integer = Me.bEnabled.CompareTo(oComp.bEnabled)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = nPatternTerm.CompareTo(oComp.nPatternTerm)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = Me.bDisplayInFL.CompareTo(oComp.bDisplayInFL)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = Me.oPlotInfo.PlotArea.CompareTo(oComp.oPlotInfo.PlotArea)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = Me.oPlotInfo.Type.CompareTo(oComp.oPlotInfo.Type)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = Me.oPlotInfo.Plottable.CompareTo(oComp.oPlotInfo.Plottable)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = Me.oPlotInfo.ProgID.CompareTo(oComp.oPlotInfo.ProgID)
               If iRes <> 0 Then
                   Return iRes
               End If

               iRes = Me.bCustomStrength.CompareTo(oComp.bCustomStrength)
               If iRes <> 0 Then
                   Return iRes
               End If
               ' Both sides have the same bCustomStrength here, so strengths are compared only
               ' when both use custom strength.
               If Me.bCustomStrength Then
                   Dim nPower As ZenveLor.enuPatternPower
                   ' Powers 1 to 5 map to indexes 0 to 4, so power 3 reads entry 2. The AutoPilot
                   ' arrays and colStrength take no part in the comparison.
                   For nPower = CType(1, ZenveLor.enuPatternPower) To CType(5, ZenveLor.enuPatternPower)
                       iRes = Me.anMinHits(nPower - 1).CompareTo(oComp.anMinHits(nPower - 1))
                       If iRes <> 0 Then
                           Return iRes
                       End If
                       iRes = Me.afMinProfit(nPower - 1).CompareTo(oComp.afMinProfit(nPower - 1))
                       If iRes <> 0 Then
                           Return iRes
                       End If
                   Next nPower
               End If

               With Me.colSubPatterns
                   Dim iCount As Integer = .Count
                   ' The object with fewer sub-patterns sorts first. Only lists of equal size are
                   ' compared entry by entry.
                   iRes = iCount.CompareTo(oComp.colSubPatterns.Count)
                   If iRes <> 0 Then
                       Return iRes
                   End If

                   ' When either list holds a code the other lacks, the smallest such codes decide.
                   iRes = String.CompareOrdinal(FirstMissingCode(Me.colSubPatterns, oComp.colSubPatterns), FirstMissingCode(oComp.colSubPatterns, Me.colSubPatterns))
                   If iRes <> 0 Then
                       Return iRes
                   End If

                   For Each oPattern As CSubPatternSettings In .Values
                       ' The lookup uses the other list's key comparer. Codes absent from the
                       ' other list were handled above.
                       If Not oComp.colSubPatterns.ContainsKey(oPattern.PatternCode) Then
                           Return 1
                       End If
                       iRes = oPattern.CompareTo(oComp.colSubPatterns.Item(oPattern.PatternCode))
                       If iRes <> 0 Then
                           Return iRes
                       End If
                   Next oPattern
               End With

               Return 0

           Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

               ' When the filter accepts the exception it is logged and the function returns 0,
               ' the Integer default.
               LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, False)

           End Try

       End Function

       ' Returns the ordinally smallest key of colFrom that colIn does not contain, or Nothing.
       Private Shared Function FirstMissingCode(ByVal colFrom As SortedList(Of String, CSubPatternSettings), ByVal colIn As SortedList(Of String, CSubPatternSettings)) As String
           Dim sFirst As String = Nothing
           For Each sCode As String In colFrom.Keys
               If Not colIn.ContainsKey(sCode) AndAlso (sFirst Is Nothing OrElse String.CompareOrdinal(sCode, sFirst) < 0) Then
                   sFirst = sCode
               End If
           Next sCode
           Return sFirst
       End Function

       ''' <summary>
       ''' Clones this object the member(s).
       ''' </summary>
       ''' <returns>Returns a cloned clone of this object.</returns>
       ''' <remarks>Implements the ICloneable.Clone function.</remarks>
       Public Function Clone() As Object Implements ICloneable.Clone
           Dim sNativeStack As String = String.Empty

           Try
               ' MemberwiseClone copies fields shallowly. The strength arrays, colStrength and
               ' oPlotInfo stay shared with the original, so changing them through the clone
               ' changes both.
               Dim oClone As CPatternSettings = CType(Me.MemberwiseClone(), CPatternSettings)

               ' Keys ignore case under the current culture. Codes that differ only in case
               ' collapse into one entry, and the last one copied wins.
               oClone.colSubPatterns = New SortedList(Of String, CSubPatternSettings)(System.StringComparer.CurrentCultureIgnoreCase)
               For Each oPattern As CSubPatternSettings In Me.colSubPatterns.Values
                   oClone.colSubPatterns(oPattern.PatternCode) = DirectCast(oPattern.Clone(), CSubPatternSettings)
               Next oPattern

               Return oClone

           Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

               ' When the filter accepts the exception it is logged and Nothing is returned.
               LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, False)

           End Try

       End Function

       ' Plottable may be a pattern instance or an area tool
       Public ReadOnly Property Pattern() As ZenveLor.CPatternBase
           Get
               Dim sNativeStack As String = String.Empty

               ' Stays Nothing when the cast fails and the filter accepts the exception.
               Dim oPattern As ZenveLor.CPatternBase = Nothing

               Try
                   ' Area tools will throw an exception if they get here
                   oPattern = CType(oPlotInfo.Plottable, ZenveLor.CPatternBase)
               Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                   LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, False)
               End Try

               Return oPattern
           End Get
       End Property
   End Class
