Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Layout of manBBlob: byte 0 is the version, then records from index 1. Each record starts with a
''' 4-byte length in native byte order that counts the whole record, and the list ends with a 4-byte
''' zero length.
''' </summary>
<ComClass("D46BB023-2483-401C-B2BD-F3D2875FE45F", "32F30D20-F2B6-4005-BAED-DD1561698EE4")> _
Public Class CPersistenceGO
    
'    Reads the binary information from the VT6 or TIGE5 Access database stored within tbEventMarke
'   and returns graphic objects (e.g. Arrows, Trend lines, ...).
'   New format of tbEventMarker.SignalBlob is as follows:
'   sblob=gotype(byte)+goblob(n Bytes)...+gotype(byte)+goblob(n Bytes)+areaid(32Bytes)+ulen.
'   (ulen    length of sblob+length of areaid in bytes)
'
'   The areaid is unique to identify the VT5 indicator area (or chart area)
'   containing the graphic objects.
'   goBlob blocks (which vary in length and content) are used to perform
'   persistence.

    '---------------------------------------------------------------------------------------
' Constants:
'---------------------------------------------------------------------------------------
    '
    Private Const VERSION_1 As Byte = 1
    Private Const CURRENT_VERSION As Byte = 1

    Private Const BBOOL_TRUE As Byte = 1
    Private Const BBOOL_FALSE As Byte = 0

    Private Const SIG_OPENCLOSE_LONG As Integer = 0
    Private Const SIG_OPENCLOSE_SHORT As Integer = 1
    Private Const SIG_REINFORCE_LONG As Integer = 2
    Private Const SIG_REINFORCE_SHORT As Integer = 3
    
    'APIs to copy and conver memory, required for BLOB handling...
Private Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef hpvDest As Byte, ByRef nData As Byte, ByVal cbCopy As Integer)
Private Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef hpvDest As Byte, ByRef bData As Integer, ByVal cbCopy As Integer)
Private Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef hpvDest As Short, ByRef bData As Byte, ByVal cbCopy As Integer)
Private Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef hpvDest As Integer, ByRef bData As Byte, ByVal cbCopy As Integer)


Private manBBlob() As Byte    '...local temporary container to store byte array arriving from Access database
Private mlPosition As Integer     '...local position pointer to current byte in above byte array

Private msAreaId As String        '...SINGLE! Embedded graphic objects can only have ONE areaid

    ''' <summary>
    ''' A new object starts as the empty container Reset makes, which AddSBlob2BBlob and AppendBlob
    ''' append to.
    ''' </summary>
    Public Sub New()
        Reset()
    End Sub

'end variables to store BLob

'---------------------------------------------------------------------------------------
' Procedure : Reset
' Purpose   : reset members and pointers to start position
'---------------------------------------------------------------------------------------
'
    Public Sub Reset()
        Const sPROC_NAME As String = "Reset"
        Dim sError As String = String.Empty

        Try
            '...all members must be set to default values
            ReDim manBBlob(0 To 4)
            manBBlob(0) = CURRENT_VERSION
            mlPosition = 1
            msAreaId = ""
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    ' Procedure : SetBBlob
    ' Purpose   : set local byteblob
    '---------------------------------------------------------------------------------------
    ' <summary> Used by CPfmMgr only </summary>
    <Obsolete("Onlyto be used from VB6. Use BBlob (Set) directly!")> _
   Public Sub SetBBlob(ByRef abData() As Byte)
        Const sPROC_NAME As String = "SetBlob"
        Dim sError As String = String.Empty

        Try
            BBlob = abData
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

'GETTER AND SETTER for manBBlob, used by instance only!
'SETTER: mirrors BBLOB, which points to manBBLOB content, set externally (VB6 BLOB to VB.NET)
    Public Property BBlob() As Byte()
        Get
            Const sPROC_NAME As String = "Blob"
            Dim sError As String = String.Empty

            Try
                BBlob = Nothing

                Dim l1, l2 As Integer
                l1 = UBound(manBBlob)

                ' A container holding no records comes back as Nothing, and the setter turns
                ' Nothing back into an empty container.
                If l1 <= 4 Then    '...BBLOB has size 5 (new format)
                    Exit Property
                End If

                Dim r As Integer
                Dim Blob() As Byte    '...new array must be 4 bytes aligned
                Blob = manBBlob
                l2 = l1 + 1
                r = l2 Mod 4
                ' Example: UBound 46 gives 47 bytes, r = 3, so the array grows to 48 bytes. The
                ' zero padding sits after the terminator, and the setter drops it again through
                ' GetSize.
                If r Then
                    ReDim Preserve Blob(l2 - 1 + 4 - r)
                End If
                ' When the length is already a multiple of 4 no ReDim happens, so the caller
                ' receives the internal array itself and changes to it write through.
                BBlob = Blob    '...adjust length of byte array, must be multiple of 4 bytes
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
            End Try
        End Get

        '...blob aligned to multiple of 4 bytes
        Set(ByVal val() As Byte)
            On Error GoTo ErrorPoint
            Dim l1 As Integer
            If Not val Is Nothing Then
                l1 = UBound(val)
                ReDim manBBlob(l1)
                For i As Integer = 0 To l1
                    manBBlob(i) = val(i)
                Next i
            Else
                ' Nothing yields the same empty container as Reset.
                ReDim manBBlob(4)
                manBBlob(0) = VERSION_1
                manBBlob(1) = 0
            End If
            '...length of entire BBlob must be multiple of 4 bytes
            ReDim Preserve manBBlob(GetSize() - 1)
            Exit Property

ErrorPoint:
            Log("Let BBlob error (" & Err.Number & "): " & Err.Description)
        End Set
    End Property
'end getter and setter for manBBlob, needed by object instance only

'Append encoded single blob for current bar
'SetBlob and EnumNextBlob provide two alternative routines to
'get and set graphic objects for a specified area
'they are used in VT5 or TIGE5 to provide graphic objects for each indicato area on the
'graphic chart (one area for indicator and plot width by default...)


    '---------------------------------------------------------------------------------------
' Procedure : AddSBlob2BBlob
'
' Purpose   : Used by CIndicatorArea.Save
    ' Purpose   : append single blob (sblob) to local byteblob
    '---------------------------------------------------------------------------------------
    '
    Public Sub AddSBlob2BBlob(ByRef anSBlob() As Byte, ByVal nLenSBlob As Integer, ByVal sAreaId As String)
        Dim sError As String = String.Empty

        Try
            Dim j As Integer

            If anSBlob Is Nothing OrElse nLenSBlob < 0 OrElse nLenSBlob > UBound(anSBlob) + 1 Then
                Exit Sub
            End If

            ' j - 3 is the first byte of the current zero terminator, so this requires manBBlob to
            ' end with that terminator, as Reset and the BBlob setter leave it.
            j = UBound(manBBlob)
            ' Example after Reset: j = 4 and a 10-byte sblob give UBound 46. The sblob goes to
            ' 1..10, the area id to 11..42, length 42 to 1..4 and the new terminator to 43..46.
            ReDim Preserve manBBlob(j + nLenSBlob + 32)
            ' The first 4 copied bytes are then overwritten by the record length, so the sblob
            ' must carry a placeholder there, and its type byte at offset 4.
            MoveMemory(manBBlob(j - 3), anSBlob(0), nLenSBlob)
            StringToByteArray(sAreaId, manBBlob, j - 3 + nLenSBlob)
            nLenSBlob = nLenSBlob + 32
            ' The stored length includes the 4-byte length field and the 32-byte area id.
            MoveMemory(manBBlob(j - 3), nLenSBlob, Len(nLenSBlob))
            '...we should always have to trailing 0 bytes
            manBBlob(j + nLenSBlob - 3) = 0
            manBBlob(j + nLenSBlob - 2) = 0
            manBBlob(j + nLenSBlob - 1) = 0
            manBBlob(j + nLenSBlob) = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
' Procedure : AppendBlob
'
' Purpose   : Used by CIndicatorArea.Save
    ' Purpose   : append single blob (sblob) to local byteblob by AreaID
    '---------------------------------------------------------------------------------------
    '
    Public Sub AppendBlob(ByRef abData() As Byte, ByVal sAreaId As String)
        Dim sError As String = String.Empty

        Try
            If abData Is Nothing Then
                Exit Sub
            End If

            Dim i As Integer
            Dim j As Integer
            Dim len_abdata As Integer

            j = UBound(manBBlob)
            len_abdata = UBound(abData) - LBound(abData) + 1
            ReDim Preserve manBBlob(j + len_abdata + 32)    '...32Bytes for areaid
            StringToByteArray(sAreaId, manBBlob, j - 3 + len_abdata)

            For i = LBound(abData) To UBound(abData)
                manBBlob(j - 3 + i) = abData(i)
            Next

            len_abdata = len_abdata + 32
            MoveMemory(manBBlob(j - 3), len_abdata, Len(len_abdata))
            '...we should always have to trailing 0 bytes
            manBBlob(j + len_abdata - 3) = 0
            manBBlob(j + len_abdata - 2) = 0
            manBBlob(j + len_abdata - 1) = 0
            manBBlob(j + len_abdata) = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub


    '---------------------------------------------------------------------------------------
    ' Procedure : EnumNext, EnumBegin
    ' Purpose   : Allows to enumerate blobs by area
    '---------------------------------------------------------------------------------------
    '
    ' call EnumBegin before calling EnumNext
    Public Sub EnumBegin(ByVal sAreaId As String)
        Const sPROC_NAME As String = "EnumBegin"
        Dim sError As String = String.Empty

        Try
            ' Position 1 skips the version byte.
            mlPosition = 1    '...moving pointer to start position, change to bbit eventually
            msAreaId = sAreaId    '...request embedded gograf with areaid
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Sub

'returns false, if no next blob available
'if success then byte array contains returned encoded blob, else null val
    Public Function EnumNextSBlob(ByRef nGOType As enuGraphType, ByRef sAreaId As String, ByRef abData() As Byte) As Boolean
        Const sPROC_NAME As String = "GetNextBlob"
        Dim sError As String = String.Empty
        Dim nSBlobCOmplete As Boolean
        Dim v() As Byte
        Dim sId As String
        Dim nLenSBlob As Integer

        Try
            Do While Not nSBlobCOmplete    '...space for len, type, areaid
                '...get total length of sblob, first get available length
                nLenSBlob = 0
                ' With fewer than 4 bytes left the length stays 0, which ends the enumeration.
                If mlPosition >= 0 AndAlso mlPosition + Len(nLenSBlob) - 1 <= UBound(manBBlob) Then
                    MoveMemory(nLenSBlob, manBBlob(mlPosition), Len(nLenSBlob))
                End If

                If nLenSBlob <= 0 OrElse nLenSBlob > UBound(manBBlob) - mlPosition + 1 Then
                    '...means no more blobs, set complete and leave
                    EnumNextSBlob = False
                    ' Reaching the end also clears the area filter, so a further call without
                    ' EnumBegin lists every area from the start.
                    mlPosition = 1    '...restart at beginning
                    msAreaId = ""    'restart
                    Exit Do
                End If
                ' The area id occupies the last 32 bytes of each record.
                sId = ByteArrayToString(manBBlob, mlPosition + nLenSBlob - 32)

                ' An empty filter matches every area, and the comparison ignores case.
                If (msAreaId = "" Or StrComp(msAreaId, sId, vbTextCompare) = 0) Then
                    '...get areaid, for new snapshot-wise storage in tbDSubData with tbEventMarkers
                    ReDim v(0 To nLenSBlob - 1)
                    ' The type byte follows the 4-byte length.
                    nGOType = manBBlob(mlPosition + Len(nLenSBlob))

                    ' The returned bytes are the whole record, including the length prefix and the
                    ' trailing area id.
                    MoveMemory(v(0), manBBlob(mlPosition), nLenSBlob)
                    abData = v

                    sAreaId = sId
                    nSBlobCOmplete = True
                End If
                ' Records of other areas are skipped here.
                mlPosition = mlPosition + nLenSBlob
            Loop

            EnumNextSBlob = nSBlobCOmplete
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Walks the records from index 1. It stops at a zero length, a negative length, a length
    ''' running past the array, or when fewer than four bytes remain, and returns the index just
    ''' past that 4-byte field. Example: one 42-byte record, then a terminator at 43, gives 47.
    ''' </summary>
    Private Function GetSize() As Integer
        Const sPROC_NAME As String = "GetSize"

        Dim p As Integer
        Dim Length As Integer

        p = 1

        Do
            Length = 0
            If p + Len(Length) - 1 > UBound(manBBlob) Then
                Exit Do
            End If
            MoveMemory(Length, manBBlob(p), Len(Length))
            If Length < 0 OrElse Length > UBound(manBBlob) - p + 1 Then
                Exit Do
            End If
            p = p + Length
        Loop While Length <> 0
        GetSize = p + Len(Length)
    End Function

    ''' <summary>
    ''' Writes one byte per character via Asc and then a NUL. A 32-character id puts its NUL on the
    ''' first terminator byte, which the append routines zero anyway.
    ''' </summary>
    Private Sub StringToByteArray(ByVal sVal As String, ByRef abyVal() As Byte, ByVal nOffset As Integer)
        Dim i As Integer
        Const sPROC_NAME As String = "StringToByteArray"

        '  Get the first len(sVal) bytes of the Sting and move as bytes
        'into the supplied ayBytes Array at the nByte Offset
        If Len(sVal) > 32 Then
            sVal = Mid(sVal, 1, 32)
        End If
        For i = 1 To Len(sVal)
            abyVal(nOffset + i - 1) = Asc(Mid(sVal, i, 1))
        Next

        'and ADD a NUL at the end of the string !
        abyVal(nOffset + i - 1) = 0
    End Sub

    Private Function ByteArrayToString(ByRef abyVal() As Byte, ByVal nOffset As Integer) As String
        Const sPROC_NAME As String = "ByteArrayToString"

        Dim i As Integer
        Dim sRVal As String

        ' Reading stops at the first NUL, and the last array byte is never read.
        For i = nOffset To UBound(abyVal) - 1
            If abyVal(i) = 0 Then
                Exit For
            Else
                sRVal = sRVal & Chr(abyVal(i))
            End If
        Next

        ByteArrayToString = sRVal
    End Function

End Class
