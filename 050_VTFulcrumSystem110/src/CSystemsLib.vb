Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Registers this library with the platform under the fixed ID and display name returned below.
''' </summary>
Public Class CSystemsLib
	Inherits CLibraryBase
	
	''' <summary>
	''' LibraryID returns this constant, so the uniqueness and 201 - 300 range rules stated above
	''' LibraryID apply to this value.
	''' </summary>
	Public Const gnLibraryID As Int32 = 224
	
	'----------------------------------------------------------
	Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
		' Declared outside Try because a variable declared inside Try is out of scope in the Catch
		' filter and block, which both use it.
		Dim sNativeExceptionInfo As String = String.Empty
		Try
			modOTError.InitError(sPath, sLogFile)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo) 'catch ALL exceptions (but gracefully handle/write to log file only NON-NATIVE exceptions!)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
	End Sub
	'----------------------------------------------------------
	
	'----------------------------------------------------------
	' remark: this id is used to uniquely identify this
	' library containing a set of systems.
	' It must be unique amongest all other libraries
	' and it must be unchangeable after this library
	' was included into a compiled version of OptionTool
	' id number should NOT be modified after market release
	' and should remain in range of: 201 - 300
	'----------------------------------------------------------
    Public Overrides ReadOnly Property LibraryID() As Int32
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                ' If the handler runs instead, the getter returns the Int32 default 0, which lies
                ' outside the 201 - 300 range.
                LibraryID = gnLibraryID

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo) 'catch ALL exceptions (but gracefully handle/write to log file only NON-NATIVE exceptions!)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)

            End Try
        End Get
    End Property
    '----------------------------------------------------------


    '----------------------------------------------------------
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeExceptionInfo As String = String.Empty
            Try
                ' If the handler runs instead, the getter returns Nothing rather than a name.
                Name = "Fulcrum System"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo) 'catch ALL exceptions (but gracefully handle/write to log file only NON-NATIVE exceptions!)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
            End Try
        End Get
    End Property
    '----------------------------------------------------------

End Class
