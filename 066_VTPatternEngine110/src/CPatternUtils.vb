' Shared helpers that map pattern lengths and signal signs onto the engine's term and direction
' enums, and look patterns up by ID either in a settings array or in the global gcolPatterns
' collection. Custom patterns are matched by CustomName and others by UniqueID, except in
' PatternName, which matches UniqueID alone. Option Compare Text makes the StrComp calls that pass
' no explicit mode case-insensitive, so every ID comparison here ignores case.
Option Compare Text
Option Strict On
Option Explicit On

Imports CyvoVio
Imports VelnoMex
Imports ZenveLor

Public Class CPatternUtils
       ''' <summary>
       ''' Puts the length into a short (16 or less), medium (17 to 32) or long (33 or more) bucket,
       ''' then tests whether nTerm, treated as bit flags, includes that bucket; e.g. length 20
       ''' falls in medium, so a term combining short and medium returns True and one holding short
       ''' alone returns False.
       ''' </summary>
       Public Shared Function WithinTerm(ByVal nLength As Integer, _
                                       ByVal nTerm As CPatternPlotManager.enuPatternTerm) As Boolean
           Dim sNativeStack As String = String.Empty

           Try

               If nLength <= 16 Then
                   Return (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) = CPatternPlotManager.enuPatternTerm.enuPatternTermShort

               ElseIf nLength >= 33 Then
                   Return (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) = CPatternPlotManager.enuPatternTerm.enuPatternTermLong

               Else
                   Return (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium

               End If

           Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

               ' After logging, execution leaves the Try without a Return, so the function yields
               ' its default value, False.
               LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, False)

           End Try

       End Function

	''' <summary>
	''' Only enuLong and enuShort map to current-direction values; any other sign yields enuNone.
	''' </summary>
	Friend Shared Function DetermineDirection(ByVal nPatternDirection As ZenveLor.CPatternBase.enuSignalSign) As ZenveLor.enuPatternDirection
           If nPatternDirection = ZenveLor.CPatternBase.enuSignalSign.enuLong Then
               Return ZenveLor.enuPatternDirection.enuLongCurrent

           ElseIf nPatternDirection = ZenveLor.CPatternBase.enuSignalSign.enuShort Then
               Return ZenveLor.enuPatternDirection.enuShortCurrent

           End If

		Return ZenveLor.enuPatternDirection.enuNone

	End Function

	''' <summary>
	''' Linear search that returns the index of the first entry whose ID matches, or -1 when none
	''' matches or the array is empty.
	''' </summary>
	Friend Shared Function PatternIndex(ByVal atPatternInfo() As CPatternSettings, ByVal sPatternID As String) As Integer
           Dim bMatch As Boolean

           For iPatternCount As Integer = 0 To atPatternInfo.Length - 1
               With atPatternInfo(iPatternCount)
                   If .bCustom Then
                       bMatch = (StrComp(.Pattern.CustomName, sPatternID) = 0)
                   Else
                       bMatch = (StrComp(.Pattern.UniqueID, sPatternID) = 0)
                   End If

                   If bMatch Then
                       Return iPatternCount
                   End If
               End With
           Next iPatternCount

           Return -1

	End Function

       ' Given a pattern ID, return it's short name (used in profit process and followup)
       Public Shared Function PatternShortName(ByVal sPatternID As String) As String
           Dim sNativeStack As String = String.Empty

           Try
               Dim sPatternKey As String

               For Each oPattern As ZenveLor.CPatternBase In gcolPatterns.Values
                   ' Custom patterns are keyed by CustomName and others by UniqueID, the same rule
                   ' PatternIndex applies to settings entries.
                   sPatternKey = CStr(IIf(oPattern.Custom, oPattern.CustomName, oPattern.UniqueID))

                   If StrComp(sPatternKey, sPatternID, vbTextCompare) = 0 Then
                       Return CType(oPattern, ZenveLor.CPlottableBase).ShortName
                   End If

               Next oPattern

               Return "Not found"

           Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

               ' After logging, the function ends without a Return and so yields Nothing.
               LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, False)

           End Try
       End Function

       ' Given a pattern ID, return it's long name (used in fastlane)
       Public Shared Function PatternName(ByVal sPatternID As String) As String
           Dim sNativeStack As String = String.Empty

           Try
               ' Unlike PatternShortName, only UniqueID is matched here, so a custom pattern's
               ' CustomName finds nothing.
               For Each oPattern As ZenveLor.CPatternBase In gcolPatterns.Values
                   If StrComp(oPattern.UniqueID, sPatternID, vbTextCompare) = 0 Then
                       Return CType(oPattern, ZenveLor.CPlottableBase).Name
                   End If

               Next oPattern

               Return "Not found"

           Catch oEX As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)

               LogError(oEX, Err.Number, Err.Description, oEX.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, False)

           End Try
       End Function

End Class
