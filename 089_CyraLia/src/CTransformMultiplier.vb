' Keeps a named transform together with four Single settings (height, radius, body color, roof
' color) and reports whether any of them has been edited. Initialize stores each value twice, once
' as the live value and once as a baseline. The property setters change only the live copy, and
' Dirty compares the live values against the baseline. Initialize must therefore run before any
' edits, and calling it again makes the given values the new baseline. The getters and ToString
' trap exceptions through FilterNativeException and LogError, and return the type's default value
' when one is caught.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("2CDC7446-33E2-418C-AC54-3A5C1921242E", "4073CDC8-BA31-42DC-822B-F105E4DC373D")> Public Class CTransformMultiplier
	
	''' <summary>
	''' Name of the transform; only Initialize sets it, and both Transform and ToString read it
	''' back.
	''' </summary>
	Dim msTransform As String
	Dim mfHeight As Single
	Dim mfRadius As Single
	Dim mfBodyColor As Single
	Dim mfRoofColor As Single
	
	''' <summary>
	''' Baseline values captured by Initialize; no other member writes them, so they are the
	''' reference that Dirty measures edits against.
	''' </summary>
	Dim mfOrigHeight As Single
	Dim mfOrigRadius As Single
	Dim mfOrigBodyColor As Single
	Dim mfOrigRoofColor As Single
	
	
	Public Sub Initialize(ByVal sTransform As String, ByVal fHeight As Single, ByVal fRadius As Single, ByVal fBodyColor As Single, ByVal fRoofColor As Single)
        Dim sProcName As String = String.Empty
		
		Try
			msTransform = sTransform
			mfHeight = fHeight
			mfRadius = fRadius
			mfBodyColor = fBodyColor
			mfRoofColor = fRoofColor
			
			
			
			' The same arguments are copied a second time so that, right after Initialize, every
			' live value equals its baseline and Dirty reads False.
			mfOrigHeight = fHeight
			mfOrigRadius = fRadius
			mfOrigBodyColor = fBodyColor
			mfOrigRoofColor = fRoofColor
			
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			' sProcName is declared empty and passed to the filter; whatever it then holds is
			' appended after the native-info header in the logged text.
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Sub
	
	Public ReadOnly Property Dirty() As Boolean
		Get
            Dim sProcName As String = String.Empty
			
			Try
				' Exact Single comparison on all four pairs: after Initialize with height 10,
				' setting Height to 12 gives True, and setting it back to 10 gives False again. A
				' NaN baseline compares unequal to itself, so that field alone keeps Dirty True.
				Dirty = (mfHeight <> mfOrigHeight) Or (mfRadius <> mfOrigRadius) Or (mfBodyColor <> mfOrigBodyColor) Or (mfRoofColor <> mfOrigRoofColor)
				
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
			End Try
		End Get
    End Property
	
	Public ReadOnly Property Transform() As String
		Get
            Dim sProcName As String = String.Empty
			
			Try
				Transform = msTransform
				
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
				Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
			End Try
		End Get
    End Property
	
	Public Property Height() As Single
        Get
            Dim sProcName As String = String.Empty

            Try
                Height = mfHeight

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            ' The setter has no handler and no range check; any Single is stored, and the only
            ' effect is on Dirty.
            mfHeight = Value
        End Set
    End Property
	
	Public Property Radius() As Single
        Get
            Dim sProcName As String = String.Empty

            Try
                Radius = mfRadius

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfRadius = Value
        End Set
    End Property
	
	Public Property BodyColor() As Single
        Get
            Dim sProcName As String = String.Empty

            Try
                BodyColor = mfBodyColor

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfBodyColor = Value
        End Set
    End Property
	
	Public Property RoofColor() As Single
        Get
            Dim sProcName As String = String.Empty

            Try
                RoofColor = mfRoofColor

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfRoofColor = Value
        End Set
    End Property
	
	
	
    ''' <summary>
    ''' Returns the same string as Transform, so the object shows as its transform name wherever it
    ''' is turned into text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sProcName As String = String.Empty

        Try
            ToString = msTransform

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
        End Try
    End Function
	
End Class
