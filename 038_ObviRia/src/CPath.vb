' Splits a full file name into path, file name and extension when Full is assigned, and joins the
' three again in the Full getter. The setter works on a reversed copy in which "/" and ":" are
' turned into "\", so the first dot and the first separator it finds are the last ones in the
' name. The path, however, is cut from the original string and keeps its own separators.
' Extension, File and Path can also be set one by one, and only the Path setter changes the value
' it is given. Each getter passes any exception that FilterNativeException accepts to LogError
' instead of rethrowing it.
Option Strict On
Option Explicit On
Imports ZenveLor
''' <summary>
''' Extract the path, file and extension
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CPath
    Private msPath As String
    Private msFile As String
    Private msExtension As String

    ''' <summary>
    ''' Path + file + extension
    ''' </summary>
    ''' <value>String to extract path, file and extension</value>
    ''' <remarks>If path can not be extracted no exception is thrown
    ''' and file, path and extension ar set to blanks</remarks>
    Public Property Full() As String
        Get
            Dim sEx As String = String.Empty
            Try
                Full = msPath + msFile + msExtension
            Catch e As Exception When FilterNativeException(
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
                LogError(e, Err.Number, Err.Description, _
                        e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal Value As String)
            Dim i As Integer
            Dim sFull As String

            ' All three parts are cleared first, so any value, even an empty one, fully replaces
            ' the previous split.
            msExtension = ""
            msPath = ""
            msFile = ""
            sFull = StrReverse(Value)
            sFull = Replace(sFull, "/", "\")
            sFull = Replace(sFull, ":", "\")
            i = InStr(1, sFull, ".", CompareMethod.Binary)
            ' A dot only counts as the extension when it comes after the last separator. For
            ' "C:\my.dir\file" the reversed dot lies further in than the reversed backslash, so
            ' Extension stays empty, File is "file" and Path is "C:\my.dir\".
            If i > 0 AndAlso (InStr(1, sFull, "\", CompareMethod.Binary) = 0 OrElse _
                    i < InStr(1, sFull, "\", CompareMethod.Binary)) Then
                ' Example: "C:\dir\file.txt" gives Extension ".txt", File "file" and Path
                ' "C:\dir\". Without a dot in the file name, Extension stays empty.
                msExtension = StrReverse(Left(sFull, i))
                sFull = Right(sFull, Len(sFull) - i)
            End If
            i = InStr(1, sFull, "\", CompareMethod.Binary)
            If i > 0 Then
                msFile = StrReverse(Left(sFull, i - 1))
                ' The path length is the remaining reversed length minus the file name, taken from
                ' the original Value. "C:file.txt" gives Path "C:" and File "file" because the
                ' colon counted as a separator.
                msPath = Left(Value, _
                            Len(sFull) - (i - 1))
            Else
                msPath = ""
                msFile = StrReverse(sFull)
            End If
        End Set
    End Property

    Public Property Extension() As String
        Get
            Dim sEx As String = String.Empty
            Try
                Extension = msExtension
            Catch e As Exception When FilterNativeException(
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
                LogError(e, Err.Number, Err.Description, _
                        e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msExtension = Value
        End Set
    End Property

    Public Property File() As String
        Get
            Dim sEx As String = String.Empty
            Try
                File = msFile
            Catch e As Exception When FilterNativeException(
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
                LogError(e, Err.Number, Err.Description, _
                        e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msFile = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Dim sEx As String = String.Empty
            Try
                Path = msPath
            Catch e As Exception When FilterNativeException(
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
                LogError(e, Err.Number, Err.Description, _
                        e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msPath = Value

            ' Appends "\" unless the value already ends in "\" or "/", so Full joins Path and File
            ' with a separator; an empty value becomes "\".
            If (Strings.Right(msPath, 1) <> "\") And _
                (Strings.Right(msPath, 1) <> "/") Then
                msPath = msPath + "\"
            End If
        End Set
    End Property
End Class
