Imports System.Windows.Forms
Imports System
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Collections.Generic

''' <summary>
''' Client error state is keyed by the full name of the assembly that calls a public member. Those
''' members must therefore be called directly from client code, and ErrorData refuses calls routed
''' through this module.
''' </summary>
<System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
<System.Security.SecuritySafeCritical()> Public Module modOTError

#Region " Native Exception Handling "
    'NOTE: Your EXE's project properties must have the "Unmanaged code" specified in this dialog
    'structured exceptions will not be caught without the correct project setting
    '
    '============================================================================================
    'The following methods have to be compiled in C++ and this seperate DLL exported from the module
    'VTExceptionHandler has an array like data structure that stores the VA and the description of 
    '"throw" locations. 2 asumptions are made.: 
    '1) structured exceptions are located within the code mapped by the main
    'executable. 
    '2) the main executable has the same pathname for tables built during both compile and run time
    '********************************************************************************************

    'This source file contains a function to filter and log NativeExceptions,
    'it handles data stores for the description string that describes type of error 
    'encountered and the call stack.
    '
    '==========================================================================================
    'Native Code Handling functions and frmMsgBox have been added to support Structured exception
    'handling. The native code handler assists in handling NativeExceptions such as segmentation 
    'faults, misaligned instruction or data accesses, and memory write failures etc. that are
    'not regular to .NET. Specifically, these native exceptions are OS and processor dependent and 
    'require specialized treatment for logging and handling. In addition, writing to the logfile
    'in a "try/catch" clause does not ensure the protection of the logfile as these exceptions are
    'consequences of corrupted stack data which can produce a double memory write failure when the 
    'try/catch handlers(including finally,catch and try) are invoked.
    '
    'Therefore, OTError has (2) parts:  the native portion consists of VTExceptionHandler.dll and 
    'the .NET portion has modOTError.vb, modOTNativeHandler, and frmMsgBox.
    '

    '
    'The native code error handler will filter for processor dependant errors
    'while VelmeVik's top level handler in modEntry.vb will call FilterNativeException
    'and present its call stack retrived using FilterNative.dll
    Public Declare Function NSExceptionDescription Lib "Dlls\VTExceptionHandler110" Alias "NSExceptionDescription" (lExceptionPointers As Int32, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef sDescription As String) As Boolean
    ''' <summary>
    ''' Both native calls return False when they cannot build their text. FilterNativeException then
    ''' substitutes a placeholder.
    ''' </summary>
    Public Declare Function NSCallStack Lib "Dlls\VTExceptionHandler110" Alias "NSCallStack" (lExceptionPointers As Int32, <MarshalAs(UnmanagedType.AnsiBStr)> ByRef sCallStack As String) As Boolean

    ''' <summary>
    ''' Native OS thread id. It is logged beside the managed id because the two numbering schemes
    ''' differ.
    ''' </summary>
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
#End Region

#Region " Trace Facility "
    ''' <summary>
    ''' Created when the module is first used. The switch is named by GetEXEName, so the
    ''' configuration entry that controls tracing must use that name.
    ''' </summary>
    Public goTraceSwitch As System.Diagnostics.TraceSwitch = New System.Diagnostics.TraceSwitch(GetEXEName, "Global Tracing Switch")

#End Region

#Region " Variables "

    ''' <summary>
    ''' Error state for one calling assembly: the sticky error flag, the Standalone rethrow setting
    ''' and the exception types to ignore.
    ''' </summary>
    Private Class CErrorData

        Private Structure TypeFilterException
            Public sExceptionTypeName As String
            Public nErrorNr As Integer
        End Structure

        Public ErrorsOccurred As Boolean
        Public ErrorCount As Long
        Private masExceptionType() As TypeFilterException
        Public Standalone As Boolean

        Public Sub New()
            ' Starts empty with UBound -1. The loop in FilterException then runs zero times, and
            ' the first AddFilterException fills index 0.
            ReDim masExceptionType(-1)
        End Sub

        Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
            ' Grows by one per call. Duplicates are not checked; they are harmless because the
            ' first match returns.
            ReDim Preserve masExceptionType(UBound(masExceptionType) + 1)
            With masExceptionType(UBound(masExceptionType))
                .sExceptionTypeName = sExceptionTypeName
                .nErrorNr = nErrorNr
            End With
        End Sub

        ''' <summary>
        ''' Matches by simple type name (TypeName), case-insensitively, not by full name or
        ''' inheritance. An entry with nErrorNr 0 matches any error number. Returns False when
        ''' nothing matches. For example, an entry ("InvalidCastException", 0) suppresses any error
        ''' whose innermost exception is an InvalidCastException.
        ''' </summary>
        Public Function FilterException(ByVal oException As Exception, ByVal nErrorNr As Integer) As Boolean
            Dim i As Integer
            Dim oEx As Exception

            ' Only the innermost exception's type is compared, so the wrapper types around it
            ' never match.
            oEx = oException

            'Drill down to the last non-null inner exception and filter against it
            'This prevents custom exceptions from bubbling up and not being filtered still filtered
            While Not oEx.InnerException Is Nothing
                oEx = oEx.InnerException
            End While

            For i = 0 To UBound(masExceptionType)
                If StrComp(TypeName(oEx), masExceptionType(i).sExceptionTypeName, CompareMethod.Text) = 0 Then
                    If masExceptionType(i).nErrorNr = nErrorNr Or masExceptionType(i).nErrorNr = 0 Then
                        Return True
                    End If
                End If
            Next
        End Function

    End Class

    Private moLogFile As System.IO.StreamWriter
    Private msLogFileName As String
    Private msLogPath As String
    Private msProductName As String
    ''' <summary>
    ''' Guards both mcolClients and moLogFile. ReaderWriterLock blocks forever if a thread asks for
    ''' the writer lock while still holding a reader lock. Reader locks here are therefore released
    ''' before ErrorData is called.
    ''' </summary>
    Private moLogLock As ReaderWriterLock = New ReaderWriterLock
    ''' <summary>
    ''' Keyed by Assembly.FullName of the caller. An entry is created on first use and never
    ''' removed.
    ''' </summary>
    Private mcolClients As New Dictionary(Of String, CErrorData)
    Private mbSilentReport As Boolean
    Private mbGlobalHandlersInitialized As Boolean

    ''' <summary>
    ''' Set while the restart prompt is up, and left set once restart is chosen. Report shows
    ''' nothing while it is True.
    ''' </summary>
    Public gbKillingApplication As Boolean
    Public gbExitingApplication As Boolean

    ''' <summary>
    ''' COM HRESULT for a method that is not implemented. As an Int32 the literal is negative.
    ''' </summary>
    Public Const E_NOTIMPL As Integer = &H80004001

    Friend goExistingErrorMsg As frmMsgBox

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Must run before any logging, since every write uses the path and file name stored here.
    ''' Calling it again replaces them, but the global handlers are attached only once.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim ErrorInfo As FileVersionInfo

        Try

            msLogFileName = sLogFileName
            msLogPath = sPath

            ' The product name comes from the version resource of the assembly holding this
            ' module, not the client's. It titles every dialog and log entry.
            ErrorInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            msProductName = ErrorInfo.ProductName

            If Not mbGlobalHandlersInitialized Then
                AddHandler Application.ThreadException, AddressOf ThreadExceptionHandler
                AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf GlobalExceptionHandler
                mbGlobalHandlersInitialized = True
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Default for the LogError overloads without bSilent. When True, top-routine errors are logged
    ''' but no dialog is shown.
    ''' </summary>
    Public Property SilentReport() As Boolean
        Get
            SilentReport = mbSilentReport
        End Get
        Set(ByVal value As Boolean)
            mbSilentReport = value
        End Set
    End Property

    ''' <summary>
    ''' Per calling assembly. When True, an error logged with bTopRoutine False is not rethrown to
    ''' the caller. Reading or setting it creates the entry if missing.
    ''' </summary>
    Public Property Standalone() As Boolean
        Get
            Standalone = ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).Standalone
        End Get
        Set(ByVal value As Boolean)
            ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).Standalone = value
        End Set
    End Property

    Public Function ErrorOccurred() As Boolean
        Dim bContains As Boolean

        Try
            ' A plain lookup, so a caller that never logged gets False without an entry being
            ' created. The reader lock is dropped before ErrorData takes the writer lock.
            moLogLock.AcquireReaderLock(-1)
            bContains = mcolClients.ContainsKey(System.Reflection.Assembly.GetCallingAssembly.FullName)
            moLogLock.ReleaseReaderLock()
            If Not bContains Then
                Return False
            End If
            ErrorOccurred = ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).ErrorsOccurred
        Catch ex As Exception
            If moLogLock.IsReaderLockHeld Then
                moLogLock.ReleaseReaderLock()
            End If
            LogError(ex, Err.Number, Err.Description, True)
        End Try
    End Function

    Public Sub SetErrorOccurred(ByVal bErrorsOccurred As Boolean)

        Try
            ' Creates the caller's entry if it does not exist yet.
            ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).ErrorsOccurred = bErrorsOccurred
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try

    End Sub

    Public Sub ResetError()
        Dim bContains As Boolean

        Try

            'may have been raised during an attempt to find out if a setting was in the file
            Err.Clear() 'reset the Err object to account for false error.

            ' Callers without an entry have nothing to reset, so none is created for them.
            moLogLock.AcquireReaderLock(-1)
            bContains = mcolClients.ContainsKey(System.Reflection.Assembly.GetCallingAssembly.FullName)
            moLogLock.ReleaseReaderLock()
            If Not bContains Then
                Exit Sub
            End If
            ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).ErrorsOccurred = False
        Catch ex As Exception
            If moLogLock.IsReaderLockHeld Then
                moLogLock.ReleaseReaderLock()
            End If
            LogError(ex, Err.Number, Err.Description, True)
        End Try

    End Sub

    Public Sub Report(ByVal sEntry As String)
        Dim oMsgBox As New frmMsgBox

        Try

            ' Suppresses dialogs while the restart prompt is open or the application is closing
            ' for a restart.
            If gbKillingApplication Then
                Exit Sub
            End If

            If gbAutoTesting Then
                oMsgBox.Activate(msProductName, sEntry, MsgBoxButton.Ok)
            Else
                oMsgBox.Activate(msProductName, sEntry, MsgBoxButton.Default)
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try

    End Sub

    Public Sub Log(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)

        Try
            If aoArg Is Nothing OrElse aoArg.Length = 0 Then
                'This allows us to enter % characters into the logs
                WLog(Now.ToString & " " & sFormat)
            Else
                ' With arguments, sFormat follows String.Format rules: literal braces must be
                ' doubled, and an unmatched brace throws FormatException. The no-argument path
                ' writes sFormat unchanged.
                WLog(Now.ToString & " " & String.Format(sFormat, aoArg))
            End If
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try

    End Sub

    ''' <summary>
    ''' Opens, writes one line and closes the file on every call. The writer lock is held
    ''' throughout, so lines from different threads do not interleave.
    ''' </summary>
    Public Sub WLog(ByVal sInfo As String)

        Try
            InitLogWriter()
            moLogFile?.WriteLine(sInfo)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        Finally
            moLogFile?.Close()
            ' InitLogWriter releases the lock itself when it fails. The release here is
            ' conditional to avoid releasing twice.
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' With bReport the entry gets a timestamp through Log; otherwise the text is written raw.
    ''' Neither path formats the text, so braces in e.ToString are kept as they are.
    ''' </summary>
    Public Sub LogException(ByVal e As Exception, Optional ByVal bReport As Boolean = False)
        If bReport Then
            Log(e.ToString)
        Else
            WLog(e.ToString)
        End If
    End Sub

    ''' <summary>
    ''' All overloads resolve the calling assembly here. With bTopRoutine True the error is logged
    ''' and reported, and the call returns. With False it is logged and rethrown with Source set to
    ''' the parsed top assembly, unless the caller is Standalone.
    ''' </summary>
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal bTopRoutine As Boolean)
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, oException.StackTrace, bTopRoutine, mbSilentReport)
    End Sub

    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, oException.StackTrace, bTopRoutine, bSilent)
    End Sub

    ''' <summary>
    ''' Overload taking the stack as text instead of reading oException.StackTrace.
    ''' </summary>
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean)
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, sStack, bTopRoutine, mbSilentReport)
    End Sub

    ''' <summary>
    ''' The stack as text and no bTopRoutine, as most handlers call it: logged as with False.
    ''' </summary>
    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String)
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, sStack, False, mbSilentReport)
    End Sub

    Public Sub LogError(ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, _
                        ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, nError, sErrorDescription, sStack, bTopRoutine, bSilent)
    End Sub
    
    ''' <summary>
    ''' The exception alone, as the handlers of some dialogs call it: logged and reported as in a
    ''' top routine, and the call returns.
    ''' </summary>
    Public Sub LogError(ByVal oException As Exception)
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, Err.Number, oException.Message, oException.StackTrace, True, mbSilentReport)
    End Sub

    ''' <summary>
    ''' The form of the On Error handlers: the Err object and the line it was raised on (Erl);
    ''' logged as the other overloads with bTopRoutine.
    ''' </summary>
    Public Sub LogError(ByVal oErr As ErrObject, ByVal nLine As Integer, Optional ByVal sSource As String = Nothing, Optional ByVal bTopRoutine As Boolean = False)
        Dim oException As Exception = If(oErr.GetException(), New Exception(oErr.Description))
        LogErrorInternal(ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName), oException, oErr.Number, oErr.Description & If(nLine > 0, " (line " & nLine & ")", ""), oException.StackTrace, bTopRoutine, mbSilentReport)
    End Sub

    Public Sub LogHeader(ByVal sHeader As String)

        Dim oInfo As FileVersionInfo

        oInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
        ' Version reads Major.Minor (ProductBuild); file version 11.0 with product build 42 gives
        ' "11.0 (42)". The product name serves as both product and component.
        LogHeader(sHeader, msProductName, msProductName, Environment.OSVersion.ToString, String.Format("{0}.{1} ({2})", oInfo.FileMajorPart, oInfo.FileMinorPart, oInfo.ProductBuildPart))
    End Sub

    Public Sub LogHeader(ByVal sHeader As String, ByVal sProduct As String, ByVal sComponent As String, ByVal sSystem As String, ByVal sVersion As String)

        Dim oFile As System.IO.FileInfo

        Try
            ' Deletes the previous log so the header starts a new file. Every later write appends
            ' to it.
            oFile = New System.IO.FileInfo(msLogPath & "\" & msLogFileName)
            If oFile.Exists Then
                oFile.Delete()
            End If
            InitLogWriter()
            ' sProduct and sHeader are joined into the format string itself, so any braces in them
            ' are read as placeholders.
            sHeader = String.Format(sProduct & " Log File" & vbCrLf & IIf(Len(sHeader) > 0, sHeader & vbCrLf, "") & "Date/Time:" & vbTab & vbTab & "{0}" & vbCrLf & _
                                    "Component:" & vbTab & vbTab & "{1}" & vbCrLf & "System:" & vbTab & vbTab & vbTab & "{2}" & vbCrLf & "Version:" & vbTab & vbTab & "{3}" & vbCrLf & _
                                    "--------------------------------------------------------" & vbCrLf, Now, sComponent, sSystem, sVersion)
            moLogFile.WriteLine(sHeader)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        Finally
            moLogFile?.Close()
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Only shows the dialog; nothing is written to the log.
    ''' </summary>
    Public Sub CriticalError(ByVal sMessage As String)
        Try
            Report(sMessage)
        Catch ex As Exception
            LogError(ex, Err.Number, Err.Description, True)
        End Try

    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        ' Error number 0 filters this type for every error number.
        ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).AddFilterException(sExceptionTypeName, 0)
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        ErrorData(System.Reflection.Assembly.GetCallingAssembly.FullName).AddFilterException(sExceptionTypeName, nErrorNr)
    End Sub

    Public Sub EnterSub(ByVal sModule As String, ByVal sSub As String)

        If Not goTraceSwitch.TraceVerbose Then Exit Sub

    End Sub

    Public Sub ExitSub(ByVal sModule As String, ByVal sSub As String)

        If Not goTraceSwitch.TraceVerbose Then Exit Sub

    End Sub

    Public Sub TraceWarning(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If goTraceSwitch.TraceWarning Or goTraceSwitch.TraceInfo Or goTraceSwitch.TraceVerbose Then

        End If
    End Sub

    ''' <summary>
    ''' Writes only in DEBUG builds. It must not touch the log file, because InitLogWriter calls it
    ''' when the file cannot be opened.
    ''' </summary>
    Public Sub TraceError(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
#If DEBUG Then
        Debug.WriteLine(String.Format(sFormat, aoArg))
#End If

    End Sub

    Public Sub TraceInfo(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If goTraceSwitch.TraceInfo Or goTraceSwitch.TraceVerbose Then

        End If
    End Sub

    Public Sub TraceVerbose(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        If goTraceSwitch.TraceVerbose Then

        End If
    End Sub

    ''' <summary>
    ''' Walks to the innermost exception. When there is no inner exception and nErrNumber is already
    ''' nonzero, the caller's number, description and stack are kept unchanged.
    ''' </summary>
    Public Sub GetInnerExceptionInfo(ByVal ex As Exception, ByRef nErrNumber As Integer, _
                                     ByRef sErrDesc As String, ByRef sStack As String)
        Dim oVTException As CExceptionBase = Nothing
        Dim exInner As Exception = ex

        If ex Is Nothing Then
            Exit Sub
        End If

        If (ex.InnerException Is Nothing) And (nErrNumber <> 0) Then
            Exit Sub
        End If

        ' The stack is collected innermost first: for A wrapping B wrapping C the result is C, a
        ' dashed line, B, a dashed line, A. It is built before the rethrow below, which replaces
        ' the innermost exception's StackTrace.
        sStack = exInner.StackTrace

        While (Not exInner Is Nothing)
            If TypeOf exInner Is CExceptionBase Then
                ' Keeps the deepest CExceptionBase in the chain.
                oVTException = exInner
            End If
            If exInner.InnerException Is Nothing Then
                Exit While
            End If
            exInner = exInner.InnerException
            sStack = exInner.StackTrace & vbCrLf & "--------------------" & vbCrLf & sStack
        End While

        If Not oVTException Is Nothing Then
            ' The custom error code is used only when that exception has the same message as the
            ' innermost one. Otherwise the innermost exception decides.
            If oVTException.Message = exInner.Message Then
                nErrNumber = oVTException.ErrorCode
                sErrDesc = oVTException.Message
            Else
                GoTo HandleGenericSystemError
            End If
        Else

HandleGenericSystemError:
            Try
                ' Rethrowing lets the VB Err object map the exception to an error number and
                ' description.
                Throw exInner
            Catch ex0 As Exception
                nErrNumber = Err.Number
                sErrDesc = Err.Description
            End Try
        End If
    End Sub

    Public Function FilterNativeException(ByVal nExceptionPointers As IntPtr, ByRef sNativeExceptionInfo As String) As Boolean

        Dim sCallStack, sDescription As String

        sDescription = ""
        sCallStack = ""

        ' The pointer is narrowed with ToInt32 to match the declared Int32 parameters. A runtime
        ' without exception pointers (Mono) gives IntPtr.Zero, which leaves nothing to describe.
        If nExceptionPointers = IntPtr.Zero OrElse NSExceptionDescription(nExceptionPointers.ToInt32, sDescription) = False Then
            sDescription = "Description N/A"
        End If

        If nExceptionPointers = IntPtr.Zero OrElse NSCallStack(nExceptionPointers.ToInt32, sCallStack) = False Then
            sCallStack = "Call Stack N/A"
        End If
        sNativeExceptionInfo = sDescription & vbCrLf & sCallStack

        ' Always True; failures show up only as placeholder text.
        Return True

    End Function

    Public Sub CloseAllErrorForms()
        Dim oForm As System.Windows.Forms.Form

        For Each oForm In Application.OpenForms
            If TypeOf oForm Is frmMsgBox Then
                Log("CloseAllErrorForms: Form closed.")
                oForm.Close()
            End If
        Next

    End Sub
#End Region

#Region " Private Methods "
    
    Private Function FilterException(ByVal oErrorData As CErrorData, ByVal oException As Exception, ByVal nErrorNr As Integer) As Boolean

        Return oErrorData.FilterException(oException, nErrorNr)

    End Function

    Private Sub InitLogWriter()

        ' On success the writer lock stays held and moLogFile is open. The caller must close the
        ' file and release the lock in its Finally block.
        moLogLock.AcquireWriterLock(-1)

        Try
            ' Append creates the file if missing, and FileShare.ReadWrite lets others open the log
            ' meanwhile. AutoFlush pushes each line to disk as it is written.
            moLogFile = New System.IO.StreamWriter(New System.IO.FileStream(msLogPath & "\" & msLogFileName, IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite))
            moLogFile.AutoFlush = True

        Catch ex As Exception
            ' On failure the lock is released here and no log file is open (a line logged before
            ' InitError names none): WLog then writes nothing.
            moLogFile = Nothing
            moLogLock.ReleaseWriterLock()
            TraceError("InitLogWriter - Failed to create the log file: {0}\{1} - {2}", msLogPath, msLogFileName, ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Expects .NET stack trace lines of the form "   at Namespace.Type.Method(args)". All outputs
    ''' stay "N/A" when the stack is Nothing, has no non-blank lines, or its first line lacks that
    ''' prefix.
    ''' </summary>
    Private Sub ParseStack(ByVal sFullStack As String, ByRef sAssembly As String, ByRef sModule As String, ByRef sRoutine As String, ByRef sCallStack As String)
        Dim anNewLine() As Char = {vbLf, vbCr}
        Dim anDot() As Char = {"."c, "("c}
        'Lets determine the top routine of this error
        Dim oSplit() As String
        Dim oStack() As String
        Dim nIndex As Int32
        Dim i, nTop, nCallStack As Int32

        sAssembly = "N/A"
        sModule = "N/A"
        sRoutine = "N/A"
        sCallStack = "N/A"

        If sFullStack Is Nothing Then
            Exit Sub
        End If

        ' Mono indents its stack lines by two spaces, where this parser expects three.
        sFullStack = System.Text.RegularExpressions.Regex.Replace(sFullStack, "(?m)^  at ", "   at ")
        oSplit = sFullStack.Split(anNewLine)
        If oSplit.Length = 0 Then
            Exit Sub
        End If

        ReDim oStack(oSplit.Length - 1)

        nIndex = 0

        'Don't include blank lines in the call stack.
        For i = 0 To oSplit.Length - 1
            If oSplit(i).Trim.Length Then
                oStack(nIndex) = oSplit(i)
                nIndex = nIndex + 1
            End If
        Next

        If nIndex = 0 Then
            Exit Sub
        End If

        ReDim Preserve oStack(nIndex - 1)

        If oStack.Length <= 0 Then
            Exit Sub
        End If

        If oStack(0).Length < 6 Then
            Exit Sub
        End If

        If String.Compare(oStack(0).Substring(0, 6), "   at ", True) <> 0 Then
            Exit Sub
        End If

        sCallStack = ""

        nTop = -1
        For i = 0 To oStack.Length - 1
            If oStack(i).Chars(0) = " "c Then
                ' Drops one leading space from each line of the returned call stack.
                sCallStack = sCallStack & oStack(i).Substring(1) & vbCrLf
            Else
                sCallStack = sCallStack & oStack(i) & vbCrLf
            End If
            If nTop = -1 Then
                ' Splits on dots and parentheses: "   at App.frmMain.Button_Click(Object sender)"
                ' gives App, frmMain and Button_Click. Frames in the System, C1 and Microsoft
                ' namespaces, and this module's LogError paths, are skipped.
                oSplit = oStack(i).Substring(6).Split(anDot)
                If oSplit.Length >= 3 Then
                    'DO NOT FILTER FROM SYSTEM NAMESPACE!!!!
                    If oSplit(0).ToLower <> "system" Then
                        If oSplit(0).ToLower <> "c1" Then
                            If oSplit(0).ToLower <> "microsoft" Then
                                'Lets pick the top namespace that is not "system"
                                'and not "errorhandler.modOTError" or similar. This must be the calling
                                'routine (at least until we support formal custom error classes).
                                If oSplit(1).ToLower <> "modoterror" OrElse _
                                    (oSplit(2).ToLower <> "logerror" _
                                    AndAlso oSplit(2).ToLower <> "logerrorinternal" _
                                    AndAlso oSplit(2).ToLower <> "logcompleteerror") Then
                                    nTop = i
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next

        ' No frame qualified, so the first line is used.
        If nTop = -1 Then
            nTop = 0
        End If
        oSplit = oStack(nTop).Substring(6).Split(anDot)
        ' Only the first three segments are kept. With a deeper namespace, sModule and sRoutine
        ' therefore hold namespace parts rather than the type and method.
        If oSplit.Length >= 3 Then
            'Lets pick the top namespace that is not "system"
            'and not "errorhandler.modOTError" or similar. This must be the calling
            'routine (at least until we support formal custom error classes).
            sAssembly = oSplit(0)
            sModule = oSplit(1)
            sRoutine = oSplit(2)
        End If

    End Sub

    ''' <summary>
    ''' The folder of the entry assembly, or of this assembly when there is no entry assembly. A
    ''' Plugins or Dlls folder is stepped out of, case-insensitively, so the result is the
    ''' application root.
    ''' </summary>
    Friend Function AppPath() As String

        If Not Assembly.GetEntryAssembly Is Nothing Then
            AppPath = Assembly.GetEntryAssembly.Location
        Else
            AppPath = Assembly.GetExecutingAssembly.Location
        End If

        AppPath = System.IO.Path.GetDirectoryName(AppPath)

        If Path.GetFileName(AppPath).ToLower = "plugins" Or Path.GetFileName(AppPath).ToLower = "dlls" Then
            AppPath = Path.GetDirectoryName(AppPath)
        End If

    End Function
    'This function returns the EXE name ( without extension )
    'this is the name used by VB for creating a string table for the component
    Private Function GetEXEName() As String
        Dim sName As String
        Dim oAsm As System.Reflection.Assembly
        Dim oProductAttr As AssemblyProductAttribute
        Dim oType As Type

        ' StrComp here is binary, so only the exact name "VB6" triggers the product-name
        ' substitution.
        sName = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        'special case: 
        'VB6 executables do not create an asm.exe.config file in the running
        'bin folder, so the application name is simply "VB6.exe".  as a result
        'its not even seen in the tracing in the application configuration file.
        'Therefore tracing is enabled by simply renaming the executable.  So we are extracting
        'the AssemblyProduct values from AssemblyInfo.vb of VB6 and using the renamed executable
        'as the trace name so we can turn tracing on and off by renaming the executable.
        If StrComp(sName, "VB6") = 0 Then
            'some kind of bug where our test environment is starting this object with 'VB6.exe' by default?
            oAsm = System.Reflection.Assembly.GetExecutingAssembly
            oType = GetType(AssemblyProductAttribute)
            oProductAttr = Attribute.GetCustomAttribute(oAsm, oType)
            sName = oProductAttr.Product
        End If
        Return sName
    End Function
    Private Function ErrorData(sCallingAssembly As String) As CErrorData

        'If this method detects we are recursing it is being called in a weird location
        Dim stack As StackTrace = New StackTrace(True)
        ' Frame 0 is this method and frame 2 the caller of the public wrapper. If both are in the
        ' same source file, the wrapper was called from inside this module, where
        ' GetCallingAssembly would name this assembly instead of the client. Without debug
        ' symbols no frame has a file name, and nothing is compared.
        If stack.FrameCount > 2 Then
            If stack.GetFrame(0).GetFileName IsNot Nothing AndAlso stack.GetFrame(0).GetFileName = stack.GetFrame(2).GetFileName Then
                Throw New System.ApplicationException("This method should not be called from within this module.")
            End If
        End If

        ' Writer lock, because a missing entry is added.
        moLogLock.AcquireWriterLock(-1)

        Try
            If Not mcolClients.TryGetValue(sCallingAssembly, ErrorData) Then
                ErrorData = New CErrorData
                mcolClients.Add(sCallingAssembly, ErrorData)
            End If
        Finally
            moLogLock.ReleaseWriterLock()
        End Try

    End Function

    Private Sub LogErrorInternal(ByVal oErrorData As CErrorData, ByVal oException As Exception, ByVal nError As Integer, ByVal sErrorDescription As String, ByVal sStack As String, ByVal bTopRoutine As Boolean, ByVal bSilent As Boolean)
        Dim sAssembly As String = ""
        Dim sMsg As String
        Dim sModule As String = ""
        Dim sRoutine As String = ""
        Dim sProcessStack As String = ""
        Dim sThreadId As String

        'Remove any error numbers that every component exhibits (but is really just a utility for the call stack like a cast or typeconversion error).
        If FilterException(oErrorData, oException, nError) Then
            Exit Sub
        End If

        ' Filtering runs before the lock and before the error flag is touched. A filtered error
        ' therefore leaves no log entry and does not mark the caller as failed.
        Try

            Try
                InitLogWriter()

                ' The flag is sticky: it stays True until ResetError or SetErrorOccurred, and
                ' error number 0 never sets it. It uses the number passed in, before
                ' GetInnerExceptionInfo may replace it.
                oErrorData.ErrorsOccurred = oErrorData.ErrorsOccurred Or nError <> 0

                ' May overwrite the local nError, sErrorDescription and sStack with values from
                ' the innermost exception.
                GetInnerExceptionInfo(oException, nError, sErrorDescription, sStack)

                ParseStack(sStack, sAssembly, sModule, sRoutine, sProcessStack)

                If Not Thread.CurrentThread Is Nothing Then
                    sThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId.ToString
                Else
                    sThreadId = "N/A"
                End If

                sMsg = String.Format("{0} Error {1}: {2}." & vbCrLf & "Occured in routine - {3} .{4}" & vbCrLf & vbCrLf & "Process Sequence (" & msProductName & "): " & vbCrLf & "-----------------" & vbCrLf & "{5}" & vbCrLf & "CurrentThreadId: Managed={6}, Non-managed={7}" & vbCrLf, _
                                     Now.ToString, nError, sErrorDescription, sModule, sRoutine, sProcessStack, sThreadId, GetCurrentThreadId())

                moLogFile.WriteLine(sMsg)

                If bTopRoutine And Not bSilent Then
                    Report(sErrorDescription)
                End If

                ' This throw lands in the Catch below. There the matching Source routes it to the
                ' rethrow, unless the caller is Standalone.
                If Not bTopRoutine Then
                    oException.Source = sAssembly
                    Throw oException
                End If
            Catch ex1 As Exception
                ' A different Source means the logging itself failed. That failure is written
                ' instead, and the original exception is not rethrown.
                If ex1.Source = oException.Source Then
                    If Not oErrorData.Standalone Then
                        oException.Source = sAssembly
                        Throw oException
                    End If
                Else
                    moLogFile.WriteLine("{0} Error {1}: {2}." & vbCrLf & "Occured in routine - {3} .{4}" & vbCrLf & vbCrLf & _
                                  "Process Sequence (" & msProductName & "): " & vbCrLf & "-----------------" & vbCrLf & "{5}", _
                                  Now.ToString, Err.Number, Err.Description, "modOTError", "LogError", ex1.StackTrace)
                End If
            End Try
        Finally
            ' Pairs with the lock taken in InitLogWriter. The check covers the case where
            ' InitLogWriter failed and already released it.
            moLogFile?.Close()
            If moLogLock.IsWriterLockHeld Then
                moLogLock.ReleaseWriterLock()
            End If
        End Try

    End Sub

    '======================================================================
    ' Private Sub PreserveStackTrace(ex As Exception)
    ' 
    ' Purpose: This function uses reflection to invoke the hidden
    ' Exception.InternalPreserveStackTrace method on the given exception.
    '
    ' As of the 5.10.0 release it was discovered that these errors were
    ' being handled on the stack of another thread, so the stack trace was being 
    ' created on the thread that detected the error and then thrown. It was difficult
    ' to actually capture the error and information where it occurred as the source information 
    ' could not be obtained simply by grabbing the exception object.
    '
    ' After reviewing the .Net source code (SSCLI 2.0) this function can be
    ' used to invoke the hidden InternalPreserveStackTrace method
    ' which will insure that the most recent stack trace information is always
    ' aviailable for any exception.
    '
    ' Synopsis:
    '    [In]
    '       ex - Reference to the .Net exception instance
    '
    ' Return Value:
    '    (None)
    '
    '   
    ' Imports System.Reflection
    '======================================================================
    Private Sub PreserveStackTrace(ex As Exception)

        Dim preserveStackTraceMethod As MethodInfo = GetType(Exception).GetMethod("InternalPreserveStackTrace", BindingFlags.Instance Or BindingFlags.NonPublic)

        preserveStackTraceMethod.Invoke(ex, Nothing)

    End Sub

    Private Sub ThreadExceptionHandler(ByVal sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        Dim sMessage As String

        sMessage = "Unhandled Thread Exception:" & vbLf & vbLf & _
             Convert.ToString(e.Exception.Message) & vbLf & vbLf & _
             e.Exception.GetType().ToString() & vbLf & vbLf & _
             "Stack Trace:" & vbLf & _
             Convert.ToString(e.Exception.StackTrace)

        Log("GlobalThreadException: " & sMessage)
        ' The fixed numbers, -99998 here and -99999 in GlobalExceptionHandler, tell the two global
        ' handlers apart in the log.
        ' The module's own handlers log as this assembly, through ErrorData directly: it refuses a
        ' public wrapper called from within this module.
        LogErrorInternal(ErrorData(Assembly.GetExecutingAssembly.FullName), e.Exception, -99998, e.Exception.Message, e.Exception.StackTrace, True, mbSilentReport)
        RestartApp()

    End Sub

    Private Sub GlobalExceptionHandler(ByVal sender As Object, ByVal e As System.UnhandledExceptionEventArgs)
        Dim sMessage As String
        Dim oNewException As Exception

        ' ExceptionObject need not be an Exception, so only its text is used, wrapped in a new
        ' ApplicationException for LogError.
        sMessage = String.Format("sender: {0}, exception: {1}", If(sender Is Nothing, "NULL", sender.ToString), e.ExceptionObject.ToString)

        Log("GlobalExceptionHandler: " & sMessage)
        oNewException = New ApplicationException("Unhandled Exception: " & sMessage)
        LogErrorInternal(ErrorData(Assembly.GetExecutingAssembly.FullName), oNewException, -99999, sMessage, oNewException.StackTrace, True, mbSilentReport)
        ' When e.IsTerminating is True, the runtime ends the process after this handler returns,
        ' whatever the answer.
        RestartApp()

    End Sub

    Public Function RestartApp() As Boolean
        Dim eResult As DialogResult

        'Added to prevent closing Dialogs from re-entrancy
        'into this logic.
        gbKillingApplication = True

        eResult = MessageBox.Show("VelmeVik has encountered an error. Would you like to restart VelmeVik?", "Restart VelmeVik", MessageBoxButtons.YesNo, MessageBoxIcon.Error)
        ' On Yes, gbKillingApplication stays True so Report stays silent while shutting down. On
        ' No it is cleared.
        If eResult = DialogResult.Yes Then
            ' Starts the restart helper from the application root, passing the executable path in
            ' quotes so spaces survive. Shell returns without waiting, then this process exits.
            Shell(AppPath() & "\NSAppRestart.exe /AppExe:""" & AppPath() & "\" & GetEXEName() & ".EXE""", AppWinStyle.NormalFocus)
            gbExitingApplication = True
            Application.Exit()
            Return (True)
        Else
            gbKillingApplication = False
            Return (False)
        End If
    End Function

#End Region

End Module
