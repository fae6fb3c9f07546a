' Win32 structures laid out in declaration order so they can be marshaled to Windows API calls,
' plus helpers on SYSTEMTIME to report its byte size and fill it from a binary stream. Because the
' layout is sequential, reordering, adding or retyping any field changes the offsets the native
' side reads.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The Win32 structures that the Windows API declarations of CUtility pass. SYSTEMTIME is also
''' used by 065's time zone declarations.
''' </summary>
Public Module modWin32Types

    ''' <summary>
    ''' Ansi charset makes sExeFile marshal as single-byte characters, so the native structure
    ''' matches the ANSI form of the process snapshot entry.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure PROCESSENTRY32
        ''' <summary>
        ''' Per the Win32 rule, dwSize must hold the marshaled size of this structure before the
        ''' first snapshot call, or the call fails.
        ''' </summary>
        Dim dwSize As Integer
        Dim cntUsage As Integer
        Dim th32ProcessID As Integer
        ''' <summary>
        ''' As an IntPtr, this field is 4 or 8 bytes depending on the process bitness, which shifts
        ''' every later offset and the total size.
        ''' </summary>
        Dim th32DefaultHeapID As IntPtr
        Dim th32ModuleID As Integer
        Dim cntThreads As Integer
        Dim th32ParentProcessID As Integer
        Dim pcPriClassBase As Integer
        Dim dwFlags As Integer
        ''' <summary>
        ''' ByValTStr with SizeConst 260 inlines a fixed 260-character buffer, and a longer name is
        ''' truncated.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Dim sExeFile As String
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        ''' <summary>
        ''' nLength must be set to the marshaled size of the structure before it is passed.
        ''' </summary>
        Dim nLength As Integer
        Dim lpSecurityDescriptor As IntPtr
        ''' <summary>
        ''' A Boolean in a structure marshals by default as a 4-byte Win32 BOOL.
        ''' </summary>
        Dim bInheritHandle As Boolean
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> _
    Public Structure STARTUPINFO
        ''' <summary>
        ''' cb must be set to the marshaled size of STARTUPINFO before it is passed to process
        ''' creation.
        ''' </summary>
        Dim cb As Integer
        ''' <summary>
        ''' Under CharSet.Ansi these String fields marshal as pointers to ANSI strings, not inline
        ''' buffers.
        ''' </summary>
        Dim lpReserved As String
        Dim lpDesktop As String
        Dim lpTitle As String
        Dim dwX As Integer
        Dim dwY As Integer
        Dim dwXSize As Integer
        Dim dwYSize As Integer
        Dim dwXCountChars As Integer
        Dim dwYCountChars As Integer
        Dim dwFillAttribute As Integer
        Dim dwFlags As Integer
        Dim wShowWindow As Short
        Dim cbReserved2 As Short
        Dim lpReserved2 As IntPtr
        Dim hStdInput As IntPtr
        Dim hStdOutput As IntPtr
        Dim hStdError As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure PROCESS_INFORMATION
        ''' <summary>
        ''' Process creation returns open handles here, and the caller owns them and must close
        ''' both.
        ''' </summary>
        Dim hProcess As IntPtr
        Dim hThread As IntPtr
        Dim dwProcessId As Integer
        Dim dwThreadId As Integer
    End Structure

   ''' <summary>
   ''' Without a StructLayout attribute, a VB structure still defaults to sequential layout, so the
   ''' eight fields occupy 16 contiguous bytes.
   ''' </summary>
   Public Structure SYSTEMTIME
      Dim wYear As Short
      Dim wMonth As Short
      Dim wDayOfWeek As Short
      Dim wDay As Short
      Dim wHour As Short
      Dim wMinute As Short
      Dim wSecond As Short
      Dim wMilliseconds As Short
      ''' <summary>
      ''' Eight Short fields at two bytes each give 16; keep this equal to the bytes FromBinary
      ''' reads.
      ''' </summary>
      Public Shared ReadOnly Property Size() As Integer
         Get
            Dim nSize As Integer
            Dim sNativeCallStack As String = String.Empty
            Try
               Dim dummy As Short
               ' Len of a Short is 2, so the size is 8 × 2 = 16; the dummy variable supplies the
               ' typed expression that Len needs.
               nSize = 8 * Len(dummy)
            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeCallStack)
               modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                                  "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCallStack, False)
            End Try
            ' If the catch ran, nSize was never assigned and 0 is returned.
            Return nSize
         End Get
      End Property
      ''' <summary>
      ''' Reads in declaration order, which is the Win32 SYSTEMTIME layout; fields read before a
      ''' failed read keep their new values.
      ''' </summary>
      Public Sub FromBinary(ByVal oReader As BinaryReader)
         Dim sNativeCallStack As String = String.Empty
         Try
            ' BinaryReader reads each Int16 little-endian and advances 2 bytes, so eight reads
            ' consume exactly Size bytes.
            wYear = oReader.ReadInt16
            wMonth = oReader.ReadInt16
            wDayOfWeek = oReader.ReadInt16
            wDay = oReader.ReadInt16
            wHour = oReader.ReadInt16
            wMinute = oReader.ReadInt16
            wSecond = oReader.ReadInt16
            wMilliseconds = oReader.ReadInt16
         Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeCallStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.NewLine & ControlChars.NewLine & _
                               "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeCallStack, False)
         End Try
      End Sub
   End Structure
End Module
