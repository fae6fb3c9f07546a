' Represents one market symbol, identified by symbol text, country, exchange and symbol type,
' together with the distinct group names it has been added to. Initialize sets the identity and
' builds a semicolon-joined Key from it; both constructors and any later re-initialization go
' through that path. Groups are held in a string collection that is created on the first AddGroup
' and read back through GetGroups or NumGroups. Each member wraps its body in a filtered Catch
' that logs the managed and native stacks; a function that catches an error returns its type's
' default value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass(CNSSymbol.ClassId, CNSSymbol.InterfaceId, CNSSymbol.EventsId)> _
Public Class CNSSymbol
	
#Region "COM GUIDs"
	''--- COM registration data (must match values in original interface) ---
	Public Const ClassId As String = "F4C5F599-4445-42DC-8670-79C9485E6CC7"
	Public Const InterfaceId As String = "706189D5-4BA4-4950-9852-E0F774FBC8E3"
	Public Const EventsId As String = "FEFB6522-F062-460C-92B1-61640B3CE68D"
#End Region

	''' <summary>
	''' Identity fields are set only by Initialize, so the parameterless constructor leaves them and
	''' Key as Nothing.
	''' </summary>
	Private msSymbol As String
	Private msCountry As String
	Private msExchange As String
	Private mnSymbolType As enuSymbolType
	Private msKey As String
	Private mcolGroups As System.Collections.Specialized.StringCollection

	Public Sub New()
	End Sub

	''' <summary>
	''' Builds a ready instance in one step by delegating to Initialize.
	''' </summary>
	Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
		Initialize(sSymbol, sCountry, sExchange, nSymbolType)
	End Sub
	
	''' <summary>
	''' Calling this on an existing instance also discards its groups, because the collection is
	''' reset to Nothing.
	''' </summary>
	Public Sub Initialize(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
		
		Dim sNatCallStk As String = String.Empty
		
		Try
			
			msSymbol = sSymbol
			msCountry = sCountry
			msExchange = sExchange
			mnSymbolType = nSymbolType
			' Concatenating the enum with & writes its numeric value, so a symbol "ABC" in country
			' "US" on exchange "X" yields "ABC;US;X;" followed by that number. A semicolon inside
			' any part would make two different symbols share a key.
			msKey = msSymbol & ";" & msCountry & ";" & msExchange & ";" & mnSymbolType
			mcolGroups = Nothing
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)
			
		End Try
	End Sub

	''' <summary>
	''' Adds a group name once. A repeated name is ignored, and the comparison is case-sensitive, so
	''' "Tech" and "tech" are kept as two entries.
	''' </summary>
	Public Sub AddGroup(ByVal sGroup As String)
		Dim sNatCallStk As String = String.Empty
		
		Try
			
			If mcolGroups Is Nothing Then
				
				mcolGroups = New System.Collections.Specialized.StringCollection
				
			End If
			
			If mcolGroups.Contains(sGroup) = False Then
				
				mcolGroups.Add(sGroup)
				
			End If
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

		End Try
	End Sub
	
	''' <summary>
	''' Returns the group count and fills asGroups with the names in insertion order. When there are
	''' no groups it returns 0 and leaves the caller's array as it was, so the caller should check
	''' the return value before reading the array.
	''' </summary>
	Public Function GetGroups(ByRef asGroups As String()) As Integer
		Dim sNatCallStk As String = String.Empty
		
		Try
			
			If mcolGroups Is Nothing Then
				
				Return 0
				
			ElseIf mcolGroups.Count = 0 Then
				
				Return 0
				
			End If
			
			' Sizes the array to the exact count so CopyTo fills it from index 0 with no spare
			' slots.
			ReDim asGroups(mcolGroups.Count - 1)
			Call mcolGroups.CopyTo(asGroups, 0)
			
			Return mcolGroups.Count
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

		End Try
	End Function
	
	''' <summary>
	''' Classifies a bare symbol string: a leading "$" or "." marks an index, and anything else gets
	''' the default type held by CCustomGroupManager. For example, ".ABC" gives the index type.
	''' </summary>
	Public Shared Function TypeFromSymbol(ByVal sSymbol As String) As enuSymbolType
		Dim sNatCallStk As String = String.Empty
		
		Try
			
			If sSymbol.StartsWith("$") Then
				
				Return enuSymbolType.enuSymbolTypeIndex
				
			ElseIf sSymbol.StartsWith(".") Then
				
				Return enuSymbolType.enuSymbolTypeIndex
				
			Else
				
				Return CCustomGroupManager.mnDefSymbolType
				
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

		End Try
	End Function

	''' <summary>
	''' Looks up the display name for the given country and symbol. It does not use this instance's
	''' own fields, and it returns Nothing when GetSymbolInfo reports no match.
	''' </summary>
	Public Function GetSymbolName(ByVal sCountry As String, ByVal sSymbol As String) As String
		Dim sNatCallStk As String = String.Empty
		
		Try
			
			Dim oInfo As TypeHistoryInfo
			
			If GetSymbolInfo(sCountry, sSymbol, oInfo) = True Then
				
				Return oInfo.tSymbol.sName
				
			Else
				
				Return Nothing
				
			End If
			
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

		End Try
	End Function

	Public ReadOnly Property Symbol() As String
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return msSymbol
				
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property

	Public ReadOnly Property Country() As String
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return msCountry
				
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property

	Public ReadOnly Property Exchange() As String
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return msExchange
				
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property

	Public ReadOnly Property SymbolType() As enuSymbolType
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return mnSymbolType
				
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property

	Public ReadOnly Property Key() As String
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				Return msKey
				
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property

	''' <summary>
	''' Reports 0 both before any group is added and when the collection exists but is empty.
	''' </summary>
	Public ReadOnly Property NumGroups() As Integer
		Get
			
			Dim sNatCallStk As String = String.Empty
			
			Try
				
				If mcolGroups Is Nothing Then
					
					Return 0
					
				Else
					
					Return mcolGroups.Count
					
				End If
			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNatCallStk)

				LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNatCallStk, False)

			End Try
		End Get
	End Property
End Class
