' Copies the files of a directory into a destination directory, and can also copy its
' subdirectories by calling itself with the same settings. It checks the source and destination
' first and creates the destination if it is missing. It then copies each file according to the
' chosen overwrite mode. Errors that the error filter accepts are logged and rethrown; errors the
' filter rejects pass on without being logged.
Option Strict On
Option Explicit On
Imports System.IO
Imports ZenveLor
Public Module modFileUtils
    ''' <summary>
    ''' Values start at 1, so an uninitialized variable of this type (0) falls to the Case Else in
    ''' CopyDirectory and raises ArgumentOutOfRangeException, but only when a file is reached.
    ''' </summary>
    Public Enum enuOverwriteMode
        enuDontOverwrite = 1
        enuAlwaysOverwrite = 2
        enuOverwriteIfOlder = 3
    End Enum

    Public Sub CopyDirectory(ByVal sSrc As String, ByVal bErrorIfSrcNotFound As Boolean, ByVal sDst As String, ByVal bErrorIfDstFound As Boolean, ByVal bRecursive As Boolean, ByVal nOverwriteMode As enuOverwriteMode)
        Const PROCEDURE_NAME As String = "CopyDirectory"
        Dim sTmp As String = String.Empty

        Try
            If Not Directory.Exists(sSrc) Then
                If bErrorIfSrcNotFound Then
                    Throw New DirectoryNotFoundException("The directory " & sSrc & " does not exists")
                Else
                    Exit Sub ' Nope, just bail
                End If
            End If
            If bErrorIfDstFound Then
                If Directory.Exists(sDst) Then
                    Throw New ApplicationException("The directory " & sDst & " already exists")
                End If
            End If
            ' Adds a trailing separator so file names can be joined on directly: a destination
            ' ending in out becomes out plus the separator, and a.txt lands inside it. An empty
            ' destination makes Substring throw.
            If sDst.Substring(sDst.Length - 1, 1) <> Path.DirectorySeparatorChar Then
                sDst &= Path.DirectorySeparatorChar
            End If
            If Not Directory.Exists(sDst) Then
                Directory.CreateDirectory(sDst)
            End If
            Dim sEntries() As String = Directory.GetFileSystemEntries(sSrc)
            Dim sDstFile As String
            For Each sEntry As String In sEntries
                If Directory.Exists(sEntry) Then
                    If bRecursive Then
                        ' Subdirectories inherit every flag, so with bErrorIfDstFound set, any
                        ' destination subdirectory that already exists also raises an error.
                        CopyDirectory(sEntry, bErrorIfSrcNotFound, sDst & Path.GetFileName(sEntry), bErrorIfDstFound, bRecursive, nOverwriteMode)
                    End If
                Else
                    sDstFile = sDst & Path.GetFileName(sEntry)
                    Select Case nOverwriteMode
                        Case enuOverwriteMode.enuAlwaysOverwrite
                            File.Copy(sEntry, sDstFile, True)
                        Case enuOverwriteMode.enuDontOverwrite
                            ' File.Copy throws IOException here when the target file already
                            ' exists.
                            File.Copy(sEntry, sDstFile, False)
                        Case enuOverwriteMode.enuOverwriteIfOlder
                            If Not File.Exists(sDstFile) Then
                                File.Copy(sEntry, sDstFile, True)
                            Else
                                ' The target is replaced only when the source is strictly newer;
                                ' equal UTC write times leave it untouched.
                                If File.GetLastWriteTimeUtc(sDstFile) < File.GetLastWriteTimeUtc(sEntry) Then
                                    File.Copy(sEntry, sDstFile, True)
                                End If
                            End If
                        Case Else
                            Throw New ArgumentOutOfRangeException("Overwrite mode not supported: " & CStr(nOverwriteMode))
                    End Select
                End If
            Next sEntry
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
            ' Throw without an argument keeps the original stack trace for the caller.
            Throw
        End Try
    End Sub

End Module
