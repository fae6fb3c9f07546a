' ###################################################
' ## MetaStock-Based Data Vendor Access            ##
' ## These routines support the MetaStock data     ##
' ## format, used by several vendors.              ##
' ###################################################

Option Explicit On

Imports System.Runtime.InteropServices
Imports System.IO
Imports ZenveLor
Imports VelnoMex

<ComClass("93B4888D-2468-43C5-87F9-F57CD91E67D1", "671FD223-10CD-48B9-8499-10CFA2B57B2C")> _
Public Class CLSMetaStock
    Implements ZenveLor.INSLoadSave
    Private Const MASTER_REC_SIZE = 53
    Private Const MASTERX_REC_SIZE = 150
    Const MS_MAXFILES As Short = 255         ' Max num indiv. files.
    Const MS_MAXFILESX As Short = 6000       ' Max num indiv. files (xmaster).
    Const ERROR_MARGIN As Single = 0.05      ' Dif. allowed in ci loading (Unadjusted).
    Const RATIO_ERROR_MARGIN As Single = 0.15 'Dif. allowed in ci loading (Unadjusted).
    Const MS_DATA5 As Short = 16
    Const MS_DATA6 As Short = 20
    Const MS_DATA7 As Short = 24
    '*******************
    '*** Structures ****
    '*******************
    '*** Master File Structures ***

    ' The basic file structure for MASTERX file.
    Private Structure tXMasterRec1
        <VBFixedArray(3)> Dim x1() As Byte
        <VBFixedArray(5)> Dim x2() As Byte
        Dim nNumSymbols As Integer
        <VBFixedArray(3)> Dim x3() As Byte
        <VBFixedArray(131)> Dim x4() As Byte
        Public Sub Initialize()
            ReDim x1(3)
            ReDim x2(5)
            ReDim x3(3)
            ReDim x4(131)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            x1 = oReader.ReadBytes(4)
            x2 = oReader.ReadBytes(6)
            nNumSymbols = oReader.ReadInt32()
            x3 = oReader.ReadBytes(4)
            x4 = oReader.ReadBytes(132)
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            oWriter.Write(x1)
            oWriter.Write(x2)
            oWriter.Write(nNumSymbols)
            oWriter.Write(x3)
            oWriter.Write(x4)
        End Sub

    End Structure
    ' The structure for each record in MASTERX file.
    Private Structure tXMasterRec2
        Dim x1 As Byte
        <VBFixedString(14), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=14)> Dim sSymbol As String
        Dim x2 As Byte
        <VBFixedString(44), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=44)> Dim sName As String
        Dim x3 As Byte
        Dim x4 As Byte
        <VBFixedString(1), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=1)> Dim sPeriod As String
        <VBFixedArray(1)> Dim x5() As Byte      'nControl = 23 for 'D', = 39 for W
        Dim nFileNum As Short
        <VBFixedArray(2)> Dim x6() As Byte
        Dim nNumFields As Byte                  '= 7 for 7 byte fields (FYI)
        Dim x7 As Byte
        <VBFixedArray(35)> Dim x8() As Byte
        Dim lStartDate As Integer
        <VBFixedArray(3)> Dim x9() As Byte
        Dim lEndDate As Integer
        <VBFixedArray(29)> Dim x10() As Byte
        Public Sub Initialize()
            x1 = 1
            x2 = 0
            x3 = 0
            x4 = 0
            ReDim x5(1)
            ReDim x6(2)
            ReDim x8(35)
            ReDim x9(3)
            ReDim x10(29)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            x1 = oReader.ReadByte()
            sSymbol = StringFromBinary(oReader, 14)
            x2 = oReader.ReadByte()
            sName = StringFromBinary(oReader, 44)
            x3 = oReader.ReadByte()
            x4 = oReader.ReadByte()
            sPeriod = StringFromBinary(oReader, 1)
            x5 = oReader.ReadBytes(2)
            nFileNum = oReader.ReadInt16()
            x6 = oReader.ReadBytes(3)

            ' For MASTERX, nFields comes from nFields bit mask for MASTERX, which is:
            '   7 (MM) - Unknown
            '   6 - Unknown
            '   5 - Volume
            '   4 - OPINT
            '   3 - AUX1
            '   2 - Close
            '   1 - Low
            '   0 - High
            '   MSB - Unused
            Dim nFlags As Byte = oReader.ReadByte()
            nNumFields = Math.Log(nFlags + 1, 2)
            x7 = oReader.ReadByte()
            x8 = oReader.ReadBytes(36)
            lStartDate = oReader.ReadInt32()
            x9 = oReader.ReadBytes(4)
            lEndDate = oReader.ReadInt32()
            x10 = oReader.ReadBytes(30)
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            oWriter.Write(x1)
            If (sSymbol Is Nothing) Then
                WriteEmptySpace(14, oWriter)
            Else
                StringToBinary(sSymbol, 14, oWriter)
            End If

            oWriter.Write(x2)
            If (sName Is Nothing) Then
                WriteEmptySpace(44, oWriter)
            Else
                StringToBinary(sName, 44, oWriter)
            End If
            oWriter.Write(x3)
            oWriter.Write(x4)

            If (sPeriod Is Nothing) Then
                WriteEmptySpace(1, oWriter)
            Else
                StringToBinary(sPeriod, 1, oWriter)
            End If
            oWriter.Write(x5)
            oWriter.Write(nFileNum)
            oWriter.Write(x6)
            oWriter.Write(CByte(2 ^ nNumFields - 1)) ' Convert the n Number of Fields to the Master File bit mask
            oWriter.Write(x7)
            oWriter.Write(x8)
            oWriter.Write(lStartDate)
            oWriter.Write(x9)
            oWriter.Write(lEndDate)
            oWriter.Write(x10)
        End Sub
    End Structure

    ' MASTER File Record Structure (Type 5 only)
    Private Structure tMasterRec1
        Dim nNumSymbols As Short      ' Num of symbols represented by this master file.
        Dim nNumAllocated As Short    ' Num of symbol recs allocated.
        <VBFixedArray(48)> Dim abData() As Byte
        Public Sub Initialize()
            ReDim abData(48)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                nNumSymbols = oReader.ReadInt16()
                nNumAllocated = oReader.ReadInt16()
                If nNumAllocated < nNumSymbols Then
                    ' Previous versions could have corrupt data in this field
                    ' resulting from a bug in the enable/disable code
                    nNumAllocated = nNumSymbols
                End If
                abData = oReader.ReadBytes(49)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(nNumSymbols)
                oWriter.Write(nNumAllocated)
                oWriter.Write(abData)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure

    ' EMASTER File Basic Record Structure (Type 5 only)
    Private Structure tEMasterRec1
        Dim nNumSymbols As Short      ' Num of symbols represented by this master file.
        Dim nNumAllocated As Short    ' Num of symbol recs allocated.
        <VBFixedArray(188)> Dim abData() As Byte
        Public Sub Initialize()
            ReDim abData(188)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                nNumSymbols = oReader.ReadInt16()
                nNumAllocated = oReader.ReadInt16()
                If nNumAllocated < nNumSymbols Then
                    ' Previous versions could have corrupt data in this field
                    ' resulting from a bug in the enable/disable code
                    nNumAllocated = nNumSymbols
                End If
                abData = oReader.ReadBytes(188)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Throw New NotImplementedException("MetaStock EMaster files are read-only")
        End Sub
    End Structure

    ' Individual records for Type 5 MASTER index.
    Private Structure tMasterRec2
        Dim nFileNum As Byte
        Dim x1a As Byte : Dim x1b As Byte
        Dim nReclen As Byte
        Dim nNumFields As Byte
        Dim x2a As Byte : Dim x2b As Byte
        <VBFixedString(16), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=16)> Dim sName As String
        Dim z1 As Byte
        Dim x3 As Byte
        <VBFixedArray(3)> Dim abStartDate() As Byte
        <VBFixedArray(3)> Dim abEndDate() As Byte
        <VBFixedString(1), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=1)> Dim sPeriod As String
        Dim x4 As Byte
        Dim x5 As Byte
        <VBFixedString(14), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=14)> Dim sSymbol As String
        Dim z2 As Byte ' Low order byte of string.
        Dim nFlag As Byte
        Dim x6 As Byte
        Public Sub Initialize()
            ReDim abStartDate(3)
            ReDim abEndDate(3)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            nFileNum = oReader.ReadByte()
            x1a = oReader.ReadByte()
            x1b = oReader.ReadByte()
            nReclen = oReader.ReadByte()
            nNumFields = oReader.ReadByte()
            x2a = oReader.ReadByte()
            x2b = oReader.ReadByte()
            sName = StringFromBinary(oReader, 16)
            z1 = oReader.ReadByte()
            x3 = oReader.ReadByte()
            abStartDate = oReader.ReadBytes(4)
            abEndDate = oReader.ReadBytes(4)
            sPeriod = StringFromBinary(oReader, 1)
            x4 = oReader.ReadByte()
            x5 = oReader.ReadByte()
            sSymbol = StringFromBinary(oReader, 14)
            z2 = oReader.ReadByte()
            nFlag = oReader.ReadByte()
            x6 = oReader.ReadByte()
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            oWriter.Write(nFileNum)
            oWriter.Write(x1a)
            oWriter.Write(x1b)
            oWriter.Write(nReclen)
            oWriter.Write(nNumFields)
            oWriter.Write(x2a)
            oWriter.Write(x2b)
            If (sName Is Nothing) Then
                WriteEmptySpace(16, oWriter)
            Else
                StringToBinary(sName, 16, oWriter)
            End If
            oWriter.Write(z1)
            oWriter.Write(x3)
            If (abStartDate Is Nothing) Then
                WriteEmptySpace(4, oWriter)
            Else
                oWriter.Write(abStartDate)
            End If
            If (abEndDate Is Nothing) Then
                WriteEmptySpace(4, oWriter)
            Else
                oWriter.Write(abEndDate)
            End If
            If (sPeriod Is Nothing) Then
                WriteEmptySpace(1, oWriter)
            Else
                StringToBinary(sPeriod, 1, oWriter)
            End If
            oWriter.Write(x4)
            oWriter.Write(x5)
            If (sSymbol Is Nothing) Then
                WriteEmptySpace(14, oWriter)
            Else
                StringToBinary(sSymbol, 14, oWriter)
            End If
            oWriter.Write(z2)
            oWriter.Write(nFlag)
            oWriter.Write(x6)
        End Sub
    End Structure

    ' Individual records for Type 5 EMASTER index.
    Private Structure tEMasterRec2
        <VBFixedArray(1)> Dim abFill1() As Byte
        Dim nFileNum As Byte
        <VBFixedArray(2)> Dim abFill2() As Byte
        Dim nNumFields As Byte
        <VBFixedArray(3)> Dim abFill3() As Byte
        <VBFixedString(14), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=14)> Dim sSymbol As String
        <VBFixedArray(6)> Dim abFill4() As Byte
        <VBFixedString(16), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=16)> Dim sName As String
        <VBFixedArray(11)> Dim abFill5() As Byte
        <VBFixedString(1), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=1)> Dim sPeriod As String
        <VBFixedArray(2)> Dim abFill6() As Byte
        <VBFixedArray(3)> Dim abStartDate() As Byte
        <VBFixedArray(3)> Dim abFill7() As Byte
        <VBFixedArray(3)> Dim abEndDate() As Byte
        <VBFixedArray(61)> Dim abFill8() As Byte
        <VBFixedString(32), MarshalAs(UnmanagedType.ByValTStr, sizeconst:=32)> Dim sNameNew As String
        <VBFixedArray(21)> Dim abFill9() As Byte
        Public Sub Initialize()
            ReDim abFill1(1)
            ReDim abFill2(2)
            ReDim abFill3(3)
            ReDim abFill4(6)
            ReDim abFill5(11)
            ReDim abFill6(2)
            ReDim abFill7(3)
            ReDim abFill8(61)
            ReDim abFill9(21)

            ReDim abStartDate(3)
            ReDim abEndDate(3)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            abFill1 = oReader.ReadBytes(2)
            nFileNum = oReader.ReadByte()
            abFill2 = oReader.ReadBytes(3)
            nNumFields = oReader.ReadByte()
            abFill3 = oReader.ReadBytes(4)
            sSymbol = StringFromBinary(oReader, 14)
            abFill4 = oReader.ReadBytes(7)
            sName = StringFromBinary(oReader, 16)
            abFill5 = oReader.ReadBytes(12)
            sPeriod = StringFromBinary(oReader, 1)
            abFill6 = oReader.ReadBytes(3)
            abStartDate = oReader.ReadBytes(4)
            abFill7 = oReader.ReadBytes(4)
            abEndDate = oReader.ReadBytes(4)
            abFill8 = oReader.ReadBytes(63)

            ' In some master files, the actual name is contained
            ' in a new 32 byte field that's not visible in the MS
            ' Master File Structure documentation.
            sNameNew = StringFromBinary(oReader, 32)
            If sNameNew(0) <> Chr(0) Then
                sName = sNameNew
            End If

            abFill9 = oReader.ReadBytes(21)
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Throw New NotImplementedException("MetaStock EMaster files are read-only")
        End Sub
    End Structure

    '*** Data File Structures ***
    ' Data file header for Num fields = 5
    Private Structure tDataHeader5
        Dim x1 As Short
        Dim nNumRec As Short
        <VBFixedArray(15)> Dim x3() As Byte
        Public Sub Initialize()
            nNumRec = 1
            ReDim x3(15)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                x1 = oReader.ReadInt16()
                nNumRec = oReader.ReadInt16()
                x3 = oReader.ReadBytes(16)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(x1)
                oWriter.Write(nNumRec)
                oWriter.Write(x3)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure
    ' Data file header for Num Fields = 6.
    Private Structure tDataHeader6
        Dim x1 As Short
        Dim nNumRec As Short
        <VBFixedArray(19)> Dim x3() As Byte
        Public Sub Initialize()
            nNumRec = 1
            ReDim x3(19)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                x1 = oReader.ReadInt16()
                nNumRec = oReader.ReadInt16()
                x3 = oReader.ReadBytes(20)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(x1)
                oWriter.Write(nNumRec)
                oWriter.Write(x3)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure
    ' Data file structure for Num Fields = 7, 0 mod vol, 1 mod vol
    Private Structure tDataHeader7
        Dim x1 As Short
        Dim nNumRec As Short
        <VBFixedArray(23)> Dim x3() As Byte
        Public Sub Initialize()
            nNumRec = 1
            ReDim x3(23)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                x1 = oReader.ReadInt16()
                nNumRec = oReader.ReadInt16()
                x3 = oReader.ReadBytes(24)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(x1)
                oWriter.Write(nNumRec)
                oWriter.Write(x3)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure

    ' Data file record structure for Num fields = 5.
    Private Structure tData5
        <VBFixedArray(3)> Dim abDate() As Byte
        <VBFixedArray(3)> Dim abHigh() As Byte
        <VBFixedArray(3)> Dim abLow() As Byte
        <VBFixedArray(3)> Dim abClose() As Byte
        <VBFixedArray(3)> Dim abVolume() As Byte
        Public Sub Initialize()
            ReDim abDate(3)
            ReDim abHigh(3)
            ReDim abLow(3)
            ReDim abClose(3)
            ReDim abVolume(3)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                abDate = oReader.ReadBytes(4)
                abHigh = oReader.ReadBytes(4)
                abLow = oReader.ReadBytes(4)
                abClose = oReader.ReadBytes(4)
                abVolume = oReader.ReadBytes(4)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(abDate)
                oWriter.Write(abHigh)
                oWriter.Write(abLow)
                oWriter.Write(abClose)
                oWriter.Write(abVolume)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure
    ' Data file record structure for Num fields = 6.
    Private Structure tData6
        <VBFixedArray(3)> Dim abDate() As Byte
        <VBFixedArray(3)> Dim abOpen() As Byte
        <VBFixedArray(3)> Dim abHigh() As Byte
        <VBFixedArray(3)> Dim abLow() As Byte
        <VBFixedArray(3)> Dim abClose() As Byte
        <VBFixedArray(3)> Dim abVolume() As Byte
        Public Sub Initialize()
            ReDim abDate(3)
            ReDim abOpen(3)
            ReDim abHigh(3)
            ReDim abLow(3)
            ReDim abClose(3)
            ReDim abVolume(3)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                abDate = oReader.ReadBytes(4)
                abOpen = oReader.ReadBytes(4)
                abHigh = oReader.ReadBytes(4)
                abLow = oReader.ReadBytes(4)
                abClose = oReader.ReadBytes(4)
                abVolume = oReader.ReadBytes(4)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(abDate)
                oWriter.Write(abOpen)
                oWriter.Write(abHigh)
                oWriter.Write(abLow)
                oWriter.Write(abClose)
                oWriter.Write(abVolume)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure
    ' Data file record structure for Num fields = 7, 0 mod vol, 1 mod vol
    Private Structure tData7
        <VBFixedArray(3)> Dim abDate() As Byte
        <VBFixedArray(3)> Dim abOpen() As Byte
        <VBFixedArray(3)> Dim abHigh() As Byte
        <VBFixedArray(3)> Dim abLow() As Byte
        <VBFixedArray(3)> Dim abClose() As Byte
        <VBFixedArray(3)> Dim abVolume() As Byte
        <VBFixedArray(3)> Dim abOpenInt() As Byte
        Public Sub Initialize()
            ReDim abDate(3)
            ReDim abOpen(3)
            ReDim abHigh(3)
            ReDim abLow(3)
            ReDim abClose(3)
            ReDim abVolume(3)
            ReDim abOpenInt(3)
        End Sub
        Public Sub ReadData(ByVal oReader As BinaryReader)
            Try
                abDate = oReader.ReadBytes(4)
                abOpen = oReader.ReadBytes(4)
                abHigh = oReader.ReadBytes(4)
                abLow = oReader.ReadBytes(4)
                abClose = oReader.ReadBytes(4)
                abVolume = oReader.ReadBytes(4)
                abOpenInt = oReader.ReadBytes(4)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
        Public Sub WriteData(ByVal oWriter As BinaryWriter)
            Try
                oWriter.Write(abDate)
                oWriter.Write(abOpen)
                oWriter.Write(abHigh)
                oWriter.Write(abLow)
                oWriter.Write(abClose)
                oWriter.Write(abVolume)
                oWriter.Write(abOpenInt)
            Catch ex As Exception
                Dim oException = ex
                modOTError.LogError(oException, Err.Number, oException.Message, False)
            End Try
        End Sub
    End Structure
    ' ******************************************************
    ' **** MODULE-LEVEL VARIABLES
    ' ******************************************************
    Dim msPath As String                   ' Current path.
    Dim mdLastDirectoryWriteTime As Date   ' Date last time the directory we're spying on was written to
    Dim mtHeader As tMasterRec1
    Dim matSymbols() As tMasterRec2
    Dim mtXHeader As tXMasterRec1
    Dim matXSymbols() As tXMasterRec2
    Dim mtEHeader As tEMasterRec1
    Dim matESymbols() As tEMasterRec2
    Dim mnNumSymbols As Integer
    Dim mbMasterHeader As Boolean
    Dim mbDataHeader As Boolean

    Public Function GetOtherFormat(ByVal sFormatName As String) As ZenveLor.INSLoadSave _
    Implements ZenveLor.INSLoadSave.GetOtherFormat
        Dim V As ZenveLor.INSLoadSave
        Dim sNativeStack As String = String.Empty

        Try
            If (StrComp(sFormatName, "CSI", vbTextCompare) = 0) Then
                V = GetCSILoadSave()
            Else
                V = Nothing
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

        Return V

    End Function

    Public Sub INSLoadSave_Initialize() Implements ZenveLor.INSLoadSave.Initialize
        Dim sNativeStack As String = String.Empty

        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Sub INSLoadSave_Terminate() Implements ZenveLor.INSLoadSave.Terminate
        Dim sNativeStack As String = String.Empty

        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ' NOTE: Symbol list update not supported in version 6.2.
    Private Sub INSLoadSave_Refresh(ByVal nSymbolType As enuSymbolType) Implements ZenveLor.INSLoadSave.Refresh

    End Sub

    ' *** VENDOR INFO SECTION ***
    Private ReadOnly Property INSLoadSave_VendorName() As String Implements ZenveLor.INSLoadSave.VendorName

        Get
            INSLoadSave_VendorName = "MetaStock"

        End Get

    End Property
    Private ReadOnly Property INSLoadSave_ReadOnly() As Boolean Implements ZenveLor.INSLoadSave.ReadOnly

        Get
            INSLoadSave_ReadOnly = True

        End Get

    End Property

    Private ReadOnly Property INSLoadSave_DirectoryBased() As Boolean Implements ZenveLor.INSLoadSave.DirectoryBased
        Get
            INSLoadSave_DirectoryBased = True

        End Get
    End Property

    Private ReadOnly Property INSLoadSave_Supports(ByVal nSymbolType As enuSymbolType, _
                                           ByVal bFuzzyAnswer As Boolean) _
                                           As Boolean _
        Implements ZenveLor.INSLoadSave.IsInstalled
        Get
            ' NOTE: Returns True for every option.
            INSLoadSave_Supports = True

        End Get
    End Property

    Private ReadOnly Property INSLoadSave_Path(ByVal sSymbol As String, _
                                       ByVal sCountry As String, _
                                       ByVal sExchange As String, _
                                       ByVal nSymbolType As enuSymbolType, _
                                       ByVal sPath As String, _
                                       ByVal nPeriodicity As enuPeriodicity, _
                                       ByVal nCompression As Short) _
                                       As String _
        Implements ZenveLor.INSLoadSave.FullPath
        ' PURPOSE: Returns symbol path by removing extra part (if any)
        '    from path specified. For MetaStock, the sPath is such that:
        '       D:\COM - the data is in D:\COM\MASTER file
        '       D:\COM\F<nnn>.MWD - data is in the specific file, not in COM master
        '    If sPath does end in .<ext>, then it means that data is in separate
        '    file.
        '    Then path we need is D:\COM\F<nnn>.MWD
        '    If path is of the form D:\COM, then path is:
        '       D:\COM\F<nnn>.DAT
        ' ARGS: for arguments explanations, see help, and INS_LoadData explanations
        Get
            Dim nIndex As Short          ' Must be short (returned from FindSymbol)
            Dim bXMaster As Boolean      ' If symbol is from X master

            ' Check if datafile has .<ext> which denotes separate file.
            SwitchToPath(sPath)
            nIndex = FindSymbol(sSymbol, bXMaster)
            If nIndex >= 0 Then
                If bXMaster Then
                    ' Data is in Fnnn.MWD
                    INSLoadSave_Path = sPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
                Else
                    ' Data is in Fnnn.DAT
                    INSLoadSave_Path = sPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
                End If
            Else ' If symbol file doesn't exist
                INSLoadSave_Path = sPath
            End If
        End Get

    End Property
    Private Function INSLoadSave_ValidPath(ByVal sPath As String) As Boolean _
    Implements ZenveLor.INSLoadSave.ValidPath
        ' PURPOSE: From user-selected route, determine if MS data exists
            Try
                If Not Directory.Exists(sPath) Then
                    INSLoadSave_ValidPath = False
                    Exit Function
                Else
                    If (SafeGetAttr(sPath) And FileAttribute.Directory) <> FileAttribute.Directory Then
                        Exit Function
                    End If
                    INSLoadSave_ValidPath = (Len(Dir(sPath & "\master", FileAttribute.Normal)) > 0) Or (Len(Dir(sPath & "\xmaster", FileAttribute.Normal)) > 0)
                End If
            Catch eX As Exception
                modOTError.Log("INSLoadSave_ValidPath: '" & sPath & "'")
                LogError(eX, Err.Number, Err.Description, True)
            End Try
    End Function
    Private Sub INSLoadSave_GetCountries(ByRef nNumCountries As Short, _
                                 ByRef asCountries() As String) _
        Implements ZenveLor.INSLoadSave.GetCountries

        nNumCountries = 0

    End Sub
    ' PURPOSE: Return list of available lists
    Private Sub INSLoadSave_GetLists(ByVal nType As enuSymbolType, _
                             ByRef lNumLists As Integer, _
                             ByRef asLists() As String) _
        Implements ZenveLor.INSLoadSave.GetLists

        ' NOTE: No need to implement.
        Err.Raise(-2147467263)

    End Sub

    ' ARGS: <same as INS_LoadData>
    Public Sub GetSymbols(ByVal sList As String, _
                          ByRef lNumSymbols As Integer, _
                          ByRef nNumFields As Short, _
                          ByRef asCaption() As String, _
                          ByRef anType() As ZenveLor.enuFieldType, _
                          ByRef avInfo(,) As Object) Implements ZenveLor.INSLoadSave.GetSymbols
        Dim sNativeStack As String = String.Empty

        Try
            SwitchToPath(sList)

            lNumSymbols = mtHeader.nNumSymbols + mtXHeader.nNumSymbols
            mnNumSymbols = lNumSymbols

            nNumFields = 4   ' Returns symbol, name, start, end
            If (lNumSymbols > 0) Then
                ReDim asCaption(0 To nNumFields - 1)
                ReDim anType(0 To nNumFields - 1)
                ReDim avInfo(0 To lNumSymbols - 1, 0 To nNumFields - 1)

                asCaption(0) = "Symbol"
                anType(0) = ZenveLor.enuFieldType.enuFieldTypeString
                asCaption(1) = "Name"
                anType(1) = ZenveLor.enuFieldType.enuFieldTypeString
                asCaption(2) = "Start"
                anType(2) = ZenveLor.enuFieldType.enuFieldTypeDate
                asCaption(3) = "End"
                anType(3) = ZenveLor.enuFieldType.enuFieldTypeDate

                Dim n As Integer
                For n = 0 To mtHeader.nNumSymbols - 1
                    avInfo(n, 0) = CString2VB(matSymbols(n).sSymbol)
                    avInfo(n, 1) = CString2VB(matSymbols(n).sName)

                    If (mtEHeader.nNumSymbols = mtHeader.nNumSymbols) Then
                        If (Not (matESymbols(n).sName = String.Empty)) Then
                            avInfo(n, 1) = CString2VB(matESymbols(n).sName)
                        End If
                    End If

                    avInfo(n, 2) = ConvertMSDate2VBDate(matSymbols(n).abStartDate)
                    avInfo(n, 3) = ConvertMSDate2VBDate(matSymbols(n).abEndDate)
                Next n
                For n = 0 To mtXHeader.nNumSymbols - 1
                    avInfo(mtHeader.nNumSymbols + n, 0) = CString2VB(matXSymbols(n).sSymbol)
                    avInfo(mtHeader.nNumSymbols + n, 1) = CString2VB(matXSymbols(n).sName)
                    avInfo(mtHeader.nNumSymbols + n, 2) = ConvertMSLongToVBDate(matXSymbols(n).lStartDate)
                    avInfo(mtHeader.nNumSymbols + n, 3) = ConvertMSLongToVBDate(matXSymbols(n).lEndDate)
                Next n
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    Private Function INSLoadSave_GetSymbolInfo(ByVal sPath As String, _
                                       ByVal sSymbol As String, _
                                       ByRef tSymbolInfo As TypeSymbolInfo) As Boolean _
       Implements ZenveLor.INSLoadSave.GetSymbolInfo

        Dim nIndex As Short
        Dim bXMaster As Boolean

        SwitchToPath(sPath)
        nIndex = FindSymbol(sSymbol, bXMaster)

        If nIndex >= 0 Then
            tSymbolInfo.sCountry = "US"

            If bXMaster Then
                tSymbolInfo.sName = CString2VB(matXSymbols(nIndex).sName)
            Else
                tSymbolInfo.sName = CString2VB(matSymbols(nIndex).sName)
            End If
            tSymbolInfo.sExchange = "N/A"
            tSymbolInfo.dStartDate = #1/1/1970#
            tSymbolInfo.dEndDate = #1/1/1970#
            tSymbolInfo.fPrevClose = 0
            tSymbolInfo.fOpen = 0
            tSymbolInfo.fhigh = 0
            tSymbolInfo.fLow = 0
            tSymbolInfo.fClose = 0
            tSymbolInfo.fVOlume = 0

            INSLoadSave_GetSymbolInfo = True
        End If

    End Function
    Private Function INSLoadSave_VendorSymbol(ByVal sOTSymbol As String, _
                                             ByVal sCountry As String, _
                                             ByVal sExchange As String, _
                                             ByVal nSymbolType As enuSymbolType) As String Implements ZenveLor.INSLoadSave.VendorSymbol

        INSLoadSave_VendorSymbol = sOTSymbol

    End Function
    '##############NOTE: pass sPath in all modules to point to Master Header's directory path########################
    Private Function INSLoadSave_LoadData(ByVal sSymbol As String, _
                                         ByVal sCountry As String, _
                                         ByVal sExchange As String, _
                                         ByVal nSymbolType As enuSymbolType, _
                                         ByVal sPath As String, _
                                         ByVal nProfileMode As enuProfileMode, _
                                         ByVal lMaxNumRec As Integer, _
                                         ByVal dMarketDate As Date, _
                                         ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short, _
                                         ByRef adDate() As Date, _
                                         ByRef afOpen() As Single, _
                                         ByRef afHigh() As Single, _
                                         ByRef afLow() As Single, _
                                         ByRef afClose() As Single, _
                                         ByRef afVolume() As Single, _
                                         ByRef afOpenInt() As Single, _
                                         ByRef dLastUpdated As Date, _
                                         ByRef dStartDateRequested As Date) _
                                         As Integer Implements ZenveLor.INSLoadSave.LoadData
        ' PURPOSE: Load mostrecent<lNumRec> records of data and return them and return
        '    the number of records actually loaded.
        '    For data of NumFields = 7, 0 mod Volume,1 mod Volume, 6 and 5, the routine
        '    must figure out ... Expensive operation
        '    NOTE NOTE: All Data loaded must have O,H,L,C,V?,O/I? !!!

        Dim bXMaster As Boolean
        Dim nIndex As Short

        If (nPeriodicity = enuPeriodicity.enuPeriodMinutes) Then
            Return 0
        End If

        SwitchToPath(sPath)

        nIndex = FindSymbol(sSymbol, bXMaster)

        If nIndex >= 0 Then
            If bXMaster Then
                INSLoadSave_LoadData = LoadData(sPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd", _
                                              matXSymbols(nIndex).nNumFields, _
                                              0, _
                                              adDate, _
                                              afOpen, _
                                              afHigh, _
                                              afLow, _
                                              afClose, _
                                              afVolume, _
                                              afOpenInt)
            Else
                INSLoadSave_LoadData = LoadData(sPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat", _
                                              matSymbols(nIndex).nNumFields, _
                                              matSymbols(nIndex).nReclen, _
                                              adDate, _
                                              afOpen, _
                                              afHigh, _
                                              afLow, _
                                              afClose, _
                                              afVolume, _
                                              afOpenInt)
            End If
        Else
            INSLoadSave_LoadData = 0
        End If

    End Function
    Private Function INSLoadSave_SaveData(ByVal sSymbol As String, _
                                         ByVal sCountry As String, _
                                         ByVal sExchange As String, _
                                         ByVal nSymbolType As enuSymbolType, _
                                         ByVal sName As String, _
                                         ByVal sPath As String, _
                                         ByVal nProfileMode As enuProfileMode, _
                                         ByVal nPeriodicity As enuPeriodicity, _
                                         ByVal nCompression As Short, _
                                         ByVal bAppend As Boolean, _
                                         ByVal lNumRec As Integer, _
                                         ByRef adDate() As Date, _
                                         ByRef afOpen() As Single, _
                                         ByRef afHigh() As Single, _
                                         ByRef afLow() As Single, _
                                         ByRef afClose() As Single, _
                                         ByRef afVolume() As Single, _
                                         ByRef afOpenInt() As Single, _
                                         ByVal nBarsToSave As Integer, _
                                         ByVal dStartDateRequested As Date) _
                                         As Integer Implements ZenveLor.INSLoadSave.SaveData
        ' PURPOSE: Save lNumRec of data to specified path

        Dim nIndex As Integer ' File num in master
        Dim bXMaster As Boolean

        If (nPeriodicity = enuPeriodicity.enuPeriodMinutes) Then
            Return -1
        End If

        ' Hmm, if the caller wants no records saved, well, what should happen?  Let's see...
        ' if (bAppend) then the caller wants to add no additional records to the file - 
        ' in other words, the caller just wants to create the file and possibly symbol
        ' entry in the master files (if it doesn't exist).  Thus, create the file,
        ' return 0.   If this fails, return failure code.   Obviously this should
        ' never happen.  If !(bAppend) then the caller wants to Delete the symbol
        ' AND file.   So, exit with success after processing completes.  If it fails,
        ' return failure code.  This should never happen.   Thus, we have as
        ' exceptions.
        If (lNumRec <= 0) Then
            If (Not bAppend) Then
                ' The purpose of saving no data with bAppend = false is
                ' to delete the symbol if it exists.
                INSLoadSave_DeleteSymbol(sSymbol, _
                                         sCountry, _
                                         sExchange, _
                                         nSymbolType, _
                                         sPath, _
                                         nProfileMode, _
                                         nPeriodicity, _
                                         nCompression, _
                                         True)
            End If

            ' if bAppend is true, then return -num records saved.
            Return lNumRec
        End If

        ' Open datafile with proper record structure, and dump lNumRec.
        ' If nIndex >= 0, return code is index of file that is input to SaveData function
        nIndex = CreateDataFile(sSymbol, _
                                sName, _
                                nPeriodicity, _
                                nCompression, _
                                sPath, _
                                adDate(0), _
                                adDate(lNumRec - 1), _
                                bXMaster)

        If bXMaster Then
            INSLoadSave_SaveData = SaveData(sPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd", _
                                          matXSymbols(nIndex).nNumFields, _
                                          0, _
                                          bAppend, _
                                          lNumRec, _
                                          adDate, _
                                          afOpen, _
                                          afHigh, _
                                          afLow, _
                                          afClose, _
                                          afVolume, _
                                          afOpenInt)
        Else
            INSLoadSave_SaveData = SaveData(sPath & "\F" & CStr(matSymbols(nIndex).nFileNum) & ".dat", _
                                          matSymbols(nIndex).nNumFields, _
                                          matSymbols(nIndex).nReclen, _
                                          bAppend, _
                                          lNumRec, _
                                          adDate, _
                                          afOpen, _
                                          afHigh, _
                                          afLow, _
                                          afClose, _
                                          afVolume, _
                                          afOpenInt)
        End If

    End Function
    Public Sub INSLoadSave_DeleteSymbol(ByVal sSymbol As String, _
                                 ByVal sCountry As String, _
                                 ByVal sExchange As String, _
                                 ByVal nSymbolType As enuSymbolType, _
                                 ByVal sPath As String, _
                                 ByVal nProfileMode As enuProfileMode, _
                                 ByVal nPeriodicity As enuPeriodicity, _
                                 ByVal nCompression As Short, _
                                 ByVal bRefresh As Boolean) _
                                 Implements ZenveLor.INSLoadSave.DeleteSymbol

        Dim nIndex As Integer, n As Integer
        Dim bXMaster As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            SwitchToPath(sPath)

            ' Find file with specified symbol in the MASTER file.
            ' NOTE: If symbol with that ticker already exists,
            ' delete it.
            nIndex = FindSymbol(sSymbol, bXMaster)
            If nIndex >= 0 Then
                If bXMaster Then
                    sPath = sPath & "\F" & matXSymbols(nIndex).nFileNum.ToString & ".mwd"
                    If Len(Dir(sPath, FileAttribute.Normal)) > 0 Then
                        Kill(sPath)
                    End If

                    ' Delete the entry in Master file.
                    For n = nIndex + 1 To mtXHeader.nNumSymbols - 1
                        matXSymbols(n - 1) = matXSymbols(n)
                    Next n

                    ' Delete one index entry.
                    mtXHeader.nNumSymbols = mtXHeader.nNumSymbols - 1

                    WriteXMasterFile()
                Else
                    sPath = sPath & "\F" & CStr(matSymbols(nIndex).nFileNum) & ".dat"
                    If Len(Dir(sPath, FileAttribute.Normal)) > 0 Then
                        Kill(sPath)
                    End If

                    ' Delete the entry in Master file.
                    For n = nIndex + 1 To mtHeader.nNumSymbols - 1
                        matSymbols(n - 1) = matSymbols(n)
                    Next n

                    ' Delete one index entry.
                    mtHeader.nNumSymbols = mtHeader.nNumSymbols - 1
                    mtHeader.nNumAllocated = mtHeader.nNumSymbols

                    WriteMasterFile()
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    Private Sub INSLoadSave_DeleteAllData(ByVal nProfileMode As enuProfileMode) Implements ZenveLor.INSLoadSave.DeleteAllData

        ' We leave the DeleteAllData function blank--again, this should not have the
        ' effect of causing the loading to be cancelled when it has not completed, possibly
        ' without the user knowing it.  Note that the previous version deleted all the
        ' files in the current directory...not a good idea.  In addition, we shouldn't just
        ' delete the files - what about the directory entries?

    End Sub

    Private Sub SwitchToPath(ByVal sPath As String)
        ' If different path, reload MASTER and MASTERX

        ' Check for a different path than current, or whether
        ' the directory has been written to behind our backs
        ' since the last time we switched to it.
        Dim bChanged As Boolean = (sPath <> msPath)
        Dim bReload As Boolean = INSLoadSave_ValidPath(sPath)
        If ((bReload) And (Not bChanged)) Then
            Dim oDirInfo As New DirectoryInfo(sPath)
            If System.DateTime.Compare(mdLastDirectoryWriteTime, oDirInfo.LastWriteTime) <> 0 Then
                bChanged = True
                mdLastDirectoryWriteTime = oDirInfo.LastWriteTime
            End If
        End If

        If (bChanged) Then

            msPath = sPath
            mtHeader.Initialize()
            mtEHeader.Initialize()
            mtXHeader.Initialize()
            ReDim matSymbols(-1)
            ReDim matXSymbols(-1)
            mtHeader.nNumAllocated = 0
            mtHeader.nNumSymbols = 0
            mtEHeader.nNumAllocated = 0
            mtEHeader.nNumSymbols = 0
            mtXHeader.nNumSymbols = 0

            If bReload Then
                LoadMasterFile(sPath)
                LoadEMasterFile(sPath)
                LoadXMasterFile(sPath)
            End If
        End If

    End Sub
    Private Sub LoadMasterFile(ByVal sPath As String)
        Dim nIndex As Integer
        Dim nNumLoaded As Short

        If Len(Dir(sPath & "\master", FileAttribute.Normal)) = 0 Then
            Exit Sub
        End If

        Dim oStream As New FileStream(msPath & "\master", FileMode.Open, FileAccess.Read)
        Dim oReader As New BinaryReader(oStream)

        mtHeader.ReadData(oReader)
        If mtHeader.nNumAllocated <= 0 Then
            ' Corrupt master file from 6.2.1
            oReader.Close()
            oStream.Close()
            Exit Sub
        End If

        ReDim matSymbols(mtHeader.nNumAllocated - 1)

        ' Read in the MASTER file.
        For nIndex = 0 To mtHeader.nNumSymbols - 1
            Try
                matSymbols(nNumLoaded).Initialize()
                matSymbols(nNumLoaded).ReadData(oReader)

                ' Make sure this master file line is pointing to 
                ' the right file number!
                If matSymbols(nNumLoaded).nFileNum > 0 Then
                    nNumLoaded += 1
                End If
            Catch ex As EndOfStreamException
                Err.Clear()
                Exit For
            End Try
        Next nIndex
        oReader.Close()
        oStream.Close()

        ' Update the master file to reflect space used by empty entries
        ' so they won't be replaced by new symbols
        If (mtHeader.nNumSymbols <> nNumLoaded) Then
            mtHeader.nNumSymbols = nNumLoaded
            mtHeader.nNumAllocated = mtHeader.nNumSymbols
            WriteMasterFile()
        End If
    End Sub
    Private Sub WriteMasterFile()
        Dim nIndex As Integer

        If mtHeader.nNumSymbols < 0 Then
            Exit Sub
        End If

        mtHeader.nNumAllocated = mtHeader.nNumSymbols

        If Directory.Exists(msPath) = False Then
            Directory.CreateDirectory(msPath)
        End If

        Dim sFilename As String = msPath & "\master"
        If File.Exists(sFilename) Then
            If (GetAttr(sFilename) And (vbReadOnly)) = vbReadOnly Then
                SetAttr(sFilename, FileAttribute.Normal)
            End If
        End If

        Dim oStream As New FileStream(sFilename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim oWriter As New BinaryWriter(oStream)
        mtHeader.WriteData(oWriter)
        For nIndex = 0 To mtHeader.nNumSymbols - 1
            matSymbols(nIndex).WriteData(oWriter)
        Next nIndex

        oWriter.Close()
        oStream.Close()

    End Sub
    Private Sub LoadEMasterFile(ByVal sPath As String)
        Dim nIndex As Integer
        Dim nNumLoaded As Short

        If Len(Dir(sPath & "\emaster", FileAttribute.Normal)) = 0 Then
            Exit Sub
        End If

        Dim oStream As New FileStream(msPath & "\emaster", FileMode.Open, FileAccess.Read)
        Dim oReader As New BinaryReader(oStream)

        mtEHeader.ReadData(oReader)
        If mtEHeader.nNumAllocated <= 0 Then
            oReader.Close()
            oStream.Close()
            Exit Sub
        End If

        ReDim matESymbols(mtEHeader.nNumSymbols - 1)

        ' Read in the EMASTER file
        '   (should have the same number of symbols as the MASTER file)
        For nIndex = 0 To mtEHeader.nNumSymbols - 1
            Try
                matESymbols(nNumLoaded).Initialize()
                matESymbols(nNumLoaded).ReadData(oReader)

                ' Make sure this master file line is pointing to 
                ' the right file number!
                If matESymbols(nNumLoaded).nFileNum > 0 Then
                    nNumLoaded += 1
                End If
            Catch ex As EndOfStreamException
                Err.Clear()
                Exit For
            End Try
        Next nIndex
        oReader.Close()
        oStream.Close()

    End Sub
    Private Sub WriteEMasterFile()
        Dim nIndex As Integer

        If mtEHeader.nNumSymbols <= 0 Then
            Exit Sub
        End If

        mtEHeader.nNumAllocated = mtEHeader.nNumSymbols

        If Directory.Exists(msPath) = False Then
            Directory.CreateDirectory(msPath)
        End If

        Dim sFilename As String = msPath & "\emaster"
        If File.Exists(sFilename) Then
            If (GetAttr(sFilename) And (vbReadOnly)) = vbReadOnly Then
                SetAttr(sFilename, FileAttribute.Normal)
            End If
        End If

        Dim oStream As New FileStream(sFilename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim oWriter As New BinaryWriter(oStream)
        mtEHeader.WriteData(oWriter)
        For nIndex = 0 To mtHeader.nNumSymbols - 1
            matESymbols(nIndex).WriteData(oWriter)
        Next nIndex

        oWriter.Close()
        oStream.Close()

    End Sub
    Private Sub LoadXMasterFile(ByVal sPath As String)
        Dim nIndex As Integer
        Dim nNumLoaded As Integer

        If Len(Dir(sPath & "\XMaster", FileAttribute.Normal)) = 0 Then
            Exit Sub
        End If

        Dim oStream As New FileStream(msPath & "\XMaster", FileMode.Open, FileAccess.Read)
        Dim oReader As New BinaryReader(oStream)

        mtXHeader.ReadData(oReader)

        ' The header count cannot exceed the number of records present in the file.
        Dim lMaxRecs As Long = (oStream.Length - MASTERX_REC_SIZE) \ MASTERX_REC_SIZE
        If mtXHeader.nNumSymbols > lMaxRecs Then
            mtXHeader.nNumSymbols = CInt(Math.Max(lMaxRecs, 0))
        End If

        If mtXHeader.nNumSymbols <= 0 Then
            oReader.Close()
            oStream.Close()
            Exit Sub
        End If

        ReDim matXSymbols(mtXHeader.nNumSymbols - 1)

        ' Read in the MASTERX file.
        '   (the n number of MASTERX records is a total number - it does not need to be accurate)
        For nIndex = 0 To mtXHeader.nNumSymbols - 1
            matXSymbols(nNumLoaded).Initialize()
            matXSymbols(nNumLoaded).ReadData(oReader)

            ' Make sure this master file line is pointing to 
            ' the right file number!
            If matXSymbols(nNumLoaded).nFileNum > 0 Then
                nNumLoaded += 1
            End If
        Next nIndex
        oReader.Close()
        oStream.Close()

        ' Update the master file to reflect space used by empty entries
        ' so they won't be replaced by new symbols
        If (mtXHeader.nNumSymbols <> nNumLoaded) Then
            mtXHeader.nNumSymbols = nNumLoaded
            WriteXMasterFile()
        End If
    End Sub
    Private Sub WriteXMasterFile()
        Dim nIndex As Integer

        If mtXHeader.nNumSymbols < 0 Then
            Exit Sub
        End If

        If Directory.Exists(msPath) = False Then
            Directory.CreateDirectory(msPath)
        End If

        Dim sFilename As String = msPath & "\xmaster"
        If File.Exists(sFilename) Then
            If (GetAttr(sFilename) And (vbReadOnly)) = vbReadOnly Then
                SetAttr(sFilename, FileAttribute.Normal)
            End If
        End If

        Dim oStream As New FileStream(sFilename, FileMode.Open, FileAccess.ReadWrite)
        Dim oWriter As New BinaryWriter(oStream)

        mtXHeader.WriteData(oWriter)
        For nIndex = 0 To mtXHeader.nNumSymbols - 1
            matXSymbols(nIndex).WriteData(oWriter)
        Next nIndex

        oWriter.Close()
        oStream.Close()

    End Sub
    Public Sub WriteSingleMasterRecord(ByVal nIndex As Integer)
        ' PURPOSE: This function will only be used to toggle
        ' the flag byte of a symbol from 32->0 and 0->32
        Dim sNativeStack As String = String.Empty

        Try
            If mtHeader.nNumSymbols <= 0 Then
                Exit Sub
            End If

            If Directory.Exists(msPath) = False Then
                Directory.CreateDirectory(msPath)
            End If

            Dim sFilename As String = msPath & "\master"
            If File.Exists(sFilename) Then
                If (GetAttr(sFilename) And (vbReadOnly)) = vbReadOnly Then
                    SetAttr(sFilename, FileAttribute.Normal)
                End If
            End If

            ' Get a file handle
            Dim oStream As New FileStream(sFilename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim oWriter As New BinaryWriter(oStream)

            ' Save only that record number
            WriteSingleMasterRecord(oWriter, nIndex)

            ' Release the handle
            oWriter.Close()
            oStream.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    Private Sub WriteSingleMasterRecord(ByVal oWriter As BinaryWriter, _
                                        ByVal nIndex As Integer)
        Dim lOffset As Integer

        If (Not mbMasterHeader) Then
            Exit Sub
        End If
        mtHeader.WriteData(oWriter)

        lOffset = MASTER_REC_SIZE + (((nIndex) * MASTER_REC_SIZE))
        oWriter.Seek(lOffset, SeekOrigin.Begin)
        matSymbols(nIndex).WriteData(oWriter)

        mbMasterHeader = False

    End Sub
    Public Sub WriteSingleXMasterRecord(ByVal nIndex As Integer)
        ' PURPOSE: This function will only be used to change the start and end dates
        Dim sNativeStack As String = String.Empty

        Try
            If mtXHeader.nNumSymbols <= 0 Then
                Exit Sub
            End If

            If Directory.Exists(msPath) = False Then
                Directory.CreateDirectory(msPath)
            End If

            Dim sFilename As String = msPath & "\xmaster"
            If File.Exists(sFilename) Then
                If (GetAttr(sFilename) And (vbReadOnly)) = vbReadOnly Then
                    SetAttr(sFilename, FileAttribute.Normal)
                End If
            End If

            ' Get a file handle
            Dim oStream As New FileStream(sFilename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            Dim oWriter As New BinaryWriter(oStream)

            ' Save only 1 record
            WriteSingleXMasterRecord(oWriter, nIndex)

            ' Release the handle
            oWriter.Close()
            oStream.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    Private Sub WriteSingleXMasterRecord(ByVal oWriter As BinaryWriter, _
                                         ByVal nIndex As Integer)
        Dim lOffset As Integer

        If (Not mbMasterHeader) Then
            Exit Sub
        End If

        mtXHeader.WriteData(oWriter)
        lOffset = (MASTERX_REC_SIZE + ((nIndex) * MASTERX_REC_SIZE))
        oWriter.Seek(lOffset, SeekOrigin.Begin)
        matXSymbols(nIndex).WriteData(oWriter)

        mbMasterHeader = False

    End Sub
    Private Function LoadData(ByVal sPath As String, _
                              ByVal nNumFields As Short, _
                              ByVal nRecSize As Short, _
                              ByRef adDate() As Date, _
                              ByRef afOpen() As Single, _
                              ByRef afHigh() As Single, _
                              ByRef afLow() As Single, _
                              ByRef afClose() As Single, _
                              ByRef afVolume() As Single, _
                              ByRef afOpenInt() As Single) _
                              As Short

        ' PURPOSE: Function governing the loading of data for different
        ' num fields (e.g., using different recs)

        Select Case nNumFields
            Case 7, 127
                LoadData = LoadDataNumFields7(sPath, nRecSize, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            Case 6, 63
                LoadData = LoadDataNumFields6(sPath, nRecSize, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            Case 5, 31
                LoadData = LoadDataNumFields5(sPath, nRecSize, adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            Case Else
                modOTError.Log("CLSMetaStock_LoadData: Unknown number of fields: " & CStr(nNumFields))
                LoadData = 0
        End Select

    End Function
    Public Function LoadDataArray(ByVal nIndex As Integer, _
                                  ByVal bXmaster As Boolean, _
                                  ByRef adDate() As Date, _
                                  ByRef afOpen() As Single, _
                                  ByRef afHigh() As Single, _
                                  ByRef afLow() As Single, _
                                  ByRef afClose() As Single, _
                                  ByRef afVolume() As Single, _
                                  ByRef afOpenInt() As Single) _
                                  As Integer
        ' PURPOSE: Load the weekly/daily info from specified array and indexes
        '   in mtSymbols and mtXSymbols arrays.
        Dim nNumFields As Integer, sFileName As String
        Dim sNativeStack As String = String.Empty

        Try
            If nIndex = -1 Then
                Return -1
            End If

            GetFileNameAndNumFields(nIndex, bXmaster, sFileName, nNumFields)

            LoadDataArray = LoadData(sFileName, _
                           nNumFields, _
                           0, _
                           adDate, _
                           afOpen, _
                           afHigh, _
                           afLow, _
                           afClose, _
                           afVolume, _
                           afOpenInt)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Private Function SaveData(ByVal sPath As String, _
                              ByVal nNumFields As Short, _
                              ByVal nRecSize As Short, _
                              ByVal bAppend As Boolean, _
                              ByVal lNumRec As Integer, _
                              ByRef adDate() As Date, _
                              ByRef afOpen() As Single, _
                              ByRef afHigh() As Single, _
                              ByRef afLow() As Single, _
                              ByRef afClose() As Single, _
                              ByRef afVolume() As Single, _
                              ByRef afOpenInt() As Single) _
                              As Short

        ' PURPOSE: Function governing the saving of data for different
        ' num fields (e.g., using different recs)


        Select Case nNumFields
            Case 7, 127
                SaveData = SaveDataNumFields7(sPath, nRecSize, bAppend, CShort(lNumRec), adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            Case 6, 63
                SaveData = SaveDataNumFields6(sPath, nRecSize, bAppend, CShort(lNumRec), adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            Case 5, 31
                SaveData = SaveDataNumFields5(sPath, nRecSize, bAppend, CShort(lNumRec), adDate, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt)
            Case Else
                modOTError.Log("CLSMetaStock_SaveData: Unknown number of fields: " & CStr(nNumFields))
                SaveData = -1
        End Select


    End Function
    Public Function SaveRecArray(ByVal nIndex As Integer, _
                                 ByVal bXmaster As Boolean, _
                                 ByVal bAppend As Boolean, _
                                 ByVal lNumRec As Integer, _
                                 ByRef adDate() As Date, _
                                 ByRef afOpen() As Single, _
                                 ByRef afHigh() As Single, _
                                 ByRef afLow() As Single, _
                                 ByRef afClose() As Single, _
                                 ByRef afVolume() As Single, _
                                 ByRef afOpenInt() As Single) _
                                 As Short
        ' PURPOSE: Save the weekly/daily info from specified array and indexes
        '   in mtSymbols and mtXSymbols arrays
        Dim nNumFields As Integer, sFileName As String
        Dim sNativeStack As String = String.Empty

        Try
            If nIndex = -1 Then
                Return -1
            End If

            GetFileNameAndNumFields(nIndex, bXmaster, sFileName, nNumFields)

            SaveRecArray = SaveData(sFileName, _
                           nNumFields, _
                           0, _
                           bAppend, _
                           lNumRec, _
                           adDate, _
                           afOpen, _
                           afHigh, _
                           afLow, _
                           afClose, _
                           afVolume, _
                           afOpenInt)

            ' SQL BUG FIX-VER6.0 9/8/97
            ' Need to change master file end date here.
            UpdateStartEndDate(adDate, nIndex, bXmaster)

            ' Update specific master file.
            If bXmaster Then
                WriteSingleXMasterRecord(nIndex)
            Else

                WriteSingleMasterRecord(nIndex)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    Private Sub GetFileNameAndNumFields(ByVal nIndex As Integer, _
                                        ByVal bXMaster As Boolean, _
                                        ByRef sFileName As String, _
                                        ByRef nNumField As Integer)
        ' PURPOSE: Helper function for getting file name and NumFields

        If bXMaster Then
            sFileName = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
            nNumField = matXSymbols(nIndex).nNumFields
        Else
            sFileName = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
            nNumField = matSymbols(nIndex).nNumFields
        End If

    End Sub
    Private Function LoadDataNumFields7(ByVal sPath As String, _
                                        ByVal nRecSize As Short, _
                                        ByRef adDate() As Date, _
                                        ByRef afOpen() As Single, _
                                        ByRef afHigh() As Single, _
                                        ByRef afLow() As Single, _
                                        ByRef afClose() As Single, _
                                        ByRef afVolume() As Single, _
                                        ByRef afOpenInt() As Single) _
                                          As Short
        ' PURPOSE: Function takes datapath and arrayname, and loads into array

        Dim n As Integer, m As Integer
        Dim tHeader As tDataHeader7
        Dim tRecord As tData7
        Dim oReader As BinaryReader
        Dim oStream As FileStream

        tHeader.Initialize()
        tRecord.Initialize()

        ' Check if file exists
        If FileExists(sPath) = False Then
            Return (0)
        End If

        If nRecSize = 0 Then
            nRecSize = 28     'Size of REC WITH volume
        End If

        ' Assign to tHeader, nNumRec
        oStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream)

        tHeader.ReadData(oReader)
        If tHeader.nNumRec = 0 Then
            Return 0
        End If

        m = tHeader.nNumRec - 1

        ' If > 0 records, assign to arrays.
        If (m > 0) Then
            ReDim adDate(m - 1)
            ReDim afOpen(m - 1)
            ReDim afHigh(m - 1)
            ReDim afLow(m - 1)
            ReDim afClose(m - 1)
            ReDim afVolume(m - 1)
            ReDim afOpenInt(m - 1)
            For n = 0 To m - 1
                ' Return what we could if there is a problem
                ' reading the file
                If (oReader.BaseStream.Position >= oReader.BaseStream.Length) Then
                    Exit For
                End If

                tRecord.ReadData(oReader)
                adDate(n) = ConvertMSDate2VBDate(tRecord.abDate)
                afOpen(n) = ConvertMSBin2Float(tRecord.abOpen(0))
                afHigh(n) = ConvertMSBin2Float(tRecord.abHigh(0))
                afLow(n) = ConvertMSBin2Float(tRecord.abLow(0))
                afClose(n) = ConvertMSBin2Float(tRecord.abClose(0))
                afVolume(n) = ConvertMSBin2Float(tRecord.abVolume(0))
                afOpenInt(n) = ConvertMSBin2Float(tRecord.abOpenInt(0))
            Next n
        End If

        oReader.Close()
        oStream.Close()

        If (n < m) Then
            ReDim Preserve adDate(n - 1)
            ReDim Preserve afOpen(n - 1)
            ReDim Preserve afHigh(n - 1)
            ReDim Preserve afLow(n - 1)
            ReDim Preserve afClose(n - 1)
            ReDim Preserve afVolume(n - 1)
            ReDim Preserve afOpenInt(n - 1)
            m = n
        End If

        ' Return number loaded.
        LoadDataNumFields7 = CShort(m)

    End Function
    Private Function SaveDataNumFields7(ByVal sPath As String, _
                                        ByVal nRecSize As Short, _
                                        ByVal bAppend As Boolean, _
                                        ByVal nNumRec As Short, _
                                        ByRef adDate() As Date, _
                                        ByRef afOpen() As Single, _
                                        ByRef afHigh() As Single, _
                                        ByRef afLow() As Single, _
                                        ByRef afClose() As Single, _
                                        ByRef afVolume() As Single, _
                                        ByRef afOpenInt() As Single) _
                                          As Short
        ' PURPOSE: Save record depending on NumFields

        Dim n As Integer, m As Integer, lOffset As Integer
        Dim tHeader As tDataHeader7
        Dim tRecord As tData7
        Dim oReader As BinaryReader
        Dim oStream As FileStream
        Dim oWriter As BinaryWriter
        Dim dExistingRecDate As System.DateTime

        tHeader.Initialize()
        tRecord.Initialize()

        If nRecSize = 0 Then
            nRecSize = 28     'Size of REC WITH volume
        End If

        GetReaderWriter(sPath, oStream, oReader, oWriter)

        If bAppend Then
            tHeader.ReadData(oReader)

            ' Get the first record in the file that needs to be matched
            For n = CShort(tHeader.nNumRec - 1) To 1 Step -1
                ' read the n-th record
                lOffset = CInt(TIIf((nRecSize * n) <= (oReader.BaseStream.Length - nRecSize), CLng(nRecSize * n), oReader.BaseStream.Length - nRecSize))
                oReader.BaseStream.Position = (nRecSize * n)
                tRecord.ReadData(oReader)

                dExistingRecDate = ConvertMSDate2VBDate(tRecord.abDate)
                If (adDate(0) >= dExistingRecDate) Then
                    ' an update or an insert
                    m = n - 1 + TIIf(adDate(0) > dExistingRecDate, 1, 0)
                    Exit For
                End If
            Next n
        End If
        ' m has the index in File, where to insert the array
        ' n has the offset of the last record in the file

        ' Set up fields of tHeader
        tHeader.nNumRec = m + nNumRec + 1

        ' Write header.
        oWriter.Seek(0, SeekOrigin.Begin)
        tHeader.WriteData(oWriter)

        lOffset = (nRecSize) + (m * nRecSize)
        oWriter.Seek(lOffset, SeekOrigin.Begin)

        For n = 0 To nNumRec - 1
            ' scroll array, inserting records.  "m" is the start location.
            ConvertVBDate2MSDate(adDate(n), tRecord.abDate)
            ConvertFloat2MSBin(afOpen(n), tRecord.abOpen(0))
            ConvertFloat2MSBin(afHigh(n), tRecord.abHigh(0))
            ConvertFloat2MSBin(afLow(n), tRecord.abLow(0))
            ConvertFloat2MSBin(afClose(n), tRecord.abClose(0))
            ConvertFloat2MSBin(afVolume(n), tRecord.abVolume(0))
            ConvertFloat2MSBin(afOpenInt(n), tRecord.abOpenInt(0))
            tRecord.WriteData(oWriter)
        Next n

        oReader.Close()
        oWriter.Close()
        oStream.Close()

        ' Return number of records in array saved.
        SaveDataNumFields7 = nNumRec

    End Function
    Private Function LoadDataNumFields6(ByVal sPath As String, _
                                        ByVal nRecSize As Short, _
                                        ByRef adDate() As Date, _
                                        ByRef afOpen() As Single, _
                                        ByRef afHigh() As Single, _
                                        ByRef afLow() As Single, _
                                        ByRef afClose() As Single, _
                                        ByRef afVolume() As Single, _
                                        ByRef afOpenInt() As Single) _
                                      As Short
        ' PURPOSE: Function takes datapath and arrayname, and loads into array

        ' NOTE: Open, Close, High, Low are guaranteed loaded.  Volume
        '   and Open Int may or may not be.

        Dim n As Short, m As Short
        Dim tHeader As tDataHeader6
        Dim tRecord As tData6

        Dim oReader As BinaryReader
        Dim oStream As FileStream

        tHeader.Initialize()
        tRecord.Initialize()

        ' Check if file exists
        If FileExists(sPath) = False Then
            Return (0)
        End If

        If nRecSize = 0 Then
            nRecSize = 24   'Num Fields=6
        End If

        oStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream)

        ' Assign to tHeader, nNumRec
        tHeader.ReadData(oReader)
        If tHeader.nNumRec = 0 Then
            Return 0
        End If

        m = tHeader.nNumRec - 1

        ' If > 0 records, assign to arrays.
        If (m > 0) Then
            ReDim adDate(m - 1)
            ReDim afOpen(m - 1)
            ReDim afHigh(m - 1)
            ReDim afLow(m - 1)
            ReDim afClose(m - 1)
            ReDim afVolume(m - 1)
            ReDim afOpenInt(m - 1)

            For n = 0 To m - 1
                ' Return what we could if there is a problem
                ' reading the file
                If (oReader.BaseStream.Position >= oReader.BaseStream.Length) Then
                    Exit For
                End If

                tRecord.ReadData(oReader)
                adDate(n) = ConvertMSDate2VBDate(tRecord.abDate)
                afOpen(n) = ConvertMSBin2Float(tRecord.abOpen(0))
                afHigh(n) = ConvertMSBin2Float(tRecord.abHigh(0))
                afLow(n) = ConvertMSBin2Float(tRecord.abLow(0))
                afClose(n) = ConvertMSBin2Float(tRecord.abClose(0))
                afVolume(n) = ConvertMSBin2Float(tRecord.abVolume(0))

            Next n
        End If

        oReader.Close()
        oStream.Close()

        If (n < m) Then
            ReDim Preserve adDate(n - 1)
            ReDim Preserve afOpen(n - 1)
            ReDim Preserve afHigh(n - 1)
            ReDim Preserve afLow(n - 1)
            ReDim Preserve afClose(n - 1)
            ReDim Preserve afVolume(n - 1)
            ReDim Preserve afOpenInt(n - 1)
            m = n
        End If

        ' Return number loaded.
        LoadDataNumFields6 = m

    End Function
    Private Function SaveDataNumFields6(ByVal sPath As String, _
                                        ByVal nRecSize As Short, _
                                        ByVal bAppend As Boolean, _
                                        ByVal nNumRec As Short, _
                                        ByRef adDate() As Date, _
                                        ByRef afOpen() As Single, _
                                        ByRef afHigh() As Single, _
                                        ByRef afLow() As Single, _
                                        ByRef afClose() As Single, _
                                        ByRef afVolume() As Single, _
                                        ByRef afOpenInt() As Single) _
                                          As Short
        ' PURPOSE: Save record depending on NumFields

        Dim n As Integer, m As Integer
        Dim lOffset As Integer
        Dim tHeader As tDataHeader6
        Dim tRecord As tData6

        Dim oReader As BinaryReader
        Dim oStream As FileStream
        Dim oWriter As BinaryWriter
        Dim dExistingRecDate As System.DateTime

        tHeader.Initialize()
        tRecord.Initialize()

        If nRecSize = 0 Then
            nRecSize = 24   'Num Fields=6
        End If

        GetReaderWriter(sPath, oStream, oReader, oWriter)

        If bAppend Then
            tHeader.ReadData(oReader)

            ' Get the first record in the file that needs to be matched
            For n = (tHeader.nNumRec - 1) To 1 Step -1
                ' read the n-th record
                lOffset = CInt(TIIf((nRecSize * n) <= (oReader.BaseStream.Length - nRecSize), CLng(nRecSize * n), oReader.BaseStream.Length - nRecSize))
                oReader.BaseStream.Position = (nRecSize * n)
                tRecord.ReadData(oReader)

                dExistingRecDate = ConvertMSDate2VBDate(tRecord.abDate)
                If (adDate(0) >= dExistingRecDate) Then
                    ' an update or an insert
                    m = n - 1 + CShort(IIf(adDate(0) > dExistingRecDate, 1, 0))
                    Exit For
                End If
            Next n
        End If
        ' m has the index in File, where to insert the array
        ' n has the offset of the last record in the file

        ' Set up fields of tHeader
        tHeader.nNumRec = m + nNumRec + 1

        ' Write header.
        oWriter.Seek(0, SeekOrigin.Begin)
        tHeader.WriteData(oWriter)

        lOffset = (nRecSize) + (m * nRecSize)
        oWriter.Seek(lOffset, SeekOrigin.Begin)
        For n = 0 To nNumRec - 1
            ' scroll array, inserting records.  "m" is the start location.
            ConvertVBDate2MSDate(adDate(n), tRecord.abDate)
            ConvertFloat2MSBin(afOpen(n), tRecord.abOpen(0))
            ConvertFloat2MSBin(afHigh(n), tRecord.abHigh(0))
            ConvertFloat2MSBin(afLow(n), tRecord.abLow(0))
            ConvertFloat2MSBin(afClose(n), tRecord.abClose(0))
            ConvertFloat2MSBin(afVolume(n), tRecord.abVolume(0))
            tRecord.WriteData(oWriter)
        Next n

        oReader.Close()
        oWriter.Close()
        oStream.Close()

        ' Return number of records in array saved.
        SaveDataNumFields6 = nNumRec

    End Function
    Private Function LoadDataNumFields5(ByVal sPath As String, _
                                        ByVal nRecSize As Short, _
                                        ByRef adDate() As Date, _
                                        ByRef afOpen() As Single, _
                                        ByRef afHigh() As Single, _
                                        ByRef afLow() As Single, _
                                        ByRef afClose() As Single, _
                                        ByRef afVolume() As Single, _
                                        ByRef afOpenInt() As Single) _
                                        As Short
        ' PURPOSE: Function takes datapath and arrayname, and loads into array

        Dim n As Short, m As Short
        Dim tHeader As tDataHeader5
        Dim tRecord As tData5

        Dim oReader As BinaryReader
        Dim oStream As FileStream

        tHeader.Initialize()
        tRecord.Initialize()

        ' Check if file exists
        If FileExists(sPath) = False Then Return (0)

        If nRecSize = 0 Then
            nRecSize = 20   'Num Fields=5
        End If

        oStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream)

        ' Assign to tHeader, nNumRec
        tHeader.ReadData(oReader)
        If tHeader.nNumRec = 0 Then
            Return 0
        End If

        m = tHeader.nNumRec - 1

        ' If > 0 records, assign to arrays.
        If (m > 0) Then
            ReDim adDate(m - 1)
            ReDim afOpen(m - 1)
            ReDim afHigh(m - 1)
            ReDim afLow(m - 1)
            ReDim afClose(m - 1)
            ReDim afVolume(m - 1)
            ReDim afOpenInt(m - 1)

            For n = 0 To m - 1
                ' Return what we could if there is a problem
                ' reading the file
                If (oReader.BaseStream.Position >= oReader.BaseStream.Length) Then
                    Exit For
                End If

                tRecord.ReadData(oReader)
                adDate(n) = ConvertMSDate2VBDate(tRecord.abDate)

                afHigh(n) = ConvertMSBin2Float(tRecord.abHigh(0))
                afLow(n) = ConvertMSBin2Float(tRecord.abLow(0))
                afClose(n) = ConvertMSBin2Float(tRecord.abClose(0))
                afVolume(n) = ConvertMSBin2Float(tRecord.abVolume(0))

                ' MS file has no open price, so the open is set to the close
                afOpen(n) = afClose(n)
            Next n
        End If

        oReader.Close()
        oStream.Close()


        If (n < m) Then
            ReDim Preserve adDate(n - 1)
            ReDim Preserve afOpen(n - 1)
            ReDim Preserve afHigh(n - 1)
            ReDim Preserve afLow(n - 1)
            ReDim Preserve afClose(n - 1)
            ReDim Preserve afVolume(n - 1)
            ReDim Preserve afOpenInt(n - 1)
            m = n
        End If

        ' Return number loaded.
        LoadDataNumFields5 = m

    End Function
    Private Function SaveDataNumFields5(ByVal sPath As String, _
                                        ByVal nRecSize As Short, _
                                        ByVal bAppend As Boolean, _
                                        ByVal nNumRec As Short, _
                                        ByRef adDate() As Date, _
                                        ByRef afOpen() As Single, _
                                        ByRef afHigh() As Single, _
                                        ByRef afLow() As Single, _
                                        ByRef afClose() As Single, _
                                        ByRef afVolume() As Single, _
                                        ByRef afOpenInt() As Single) _
                                        As Short
        ' PURPOSE: Save record depending on NumFields

        Dim n As Integer, m As Integer
        Dim lOffset As Integer
        Dim tHeader As tDataHeader5
        Dim tRecord As tData5

        Dim oReader As BinaryReader
        Dim oStream As FileStream
        Dim oWriter As BinaryWriter
        Dim dExistingRecDate As System.DateTime

        tHeader.Initialize()
        tRecord.Initialize()

        If nRecSize = 0 Then
            nRecSize = 20   'Num Fields=5
        End If

        GetReaderWriter(sPath, oStream, oReader, oWriter)

        If bAppend Then
            tHeader.ReadData(oReader)

            ' Get the first record in the file that needs to be matched
            For n = (tHeader.nNumRec - 1) To 1 Step -1
                ' read the n-th record
                lOffset = CInt(TIIf((nRecSize * n) <= (oReader.BaseStream.Length - nRecSize), CLng(nRecSize * n), oReader.BaseStream.Length - nRecSize))
                oReader.BaseStream.Position = (nRecSize * n)
                tRecord.ReadData(oReader)

                dExistingRecDate = ConvertMSDate2VBDate(tRecord.abDate)
                If (adDate(0) >= dExistingRecDate) Then
                    ' an update or an insert
                    m = n - 1 + CShort(IIf(adDate(0) > dExistingRecDate, 1, 0))
                    Exit For
                End If
            Next n
        End If
        ' m has the index in File, where to insert the array
        ' n has the offset of the last record in the file

        ' Set up fields of tHeader
        tHeader.nNumRec = m + nNumRec + 1

        ' Write header.
        oWriter.Seek(0, SeekOrigin.Begin)
        tHeader.WriteData(oWriter)

        lOffset = (nRecSize) + (m * nRecSize)
        oWriter.Seek(lOffset, SeekOrigin.Begin)

        For n = 0 To nNumRec - 1
            ' scroll array, inserting records.  "m" is the start location.
            ConvertVBDate2MSDate(adDate(n), tRecord.abDate)
            ConvertFloat2MSBin(afHigh(n), tRecord.abHigh(0))
            ConvertFloat2MSBin(afLow(n), tRecord.abLow(0))
            ConvertFloat2MSBin(afClose(n), tRecord.abClose(0))
            ConvertFloat2MSBin(afVolume(n), tRecord.abVolume(0))
            tRecord.WriteData(oWriter)
        Next n

        oReader.Close()
        oWriter.Close()
        oStream.Close()

        ' Return number of records in array saved.
        SaveDataNumFields5 = nNumRec

    End Function
    Public Function FindSymbol(ByVal sSymbol As String, _
                               ByRef bXMaster As Boolean) _
                               As Short
        ' ARGS: bXMaster is set to true or false depending on whether Symbol found in
        '    XMaster or Master files

        Dim n As Short
        Dim sTemp As String
        Dim sNativeStack As String = String.Empty

        Try
            FindSymbol = -1

            For n = 0 To mtHeader.nNumSymbols - 1
                sTemp = CString2VB(matSymbols(n).sSymbol)
                If StrComp(sTemp, sSymbol, vbTextCompare) = 0 Then
                    FindSymbol = n
                    Exit Function
                End If
            Next n

            For n = 0 To mtXHeader.nNumSymbols - 1
                sTemp = CString2VB(matXSymbols(n).sSymbol)
                If StrComp(sTemp, sSymbol, vbTextCompare) = 0 Then
                    FindSymbol = n
                    bXMaster = True
                    Exit For
                End If
            Next n
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    Private Function CreateSymbol(ByVal sSymbol As String, _
                                  ByVal sName As String, _
                                  ByVal nPeriodicity As enuPeriodicity, _
                                  ByVal nCompression As Short, _
                                  ByRef bXMaster As Boolean) _
                                  As Integer

        ' ARGS: Returns index of symbol in file system, set bXMaster to 1 if
        '   symbol if MASTERX-based file

        Dim bLegitFileNum() As Boolean
        Dim n As Integer

        CreateSymbol = -1

        ' To preserve space, first try to create as "short" a symbol as possible.
        If mtHeader.nNumSymbols < MS_MAXFILES Then
            ' Initialize bLegitFileNum.
            ReDim bLegitFileNum(MS_MAXFILES)

            ' NOTE: bLegitFileNum is index to file number,
            ' True value for a file num indicates it is currrently in use.
            For n = 0 To mtHeader.nNumSymbols - 1
                If matSymbols(n).nFileNum > 0 And matSymbols(n).nFileNum <= MS_MAXFILES Then
                    bLegitFileNum(matSymbols(n).nFileNum) = True
                End If
            Next n
            For n = 1 To MS_MAXFILES   'num files indexed 1 to 255
                If bLegitFileNum(n) = False Then
                    bXMaster = False
                    CreateSymbol = CreateSymbolEx(n, sSymbol, sName, nPeriodicity, nCompression)
                    Exit Function
                End If
            Next n

        End If

        If mtXHeader.nNumSymbols < MS_MAXFILESX Then
            ReDim bLegitFileNum(MS_MAXFILESX)

            ' Now see if there's a free file number in MASTERX file.
            ' NOTE: n is file number for all!
            For n = 0 To mtXHeader.nNumSymbols - 1
                ' Note: lslot is index to file number,
                ' True value for lSlot indicates it is currrently in use.
                Dim lSlot As Short

                ' File numbers start at 256 for MASTERX
                lSlot = matXSymbols(n).nFileNum - MS_MAXFILES
                If lSlot > 0 And lSlot <= MS_MAXFILESX Then
                    bLegitFileNum(lSlot) = True
                End If
            Next n

            For n = 1 To MS_MAXFILESX     'num files indexed 1 to MS_MAXFILESX
                If bLegitFileNum(n) = False Then
                    bXMaster = True
                    CreateSymbol = CreateXSymbol(n + MS_MAXFILES, sSymbol, sName, nPeriodicity, nCompression)

                    Exit For
                End If
            Next n
        End If

    End Function
    Private Function CreateSymbolEx(ByVal nFileNum As Integer, _
                                    ByVal sSymbol As String, _
                                    ByVal sName As String, _
                                    ByVal nPeriodicity As enuPeriodicity, _
                                    ByVal nCompression As Short) _
                                    As Short
        ' Creates a symbol in MASTER file

        mtHeader.nNumSymbols = mtHeader.nNumSymbols + 1
        mtHeader.nNumAllocated = mtHeader.nNumSymbols
        ' Dynamic allocation of Master records for v5.4.1.
        If (mtHeader.nNumSymbols > matSymbols.Length) Then
            ReDim Preserve matSymbols(mtHeader.nNumSymbols + 1000)
        End If
        With matSymbols(mtHeader.nNumSymbols - 1)
            ' Initialize field
            .Initialize()

            .nFileNum = CByte(nFileNum)    '1 byte (PTR)
            .x1a = 101       '1 byte (x65=Index to beginning of symbol area)
            .x1b = 32        '1 byte
            ' VERSION 3.2
            ' Changed the following field to ZIP.  This opens the possibility
            ' of longer symbols in the future.
            .nReclen = 0     '1 byte
            .nNumFields = 7  '1 byte
            .x2a = 0         '1 byte
            .x2b = 32        '1 byte
            .sName = sName   '16 bytes: Name of the file...
            .z1 = 0          '1 byte (ZERO)
            .x3 = 0          '1 byte (ZERO)
            ConvertVBDate2MSDate(Today, .abStartDate) '4 bytes: Start of week date.
            ConvertVBDate2MSDate(Today, .abEndDate)   '4 bytes: End of week date.
            .sPeriod = IIf(nPeriodicity = enuPeriodicity.enuPeriodWeekly, "W", "D") '1 byte: Indicates if per
            .x4 = 0          '1 byte: Always 0
            .x5 = 0          '1 byte: 23=nDaily; 39=nWeekly
            .sSymbol = sSymbol '14 bytes
            .z2 = 0          '1 byte:
            '   If the max len of symbol is not 16, then z2 (1 byte = 08) precedes the
            '   first "hole" in the symbol string AFTER the last CHR(0).
            '   VERSION 3.2: Changed .z2 from 1 to 0 because symbol len > 11 buggy
            '   (using MaxLenSymbol instead of (6+4) (could have up to 10+4)).
            .nFlag = 32      '1 byte nFlag = 32 for active, 0 for deleted rec.
            .x6 = 0          '1 byte: Always 0
        End With
        CreateSymbolEx = CShort(mtHeader.nNumSymbols - 1)

    End Function
    Private Function CreateXSymbol(ByVal nFileNum As Integer, _
                                   ByVal sSymbol As String, _
                                   ByVal sName As String, _
                                   ByVal nPeriodicity As enuPeriodicity, _
                                   ByVal nCompression As Short) _
                                   As Integer

        ' PURPOSE: Create a symbol in the MASTERX file.
        ' Args: nFileNum: This is the index into the symbols but NOT into the xsymbols

        mtXHeader.nNumSymbols = mtXHeader.nNumSymbols + 1
        ' Dynamic allocation of Master records for v5.4.1.
        If (mtXHeader.nNumSymbols > matXSymbols.Length) Then
            ReDim Preserve matXSymbols(mtXHeader.nNumSymbols + 1000)
        End If
        With matXSymbols(mtXHeader.nNumSymbols - 1)
            ' Initialize field
            .Initialize()

            .nFileNum = CShort(nFileNum)
            .nNumFields = 7
            .sName = sName
            .lStartDate = ConvertVBDate2MSLongEx(Today)
            .lEndDate = .lStartDate
            .sPeriod = IIf(nPeriodicity = enuPeriodicity.enuPeriodWeekly, "W", "D")
            .sSymbol = sSymbol
            .sName = sName
        End With
        CreateXSymbol = CInt(mtXHeader.nNumSymbols - 1)

    End Function
    Private Sub ConvertVBDate2MSDate(ByVal dDate As Date, ByRef abData() As Byte)
        ' Stores the VB Date in MS binary format as (Year - 1900) * 10000 + Month * 100 + Day.
        ' NOTE: ConvertFloat2MSBin expects a Single input.  16389010.0 is NOT
        ' the same as int(16389010) when used as a lFloat parm- the program crashes.
        ConvertFloat2MSBin(ConvertVBDate2MSLong(dDate), abData(0))

    End Sub
    Private Function ConvertVBDate2MSLong(ByVal dDate As Date) As Integer
        ' Dates are stored with the year relative to 1900.
        ConvertVBDate2MSLong = 10000 * (dDate.Year - 1900) + _
                               100 * dDate.Month + _
                               dDate.Day

    End Function
    Private Function ConvertVBDate2MSLongEx(ByVal dDate As Date) As Integer
        ' Dates are stored with the full year (MASTERX format).
        ConvertVBDate2MSLongEx = 10000 * (dDate.Year) + _
                               100 * dDate.Month + _
                               dDate.Day

    End Function
    ' NOTE: Routine merges with ConvertLong2VBDate
    Friend Shared Function ConvertMSDate2VBDate(ByRef abData() As Byte) As Date
        Dim lDate As Integer

        lDate = CInt(ConvertMSBin2Float(abData(0)))

        ' In MS2.2, 06291995 is in MS-format as 20061996.
        ' In MS 2.0, 06291995 is in MS-format as 06291995.
        ' Result is that upgrade to NT (2.2 equiv) is taking the 20 out.
        lDate = lDate Mod 100000000

        ConvertMSDate2VBDate = ConvertMSLongToVBDate(lDate)

    End Function
    Friend Shared Function ConvertMSLongToVBDate(ByVal lDate As Integer) As Date
        Dim dTemp As Date
        Dim nYear As Integer, nMonth As Integer, nDay As Integer

        nYear = CInt(lDate / 10000)
        If nYear < 1900 Then
            nYear = nYear + 1900
        End If

        ' VERSION 3.2 FIXES: lDate>100 y.
        ' In version 3.2, the date format changed to yyymmdd instead of yyymmd.
        ' Therefore the month calculation must change.
        nMonth = CInt((lDate Mod 10000) / 100 Mod 100)

        nDay = lDate Mod 100

        dTemp = DateSerial(nYear, nMonth, nDay)
        ConvertMSLongToVBDate = dTemp

    End Function
    Private Function CString2VB(ByVal s1 As String) As String
        ' PURPOSE: Convert C-type string to VB string.
        '   Remove the \0 (null string) from end of string, and
        '   trim all spaces

        Dim n As Integer

        n = InStr(s1, Chr(0))
        If (n > 0) Then
            s1 = Left(s1, n - 1)
        End If

        CString2VB = Trim(s1)

    End Function
    Private Sub GetReaderWriter(ByVal sPath As String, _
                                ByRef oStream As FileStream, _
                                ByRef oReader As BinaryReader, _
                                ByRef oWriter As BinaryWriter)
        ' PURPOSE: Open file for read write, and set readonly to normal

        If File.Exists(sPath) Then
            If (File.GetAttributes(sPath) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                File.SetAttributes(sPath, FileAttributes.Normal)
            End If

            oStream = New FileStream(sPath, FileMode.Open, FileAccess.ReadWrite)
        Else
            oStream = New FileStream(sPath, FileMode.CreateNew, FileAccess.ReadWrite)
        End If

        oReader = New BinaryReader(oStream)
        oWriter = New BinaryWriter(oStream)

    End Sub
    Friend Shared Sub StringToBinary(ByVal sString As String, _
                                     ByVal nLen As Integer, _
                                     ByVal oWriter As BinaryWriter)
        If sString.Length < nLen Then
            sString = sString.PadRight(nLen, " "c)
        ElseIf sString.Length > nLen Then
            sString = sString.Substring(0, nLen)
        End If

        oWriter.Write(goAsciiEnconding.GetBytes(sString))

    End Sub
    Friend Shared Function StringFromBinary(ByVal oReader As BinaryReader, _
                                            ByVal nLen As Integer) _
                                            As String
        Return goAsciiEnconding.GetString(oReader.ReadBytes(nLen))
    End Function
    Friend Shared Sub WriteEmptySpace(ByVal nSize As Integer, _
                                      ByRef oWriter As BinaryWriter)

        For n As Integer = 0 To nSize - 1
            oWriter.Write(goAsciiEnconding.GetBytes(" "))
        Next

    End Sub
    Private oCLSCSI As CLSCSI
    Private Function GetCSILoadSave() As INSLoadSave
        If (oCLSCSI Is Nothing) Then
            oCLSCSI = New CLSCSI
        End If
        GetCSILoadSave = oCLSCSI

    End Function

    ' ******************************************************
    '  EDITMETAWIN2 SPECIFIC
    '  THESE ROUTINES ALL DEAL WITH MODIFYING PRICE AND VOLUME RECORDS IN BULK.
    ' ******************************************************
    '  NEW ROUTINES FOR EDIT METAWIN
    ' Added to implement the delete n Recs from file feature PCS 99O190
    Public Function DeleteAllRecords(ByVal nIndex As Integer, _
                                     ByVal bXmaster As Boolean, _
                                     ByRef dEndDate As Date) As Boolean
        ' FUNCTIONALITY: DELETES ALL THE RECORDS FROM THIS SYMBOL. LEAVES IT IN THE MASTER FILE
        Dim sNativeStack As String = String.Empty

        Try
            If nIndex < 0 Then
                DeleteAllRecords = False
                Exit Function
            End If

            mbMasterHeader = True
            mbDataHeader = True

            If bXmaster Then
                matXSymbols(nIndex).lStartDate = ConvertVBDate2MSLongEx(Now())
                matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(Now())

                WriteDataHeader(nIndex, True, 0)
                WriteSingleXMasterRecord(nIndex)
            Else

                ConvertVBDate2MSDate(Now(), matSymbols(nIndex).abEndDate)
                ConvertVBDate2MSDate(Now(), matSymbols(nIndex).abStartDate)

                WriteDataHeader(nIndex, False, 0)
                WriteSingleMasterRecord(nIndex)
            End If
            DeleteAllRecords = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ' New routine. 10/6/99: For use in the renamer dll.
    Public Function DeleteAllRecordsBySym(ByVal sSymbol As String) As Boolean

        Dim nIndex As Integer, bXmaster As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            nIndex = FindSymbol(sSymbol, bXmaster)

            If nIndex < 0 Then
                DeleteAllRecordsBySym = False
                Exit Function
            End If

            DeleteAllRecordsBySym = DeleteAllRecords(nIndex, bXmaster, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ' New routine. 11/18/99
    Public Function DeleteRecordsByNum(ByVal nIndex As Integer, _
                                       ByVal bXmaster As Boolean, _
                                       ByVal nNumRec As Integer, _
                                       ByRef dEndDate As Date) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            'Check if nNumRec exists in file
            If (nNumRec <= 0) Or (nIndex < 0) Then
                DeleteRecordsByNum = False
                Exit Function
            End If

            DeleteRecordsByNum = DeleteRecords(nIndex, nNumRec, bXmaster, dEndDate)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ' New routine. 11/18/99
    Public Function DeleteRecordsByDate(ByVal nIndex As Integer, _
                                        ByVal bXmaster As Boolean, _
                                        ByVal dDate As Date) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            DeleteRecordsByDate = (GetRecordIndexByDate(nIndex, bXmaster, dDate, True, Nothing) >= 0)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ' New routine. 11/18/99
    ' ARGS:
    '   bDeleteRec - Set if we are deleting this record.
    Private Function GetRecordIndexByDate(ByVal nIndex As Integer, _
                                          ByVal bXmaster As Boolean, _
                                          ByVal dDate As Date, _
                                          ByVal bDeleteRec As Boolean, _
                                          ByRef nNumRec As Integer) _
                                          As Integer
        Dim nNumField As Integer, tTemp As Integer, tMaxTime As Integer, tMidTime As Integer, tPosition As Long, sFileName As String
        Dim Found As Boolean
        Dim oReader As BinaryReader

        If nIndex < 0 Then
            Return -1
        End If

        If bXmaster Then
            sFileName = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
            nNumField = matXSymbols(nIndex).nNumFields
        Else
            sFileName = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
            nNumField = matSymbols(nIndex).nNumFields
        End If

        ' ***SEARCHING***

        Dim tRecord7 As tData7
        Dim tHeader7 As tDataHeader7

        Dim tTempRec6 As tData6
        Dim tHeader6 As tDataHeader6

        Dim tRecord5 As tData5
        Dim tHeader5 As tDataHeader5

        Select Case nNumField
            Case 7, 127
                oReader = New BinaryReader(New FileStream(sFileName, FileMode.Open, FileAccess.Read))
                tHeader7.ReadData(oReader)

                ' Start of n number of Recs
                tPosition = oReader.BaseStream.Position

                If tHeader7.nNumRec <= 1 Then
                    tMidTime = 0
                Else
                    nNumRec = tHeader7.nNumRec - 1  ' Don't recount header
                    tMidTime = 0
                    tTemp = -1
                    tMaxTime = nNumRec

                    tMidTime = (tMaxTime - tTemp) \ 2
                    While tMidTime > 0
                        If oReader.BaseStream.Position < oReader.BaseStream.Length() Then
                            tMidTime = tMidTime + tTemp

                            ' Set the file pointer to this location
                            oReader.ReadBytes(28 * tMidTime)
                            If oReader.BaseStream.Position > oReader.BaseStream.Length() Then
                                Exit While
                            End If

                            tRecord7.ReadData(oReader)

                            ' If found on first try(In mid)
                            If dDate = ConvertMSDate2VBDate(tRecord7.abDate) Then
                                Found = True
                                Exit While
                            ElseIf (ConvertMSDate2VBDate(tRecord7.abDate) < dDate) Then
                                tTemp = tMidTime
                            Else
                                tMaxTime = tMidTime
                            End If

                            tMidTime = (tMaxTime - tTemp) \ 2
                            oReader.BaseStream.Position = tPosition
                        End If
                    End While
                End If

            Case 6, 63
                oReader = New BinaryReader(New FileStream(sFileName, FileMode.Open, FileAccess.Read))
                tHeader6.ReadData(oReader)

                tPosition = oReader.BaseStream.Position

                If tHeader6.nNumRec <= 1 Then
                    tMidTime = 0
                Else
                    nNumRec = tHeader6.nNumRec - 1  ' Don't recount header
                    tMidTime = 0
                    tTemp = -1
                    tMaxTime = nNumRec

                    tMidTime = (tMaxTime - tTemp) \ 2
                    While tMidTime > 0
                        If oReader.BaseStream.Position < oReader.BaseStream.Length() Then
                            tMidTime = tMidTime + tTemp
                            ' Set the file pointer to this location
                            oReader.ReadBytes(24 * tMidTime)
                            If oReader.BaseStream.Position > oReader.BaseStream.Length() Then
                                Exit While
                            End If

                            tTempRec6.ReadData(oReader)
                            ' If found on first try(In mid)
                            If dDate = ConvertMSDate2VBDate(tTempRec6.abDate) Then
                                Found = True
                                Exit While
                            ElseIf (ConvertMSDate2VBDate(tTempRec6.abDate) < dDate) Then
                                tTemp = tMidTime
                            Else
                                tMaxTime = tMidTime
                            End If

                            tMidTime = (tMaxTime - tTemp) \ 2
                            oReader.BaseStream.Position = tPosition
                        End If
                    End While
                End If

            Case 5, 31
                oReader = New BinaryReader(New FileStream(sFileName, FileMode.Open, FileAccess.Read))
                tHeader5.ReadData(oReader)

                tPosition = oReader.BaseStream.Position

                If tHeader5.nNumRec = 0 Then
                    tMidTime = 0
                Else
                    nNumRec = tHeader5.nNumRec - 1  ' Don't recount header
                    tMidTime = 0
                    tTemp = -1
                    tMaxTime = nNumRec

                    tMidTime = (tMaxTime - tTemp) \ 2
                    While tMidTime > 0
                        If oReader.BaseStream.Position < oReader.BaseStream.Length() Then
                            tMidTime = tMidTime + tTemp
                            ' Set the file pointer to this location
                            oReader.ReadBytes(20 * tMidTime)
                            If oReader.BaseStream.Position > oReader.BaseStream.Length() Then
                                Exit While
                            End If

                            tRecord5.ReadData(oReader)
                            ' If found on first try(In mid)
                            If dDate = ConvertMSDate2VBDate(tRecord5.abDate) Then
                                Found = True
                                Exit While
                            ElseIf (ConvertMSDate2VBDate(tRecord5.abDate) < dDate) Then
                                tTemp = tMidTime
                            Else
                                tMaxTime = tMidTime
                            End If

                            tMidTime = (tMaxTime - tTemp) \ 2
                            oReader.BaseStream.Position = tPosition
                        End If
                    End While
                End If

            Case Else
                modOTError.Log("CLSMetaStock_LoadData: Unknown number of fields: " & _
                                CStr(nNumField))
        End Select

        oReader.Close()

        ' UPDATE Master File header and specific file header!!!
        If bDeleteRec Then
            mbDataHeader = True
            mbMasterHeader = True

            ' Delete this record if the date lies in the start and EndDate
            If bXmaster Then
                If tMidTime >= nNumRec - 1 Then
                    matXSymbols(nIndex).lStartDate = ConvertVBDate2MSLongEx(Now())
                    matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(Now())
                    WriteDataHeader(nIndex, True, 0)
                Else
                    matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(dDate)
                    WriteDataHeader(nIndex, True, tMidTime + 1)
                End If

                WriteSingleXMasterRecord(nIndex)
            Else
                If tMidTime >= nNumRec - 1 Then
                    ConvertVBDate2MSDate(Now(), matSymbols(nIndex).abEndDate)
                    ConvertVBDate2MSDate(Now(), matSymbols(nIndex).abStartDate)

                    WriteDataHeader(nIndex, False, 0)
                Else
                    ConvertVBDate2MSDate(dDate, matSymbols(nIndex).abEndDate)
                    WriteDataHeader(nIndex, False, tMidTime + 1)
                End If

                WriteSingleMasterRecord(nIndex)
            End If

        End If

        Return TIIf(Found, tMidTime, -1)

    End Function
    ' New routine. 11/21/99
    Private Function GetRecordIndexByDate(ByVal oReader As BinaryReader, _
                                          ByVal nNumFields As Integer, _
                                          ByVal dDate As Date, _
                                          ByRef nNumRec As Integer) _
                                       As Integer
        ' Returns the index reached by the search.
        Dim tTemp As Integer, tMaxTime As Integer, tMidTime As Integer, tPosition As Long
        Dim Found As Boolean

        ' ***SEARCHING***

        Dim tRecord7 As tData7
        Dim tHeader7 As tDataHeader7

        Dim tTempRec6 As tData6
        Dim tHeader6 As tDataHeader6

        Dim tRecord5 As tData5
        Dim tHeader5 As tDataHeader5

        Select Case nNumFields
            Case 7, 127
                tHeader7.ReadData(oReader)

                ' Start of n number of Recs
                tPosition = oReader.BaseStream.Position

                nNumRec = tHeader7.nNumRec - 1  ' Don't recount header
                tMidTime = 0
                tTemp = -1
                tMaxTime = nNumRec

                tMidTime = (tMaxTime - tTemp) \ 2
                While tMidTime > 0
                    If oReader.BaseStream.Position < oReader.BaseStream.Length() Then
                        tMidTime = tMidTime + tTemp

                        ' Set the file pointer to this location
                        oReader.ReadBytes(28 * tMidTime)
                        If oReader.BaseStream.Position > oReader.BaseStream.Length() Then
                            Exit While
                        End If

                        tRecord7.ReadData(oReader)

                        ' If found on first try(In mid)
                        If dDate = ConvertMSDate2VBDate(tRecord7.abDate) Then
                            Found = True
                            Exit While
                        ElseIf (ConvertMSDate2VBDate(tRecord7.abDate) < dDate) Then
                            tTemp = tMidTime
                        Else
                            tMaxTime = tMidTime
                        End If

                        tMidTime = (tMaxTime - tTemp) \ 2
                        oReader.BaseStream.Position = tPosition
                    End If
                End While

            Case 6, 63
                tHeader6.ReadData(oReader)

                tPosition = oReader.BaseStream.Position

                nNumRec = tHeader6.nNumRec - 1  ' Don't recount header
                tMidTime = 0
                tTemp = -1
                tMaxTime = nNumRec

                tMidTime = (tMaxTime - tTemp) \ 2
                While tMidTime > 0
                    If oReader.BaseStream.Position < oReader.BaseStream.Length() Then
                        tMidTime = tMidTime + tTemp
                        ' Set the file pointer to this location
                        oReader.ReadBytes(24 * tMidTime)
                        If oReader.BaseStream.Position > oReader.BaseStream.Length() Then
                            Exit While
                        End If

                        tTempRec6.ReadData(oReader)
                        ' If found on first try(In mid)
                        If dDate = ConvertMSDate2VBDate(tTempRec6.abDate) Then
                            Found = True
                            Exit While
                        ElseIf (ConvertMSDate2VBDate(tTempRec6.abDate) < dDate) Then
                            tTemp = tMidTime
                        Else
                            tMaxTime = tMidTime
                        End If

                        tMidTime = (tMaxTime - tTemp) \ 2
                        oReader.BaseStream.Position = tPosition
                    End If
                End While

            Case 5, 31
                tHeader5.ReadData(oReader)
                tPosition = oReader.BaseStream.Position

                nNumRec = tHeader5.nNumRec - 1  ' Don't recount header
                tMidTime = 0
                tTemp = -1
                tMaxTime = nNumRec

                tMidTime = (tMaxTime - tTemp) \ 2
                While tMidTime > 0
                    If oReader.BaseStream.Position < oReader.BaseStream.Length() Then
                        tMidTime = tMidTime + tTemp
                        ' Set the file pointer to this location
                        oReader.ReadBytes(20 * tMidTime)
                        If oReader.BaseStream.Position > oReader.BaseStream.Length() Then
                            Exit While
                        End If

                        tRecord5.ReadData(oReader)
                        ' If found on first try(In mid)
                        If dDate = ConvertMSDate2VBDate(tRecord5.abDate) Then
                            Found = True
                            Exit While
                        ElseIf (ConvertMSDate2VBDate(tRecord5.abDate) < dDate) Then
                            tTemp = tMidTime
                        Else
                            tMaxTime = tMidTime
                        End If

                        tMidTime = (tMaxTime - tTemp) \ 2
                        oReader.BaseStream.Position = tPosition
                    End If
                End While

            Case Else
                modOTError.Log("CLSMetaStock_LoadData: Unknown number of fields: " & _
                                 nNumFields)
        End Select

        Return tMidTime

    End Function

    ' New routine. 11/18/99
    ' Updates Master File
    Private Function DeleteRecords(ByVal nIndex As Integer, _
                                   ByVal nNumRec As Integer, _
                                   ByVal bXMaster As Boolean, _
                                   ByRef dEndDate As Date) _
                                   As Boolean

        ' PURPOSE: To delete some number n of records from the end of file

        Dim bAll As Boolean
        Dim dDate As Date
        Dim fHigh As Single, fOpen As Single, fLow As Single, fClose As Single, fVol As Single, fOpenInt As Single
        Dim nTotalNumRec As Integer

        GetRecord(nIndex, bXMaster, nNumRec, dDate, fOpen, fHigh, fLow, fClose, fVol, fOpenInt, bAll)

        mbMasterHeader = True
        mbDataHeader = True


        If bXMaster Then
            nTotalNumRec = RecordsCount(CString2VB(matXSymbols(nIndex).sSymbol), -1)
        Else
            nTotalNumRec = RecordsCount("", nIndex)
        End If
        If bXMaster Then
            If bAll Then
                matXSymbols(nIndex).lStartDate = ConvertVBDate2MSLongEx(Now())
                matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(Now())

                WriteDataHeader(nIndex, True, 0)
            Else
                matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(dDate)

                WriteDataHeader(nIndex, True, nTotalNumRec - nNumRec)

                dEndDate = dDate
            End If

            WriteSingleXMasterRecord(nIndex)
        Else ' NOTE: THIS COMMITS A BUG WHEN IT GETS FIRST REC IN FILE AND THE START DATE CHANGES
            If bAll Then
                ConvertVBDate2MSDate(Now(), matSymbols(nIndex).abEndDate)
                ConvertVBDate2MSDate(Now(), matSymbols(nIndex).abStartDate)

                WriteDataHeader(nIndex, False, 0)
            Else
                ConvertVBDate2MSDate(dDate, matSymbols(nIndex).abEndDate)

                WriteDataHeader(nIndex, False, nTotalNumRec - nNumRec)

                dEndDate = dDate
            End If

            WriteSingleMasterRecord(nIndex)
        End If

        Return True

    End Function
    ' New routine. 11/20/99
    Public Sub GetRecord(ByVal nIndex As Integer, _
                         ByVal bXmaster As Boolean, _
                         ByVal nRec As Integer, _
                         ByRef dDate As Date, _
                         ByRef fOpen As Single, _
                         ByRef fHigh As Single, _
                         ByRef fLow As Single, _
                         ByRef fClose As Single, _
                         ByRef fVolume As Single, _
                         ByRef fOpenInt As Single, _
                         ByRef bAll As Boolean)

        Dim sNativeStack As String = String.Empty

        Try
            Dim sPath As String, nNumFields As Integer

            ' bAll is returned as true if user wants to delete all records
            ' from this symbol. This will be true if nRec is at least the
            ' total number of records in file
            If bXmaster Then
                sPath = msPath & "\F" & matXSymbols(nIndex).nFileNum.ToString & ".mwd"
                nNumFields = matXSymbols(nIndex).nNumFields
            Else
                sPath = msPath & "\F" & matSymbols(nIndex).nFileNum.ToString & ".dat"
                nNumFields = matSymbols(nIndex).nNumFields
            End If

            bAll = False

            ' Load the whole record (OHLCV vs just CHOL)
            Select Case nNumFields
                Case 7, 127
                    GetRecordField7(sPath, nRec, dDate, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt, bAll)

                Case 6, 63
                    GetRecordField6(sPath, nRec, dDate, fOpen, fHigh, fLow, fClose, fVolume, bAll)

                Case 5, 31
                    GetRecordField5(sPath, nRec, dDate, fHigh, fLow, fClose, fVolume, bAll)

                Case Else
                    modOTError.Log("CLSMetaStock_LoadData: Unknown number of fields: " & _
                    nNumFields)
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    ' New routine. 11/20/99: Added from editmw2.bas
    Private Sub GetRecordField7(ByVal sPath As String, _
                                ByVal nRec As Integer, _
                                ByRef dDate As Date, _
                                ByRef fOpen As Single, _
                                ByRef fHigh As Single, _
                                ByRef fLow As Single, _
                                ByRef fClose As Single, _
                                ByRef fVolume As Single, _
                                ByRef fOpenInt As Single, _
                                ByRef bALL As Boolean)
        Dim oStream As FileStream
        Dim oReader As BinaryReader

        oStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream)

        ' Call simplified overloaded version of routine.
        GetRecordField7(oReader, nRec, dDate, fOpen, fHigh, fLow, fClose, fVolume, fOpenInt, bALL)

        oReader.Close()
        oStream.Close()


    End Sub
    ' New routine. 11/20/99: Overloaded routine when Stream already open.
    Private Sub GetRecordField7(ByVal oReader As BinaryReader, _
                                ByVal nRec As Integer, _
                                ByRef dDate As Date, _
                                ByRef fOpen As Single, _
                                ByRef fHigh As Single, _
                                ByRef fLow As Single, _
                                ByRef fClose As Single, _
                                ByRef fVolume As Single, _
                                ByRef fOpenInt As Single, _
                                ByRef bALL As Boolean)

        Dim tHeader As tDataHeader7
        Dim tRecord As tData7
        Dim nMax As Integer, nRecSize As Integer

        tHeader.Initialize()
        tRecord.Initialize()
        nRecSize = 28

        oReader.BaseStream.Position = 0
        tHeader.ReadData(oReader)

        nMax = tHeader.nNumRec - 1

        If nRec > 0 Then
            If nRec >= nMax Then
                bALL = True
                Exit Sub
            End If

            nMax = nMax - nRec
        End If

        oReader.ReadBytes(nRecSize * (nMax - 1))
        tRecord.ReadData(oReader)

        dDate = ConvertMSDate2VBDate(tRecord.abDate)
        fOpen = ConvertMSBin2Float(tRecord.abOpen(0))
        fHigh = ConvertMSBin2Float(tRecord.abHigh(0))
        fLow = ConvertMSBin2Float(tRecord.abLow(0))
        fClose = ConvertMSBin2Float(tRecord.abClose(0))
        fVolume = ConvertMSBin2Float(tRecord.abVolume(0))
        fOpenInt = ConvertMSBin2Float(tRecord.abOpenInt(0))

    End Sub
    ' New routine. 11/20/99
    Private Sub GetRecordField6(ByVal sPath As String, _
                                ByVal nRec As Integer, _
                                ByRef dDate As Date, _
                                ByRef fOpen As Single, _
                                ByRef fHigh As Single, _
                                ByRef fLow As Single, _
                                ByRef fClose As Single, _
                                ByRef fVolume As Single, _
                                ByRef bALl As Boolean)

        Dim oStream As FileStream
        Dim oReader As BinaryReader

        oStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream)

        ' Call simplified overloaded version of routine.
        GetRecordField6(oReader, nRec, dDate, fOpen, fHigh, fLow, fClose, fVolume, bALl)

        oReader.Close()
        oStream.Close()

    End Sub
    ' New routine. 11/20/99: Overloaded routine when Stream already open.
    Private Sub GetRecordField6(ByVal oReader As BinaryReader, _
                                ByVal nRec As Integer, _
                                ByRef dDate As Date, _
                                ByRef fOpen As Single, _
                                ByRef fHigh As Single, _
                                ByRef fLow As Single, _
                                ByRef fClose As Single, _
                                ByRef fVolume As Single, _
                                ByRef bALl As Boolean)

        Dim tHeader As tDataHeader6
        Dim tRecord As tData6

        Dim nMax As Integer, nRecSize As Integer

        tHeader.Initialize()
        tRecord.Initialize()
        nRecSize = 24

        oReader.BaseStream.Position = 0
        tHeader.ReadData(oReader)

        nMax = tHeader.nNumRec - 1

        If nRec > 0 Then
            If nRec >= nMax Then
                bALl = True
                Exit Sub
            End If

            nMax = nMax - nRec
        End If

        oReader.ReadBytes((nRecSize * (nMax - 1)))
        tRecord.ReadData(oReader)

        dDate = ConvertMSDate2VBDate(tRecord.abDate)
        fOpen = ConvertMSBin2Float(tRecord.abOpen(0))
        fHigh = ConvertMSBin2Float(tRecord.abHigh(0))
        fLow = ConvertMSBin2Float(tRecord.abLow(0))
        fClose = ConvertMSBin2Float(tRecord.abClose(0))
        fVolume = ConvertMSBin2Float(tRecord.abVolume(0))

    End Sub
    ' New routine. 11/20/99
    Private Sub GetRecordField5(ByVal sPath As String, _
                                ByVal nRec As Integer, _
                                ByRef dDate As Date, _
                                ByRef fHigh As Single, _
                                ByRef fLow As Single, _
                                ByRef fClose As Single, _
                                ByRef fVolume As Single, _
                                ByRef bAll As Boolean)

        Dim oStream As FileStream
        Dim oReader As BinaryReader

        oStream = New FileStream(sPath, FileMode.Open, FileAccess.Read)
        oReader = New BinaryReader(oStream)

        ' Call simplified overloaded version of routine.
        GetRecordField5(oReader, nRec, dDate, fHigh, fLow, fClose, fVolume, bAll)

        oReader.Close()
        oStream.Close()

    End Sub
    ' New routine. 11/20/99: Overloaded routine when Stream already open.
    Private Sub GetRecordField5(ByVal oReader As BinaryReader, _
                                ByVal nRec As Integer, _
                                ByRef dDate As Date, _
                                ByRef fHigh As Single, _
                                ByRef fLow As Single, _
                                ByRef fClose As Single, _
                                ByRef fVolume As Single, _
                                ByRef bAll As Boolean)


        Dim tHeader As tDataHeader5
        Dim tRecord As tData5
        Dim nMax As Integer, nRecSize As Integer

        tHeader.Initialize()
        tRecord.Initialize()
        nRecSize = 20

        oReader.BaseStream.Position = 0
        tHeader.ReadData(oReader)

        nMax = tHeader.nNumRec - 1

        If nRec > 0 Then
            If nRec >= nMax Then
                bAll = True
                Exit Sub
            End If

            nMax = nMax - nRec
        End If

        oReader.ReadBytes((nRecSize * (nMax - 1)))
        tRecord.ReadData(oReader)

        dDate = ConvertMSDate2VBDate(tRecord.abDate)
        fHigh = ConvertMSBin2Float(tRecord.abHigh(0))
        fLow = ConvertMSBin2Float(tRecord.abLow(0))
        fClose = ConvertMSBin2Float(tRecord.abClose(0))
        fVolume = ConvertMSBin2Float(tRecord.abVolume(0))

    End Sub
    Public Property StartDateByIndex(ByVal nIndex As Integer, ByVal bXmaster As Boolean) As Date
        Get
            Dim sNativeStack As String = String.Empty

            Try
                If bXmaster Then
                    Return ConvertMSLongToVBDate(matXSymbols(nIndex).lStartDate)
                Else
                    Return ConvertMSDate2VBDate(matSymbols(nIndex).abStartDate)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Private Set(ByVal dDate As Date)
            If bXmaster Then
                matXSymbols(nIndex).lStartDate = ConvertVBDate2MSLongEx(dDate)
            Else
                ConvertVBDate2MSDate(dDate, matSymbols(nIndex).abStartDate)
            End If

        End Set
    End Property
    Public Property EndDateByIndex(ByVal nIndex As Integer, ByVal bXmaster As Boolean) As Date
        Get
            Dim sNativeStack As String = String.Empty

            Try
                If bXmaster Then
                    Return ConvertMSLongToVBDate(matXSymbols(nIndex).lEndDate)
                Else
                    Return ConvertMSDate2VBDate(matSymbols(nIndex).abEndDate)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Private Set(ByVal dDate As Date)
            If bXmaster Then
                matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(dDate)
            Else
                ConvertVBDate2MSDate(dDate, matSymbols(nIndex).abEndDate)
            End If

        End Set
    End Property
    Public Property StartDate(ByVal sSymbol As String) As Date
        Get
            Dim nIndex As Integer
            Dim bXmaster As Boolean
            Dim sNativeStack As String = String.Empty

            Try
                nIndex = FindSymbol(sSymbol, bXmaster)
                If (nIndex = -1) Then
                    Exit Property
                End If

                Return StartDateByIndex(nIndex, bXmaster)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Private Set(ByVal dDate As Date)
            Dim nIndex As Integer
            Dim bXmaster As Boolean

            nIndex = FindSymbol(sSymbol, bXmaster)
            If (nIndex = -1) Then
                Exit Property
            End If
            StartDateByIndex(nIndex, bXmaster) = dDate

        End Set
    End Property
    Public Property EndDate(ByVal sSymbol As String) As Date
        Get
            Dim nIndex As Integer
            Dim bXmaster As Boolean
            Dim sNativeStack As String = String.Empty

            Try
                nIndex = FindSymbol(sSymbol, bXmaster)
                If (nIndex = -1) Then
                    Exit Property
                End If

                Return EndDateByIndex(nIndex, bXmaster)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
        Private Set(ByVal dDate As Date)
            Dim nIndex As Integer
            Dim bXmaster As Boolean

            nIndex = FindSymbol(sSymbol, bXmaster)
            If (nIndex = -1) Then
                Exit Property
            End If
            EndDateByIndex(nIndex, bXmaster) = dDate

        End Set
    End Property
    Public Function IsAdjustedForSplit(ByVal nIndex As Integer, _
                                       ByVal bXmaster As Boolean, _
                                       ByVal dteTemp As Date, _
                                       ByVal fSplitRatio As Single, _
                                       ByVal fPrevClose As Single, _
                                       ByVal fTodayClose As Single) _
                                       As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim nNumField As Integer, sFileName As String, nRec As Integer

            nRec = GetRecordIndexByDate(nIndex, bXmaster, dteTemp, False, Nothing) ' DON'T DELETE

            If bXmaster Then
                sFileName = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
                nNumField = matXSymbols(nIndex).nNumFields
            Else
                sFileName = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
                nNumField = matSymbols(nIndex).nNumFields
            End If

            ' Pass to the overloaded function the stream, record number, size, and the eqvnt date
            Dim bResult As Boolean = False


            Dim oReader As BinaryReader = New BinaryReader(New FileStream(sFileName, FileMode.Open, FileAccess.Read))
            bResult = IsAdjustedForSplit(oReader, nNumField, dteTemp, fSplitRatio, fPrevClose, fTodayClose)
            oReader.Close()

            Return bResult
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ' Check if Record is adj for CA.
    Private Function IsAdjustedForSplit(ByVal oReader As BinaryReader, _
                                       ByVal nNumFields As Integer, _
                                       ByVal dteTemp As Date, _
                                       ByVal fSplitRatio As Single, _
                                       ByVal fPrevClose As Single, _
                                       ByVal fTodayClose As Single) _
                                       As Boolean
        ' Check if is adjusted for CA
        ' If passed PrevClose/ and todayClose this data is used to check

        Dim dteToday As Date, dteStart As Date
        ' Record of the given date
        Dim sngOpen As Single, sngHigh As Single, sngLow As Single, sngClose As Single, sngVolume As Single, sngOpenInt As Single
        ' Record following the given date
        Dim sngNextOpen As Single, sngNextHigh As Single, sngNextLow As Single, sngNextClose As Single, sngNextVolume As Single, sngNextOpenInt As Single
        Dim lRec As Integer

        Dim lStartOfAdjc As Integer
        lStartOfAdjc = -1
        oReader.BaseStream.Position = 0
        lStartOfAdjc = GetRecordIndexByDate(oReader, nNumFields, dteTemp, lRec)

        Dim bResult As Boolean = False
        Dim sngAdjRatio As Single
        Dim oTempBool As Boolean

        ' Ensure a record exists to compare split too.
        If lStartOfAdjc > 0 And lStartOfAdjc < (lRec - 1) Then
            oReader.BaseStream.Position = 0

            ' Load the whole record
            Select Case nNumFields
                Case 7, 127
                    oTempBool = False
                    GetRecordField7(oReader, lStartOfAdjc, dteToday, sngOpen, sngHigh, sngLow, sngClose, sngVolume, sngOpenInt, oTempBool)
                    oTempBool = False
                    GetRecordField7(oReader, lStartOfAdjc + 1, dteStart, sngNextOpen, sngNextHigh, sngNextLow, _
                       sngNextClose, sngNextVolume, sngNextOpenInt, oTempBool)

                Case 6, 63
                    oTempBool = False
                    GetRecordField6(oReader, lStartOfAdjc, dteToday, sngOpen, sngHigh, sngLow, sngClose, sngVolume, oTempBool)
                    oTempBool = False
                    GetRecordField6(oReader, lStartOfAdjc + 1, dteStart, sngNextOpen, sngNextHigh, sngNextLow, _
                        sngNextClose, sngNextVolume, oTempBool)

                Case 5, 31
                    oTempBool = False
                    GetRecordField5(oReader, lStartOfAdjc, dteToday, sngHigh, sngLow, sngClose, sngVolume, oTempBool)
                    oTempBool = False
                    GetRecordField5(oReader, lStartOfAdjc + 1, dteStart, sngNextHigh, sngNextLow, _
                        sngNextClose, sngNextVolume, oTempBool)

                Case Else
                    modOTError.Log("CLSMetaStock_LoadData: Unknown number of fields: " & _
                                             nNumFields)
            End Select


            ' Check for unreasonable split ratios.
            ' They can be large (a lot of shares invovled) or small
            ' (spinoff of a subsidiary).  However, if an improbable condition
            ' arises, then don't allow the number of shares to exceed the
            ' price by a factor greater than a thousand.
            If ((fSplitRatio > 0) And (dteToday < dteStart)) Then
                sngAdjRatio = fSplitRatio
            Else
                Return False
            End If

            ' Small rounding errors in numbers of shares can occur.
            ' This is especially true for reverse splits involving fractional
            ' numbers such as (2.13467850961538:1).   Therefore, when comparing
            ' closes, steer a safer path.   If the closes are unadjusted due to
            ' a really small change, allow it to be adjusted.
            If (((fPrevClose <> 0) And (fTodayClose <> 0))) Then
                ' VERSION 5.3: Compare with an absolute difference.
                If ((Math.Abs(sngClose - fPrevClose) < ERROR_MARGIN) And _
                    (Math.Abs(sngNextClose - fTodayClose) < ERROR_MARGIN)) Then
                    bResult = True
                End If
            Else
                ' If we can't compare today's close
                ' to the next opening price, this means we've reached
                ' the end of the file, and therefore all appropriate
                ' splits have occurred.
                If (sngNextOpen = 0) Or (fSplitRatio = 0) Then
                    bResult = False
                ElseIf ((Math.Abs(sngClose / sngNextOpen - (1 / fSplitRatio)) < 0.15)) Then
                    bResult = False
                Else
                    bResult = True
                End If
            End If
        End If

        Return bResult

    End Function
    Public Sub DoSplit(ByVal nIndex As Integer, _
                       ByVal bXmaster As Boolean, _
                       ByVal dteSplit As Date, _
                       ByVal fSplitRatio As Single, _
                       ByVal bReverse As Boolean)
        ' ARGS: Splits the data for weekly given the mastersym info and dteSplit.
        'NOTE: Function is slow.

        Dim dteStartRec As Date, dteEndRec As Date
        Dim sPath As String, lCtr As Integer, nNumField As Integer
        Dim tDataHeader5 As tDataHeader5
        Dim tDataHeader6 As tDataHeader6
        Dim tDataHeader7 As tDataHeader7
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter

        Dim sngOpen As Single, sngHigh As Single, sngLow As Single, sngClose As Single, sngVol As Single, sngOpenInt As Single
        Dim bAlreadyAdj As Boolean, lTotalNumRec As Integer
        Dim sNativeStack As String = String.Empty

        Try
            ' NOTE: dteSplitRatio is traditional split ratio, not the rev split ratio.
            '  rev split ratio is 1/dteSplitRatio

            If (bXmaster) Then
                sPath = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
                nNumField = matXSymbols(nIndex).nNumFields
                dteEndRec = ConvertMSLongToVBDate(matXSymbols(nIndex).lEndDate)
            Else
                sPath = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"

                nNumField = matSymbols(nIndex).nNumFields
                dteEndRec = ConvertMSDate2VBDate(matSymbols(nIndex).abEndDate)
            End If

            oReader = New BinaryReader(New FileStream(sPath, FileMode.Open, FileAccess.ReadWrite))
            oWriter = New BinaryWriter(oReader.BaseStream)

            Select Case nNumField
                Case 7, 127
                    tDataHeader7.ReadData(oReader)
                    lTotalNumRec = tDataHeader7.nNumRec - 1
                Case 6, 63
                    tDataHeader6.ReadData(oReader)
                    lTotalNumRec = tDataHeader6.nNumRec - 1
                Case 5, 31
                    tDataHeader5.ReadData(oReader)
                    lTotalNumRec = tDataHeader5.nNumRec - 1
            End Select

            ' The purpose of this change is to adjust for
            ' the possibility that the other procedure most recently
            ' adjusted for splits.
            ' NOTE: The purpose of the boolean comparison for assessing
            ' whether a file needs to be adjusted is as follows:
            ' If the boolean (already adjusted) is the same as direction
            ' in which we want to adjust the price (from most
            ' recent to earliest, or vice versa), then it is expected
            ' that we have found records that have not been properly adjusted.
            ' If the boolean and the adjust flag differ, then there COULD
            ' have been no recs adjusted.
            ' In short, as long as the input file to this routine is
            ' to-be-adjusted-from-recent-to-earliest, then the code below
            ' will successfully determine whether any recs adjusted by
            ' this procedure must be ignored.
            bAlreadyAdj = IsAdjustedForSplit(oReader, nNumField, dteSplit, fSplitRatio, 0, 0)
            If ((bAlreadyAdj And Not bReverse) Or (Not bAlreadyAdj And bReverse)) Then
                ' Needs no adjustment - don't adjust
                ' this data
                oReader.Close()
                Exit Sub
            End If

            If (bReverse) Then
                fSplitRatio = 1 / fSplitRatio
            Else
                fSplitRatio = fSplitRatio
            End If

            Dim bAll As Boolean

            If lTotalNumRec > 0 Then
                oReader.BaseStream.Position = 0
                Dim lSplitRec As Integer = GetRecordIndexByDate(oReader, nNumField, dteSplit, Nothing)
                For lCtr = 1 To lTotalNumRec
                    ' Load the whole record
                    Select Case nNumField
                        Case 7, 127            'This should always be 7 (otherwise, non-standard)
                            bAll = False
                            GetRecordField7(oReader, lTotalNumRec - lCtr - 1, dteStartRec, sngOpen, _
                                sngHigh, sngLow, sngClose, sngVol, sngOpenInt, bAll)
                        Case 6, 63
                            bAll = False
                            GetRecordField6(oReader, lTotalNumRec - lCtr - 1, dteStartRec, sngOpen, _
                                sngHigh, sngLow, sngClose, sngVol, bAll)
                        Case 5, 31
                            bAll = False
                            GetRecordField5(oReader, lTotalNumRec - lCtr - 1, dteStartRec, sngHigh, _
                                sngLow, sngClose, sngVol, bAll)

                        Case Else
                            modOTError.Log("CLSMetaStock_LoadData: Unknown number of fields: " & _
                                             nNumField)
                    End Select

                    ' (2) Fixes CA bug:
                    ' If dteStartRec (date of CA) prior to dteEndRec
                    ' of current security, then adjust this record.
                    If ((dteStartRec <= dteSplit) And (dteStartRec <= dteEndRec)) Then
                        ' VERSION 5.4.1
                        ' Fix Error-prone n Recs in MS Data File bug.
                        ' If lCtr > REC where split starts, then it is currently adjusted.
                        ' else adjust it.  Need to compare lCtr with REC where split starts.
                        If (lCtr < (lSplitRec + 1)) Then
                            ' In theory, we should be able to use the date of
                            ' dteStartRec in the GetRecordIndexByDate routine.  HOWEVER, we'll get lost in
                            ' the rounding errors.  Therefore, we need to use the date of the split.
                            sngOpen = sngOpen * fSplitRatio
                            sngHigh = sngHigh * fSplitRatio
                            sngLow = sngLow * fSplitRatio
                            sngClose = sngClose * fSplitRatio

                            ' VERSION 5.3
                            ' Avoid "overflow" error when dividing by zero.
                            If (fSplitRatio <> 0) Then
                                sngVol = sngVol / fSplitRatio
                            End If

                            PutRecByDate(oReader, oWriter, nIndex, bXmaster, lTotalNumRec, dteStartRec, _
                                        sngOpen, sngHigh, sngLow, sngClose, sngVol, sngOpenInt, lCtr)
                        End If
                    Else

                        Exit For
                    End If
                Next lCtr

                ' dteEndRec <= dteStartRec - because we never adjust ALL records.
                WriteDataHeader(oWriter, nNumField, lTotalNumRec)
                ' Update specific master file.
                If bXmaster Then
                    WriteSingleXMasterRecord(nIndex)
                Else
                    WriteSingleMasterRecord(nIndex)
                End If
            End If

            oReader.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    '   This function is called by "add5"... and... since it is now failsafe for
    ' adding or editing any record by date, it will also have whereby the program
    ' can add a new record by date of the form -> date,t,o,h,l,c,v,oi or
    ' edit an existing record by date of the form -> date,t,o,h,l,c,v,oi.

    ' If the first record of the array is after the last record of the file
    ' then simply append the array to the file and update master header for xmaster and master header
    ' If the complete array is already in the file then update the file with the values in
    ' the array.

    Public Sub PutRec(ByVal sPath As String, _
                      ByVal sSymbol As String, _
                      ByVal dDate As Date, _
                      ByVal fOPen As Single, _
                      ByVal fHigh As Single, _
                      ByVal fLow As Single, _
                      ByVal fClose As Single, _
                      ByVal fVolume As Single, _
                      ByVal fOpenInt As Single)

        Dim bXmaster As Boolean, nIndex As Integer, nNumField As Integer, nStartofInsert As Integer, nTotalRec As Integer
        Dim sFileName As String

        Dim oStream As FileStream
        Dim oReader As BinaryReader
        Dim oWriter As BinaryWriter
        Dim sNativeStack As String = String.Empty

        Try
            If sPath.Length > 0 Then SwitchToPath(sPath)
            nIndex = FindSymbol(sSymbol, bXmaster)

            ' Do nothing if no symbol exists - by design.
            If nIndex = -1 Then
                ' Symbol not added by putrec() in MW2.bas and EM2.bas
                Exit Sub
            End If

            If bXmaster Then
                sFileName = msPath & "\F" & CStr(matXSymbols(nIndex).nFileNum) & ".mwd"
                nNumField = matXSymbols(nIndex).nNumFields
            Else
                sFileName = msPath & "\F" & CStr(matSymbols(nIndex).nFileNum) & ".dat"
                nNumField = matSymbols(nIndex).nNumFields
            End If
            nStartofInsert = GetRecordIndexByDate(nIndex, bXmaster, dDate, False, nTotalRec)

            ' VERSION 3.2 FIXES:
            ' Version 3.2 can now allow the addition of 2 or more records to a file
            ' in one go. Therefore it is necessary to recalc
            GetReaderWriter(sFileName, oStream, oReader, oWriter)
            PutRecByDate(oReader, oWriter, nIndex, bXmaster, nTotalRec, dDate, fOPen, fHigh, fLow, fClose, fVolume, fOpenInt, nStartofInsert)


            WriteDataHeader(oWriter, nNumField, nTotalRec)
            ' Update specific master file.
            If bXmaster Then
                WriteSingleXMasterRecord(nIndex)
            Else
                WriteSingleMasterRecord(nIndex)
            End If

            oReader.Close()
            oWriter.Close()
            oStream.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ' Function is used to write only the data header portion of the file.
    Private Sub WriteDataHeader(ByVal nIndex As Integer, _
                                ByVal bXmaster As Boolean, _
                                ByVal nNumRec As Integer)
        ' Writes the record's data header. Given the symbolPosition, nNumRecords, and the append flag

        Dim sFileName As String, nNumField As Integer
        Dim oWriter As BinaryWriter

        If bXmaster Then
            sFileName = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
            nNumField = matXSymbols(nIndex).nNumFields
        Else
            sFileName = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
            nNumField = matSymbols(nIndex).nNumFields
        End If

        oWriter = New BinaryWriter(New FileStream(sFileName, FileMode.Open, FileAccess.ReadWrite))

        WriteDataHeader(oWriter, nNumField, nNumRec)

        oWriter.Close()
    End Sub
    Private Sub WriteDataHeader(ByVal oWriter As BinaryWriter, _
                                ByVal nNumFields As Integer, _
                                ByVal nNumRec As Integer)
        If (Not mbDataHeader) Then Exit Sub

        ' *** Seek to beginning of file to write the Data Header.
        oWriter.Seek(0, SeekOrigin.Begin)

        Dim tDataHeader5 As tDataHeader5
        Dim tDataHeader6 As tDataHeader6
        Dim tDataHeader7 As tDataHeader7

        Select Case nNumFields
            Case 7, 127
                tDataHeader7.Initialize()
                tDataHeader7.nNumRec = nNumRec + 1
                tDataHeader7.WriteData(oWriter)

            Case 6, 63
                tDataHeader6.Initialize()
                tDataHeader6.nNumRec = nNumRec + 1
                tDataHeader6.WriteData(oWriter)

            Case 5, 31
                tDataHeader5.Initialize()
                tDataHeader5.nNumRec = nNumRec + 1
                tDataHeader5.WriteData(oWriter)

        End Select

        mbDataHeader = False

    End Sub

    ' New routine. 11/18/99
    ' Used by EM2.bas, not used by MW2.bas...
    ' This function will replace the data of type ohlcv(oi) with the data passed by the user.
    ' This function will also add data in place. There are no shifts involved in adding because the file data
    ' and the user data will be of the same size.
    '
    Private Sub PutRecByDate(ByVal oReader As BinaryReader, _
                             ByVal oWriter As BinaryWriter, _
                             ByVal nIndex As Integer, _
                             ByVal bXMaster As Boolean, _
                             ByRef nTotalNum As Integer, _
                             ByVal dDate As Date, _
                             ByVal fOpen As Single, _
                             ByVal fHigh As Single, _
                             ByVal fLow As Single, _
                             ByVal fClose As Single, _
                             ByVal fVolume As Single, _
                             ByVal fOpenInt As Single, _
                             ByVal nRecNum As Integer)

        mbMasterHeader = False
        mbDataHeader = False

        Dim dteStartMaster As Date, dteEndMaster As Date
        Dim lStartOfInsert As Integer, nNumField As Integer
        Dim sPath As String, sSymbol As String

        If bXMaster Then
            dteStartMaster = ConvertMSLongToVBDate(matXSymbols(nIndex).lStartDate)
            dteEndMaster = ConvertMSLongToVBDate(matXSymbols(nIndex).lEndDate)

            nNumField = matXSymbols(nIndex).nNumFields
            sSymbol = matXSymbols(nIndex).sSymbol.Trim

            sPath = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
        Else
            dteStartMaster = ConvertMSDate2VBDate(matSymbols(nIndex).abStartDate)
            dteEndMaster = ConvertMSDate2VBDate(matSymbols(nIndex).abEndDate)

            nNumField = matSymbols(nIndex).nNumFields
            sSymbol = matSymbols(nIndex).sSymbol.Trim
            sPath = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
        End If

        Dim lRecStart As Integer

        'Check if the edit date for a record is the same as the record. If it is then the
        'record number will be specified(>1) and so write without doing a search for that record

        ' SQL freeze fix
        If (nRecNum > -1 AndAlso nRecNum <= nTotalNum AndAlso nRecNum >= 1 AndAlso nTotalNum > 0) Then
            ' This record is an edit in place. Replace the record data with user data
            lRecStart = nRecNum + 1
        Else

            lStartOfInsert = 1

            '   ****** APPEND CASE: The record must be added to file end ******
            ' Check here if date is larger than EndDate
            If (dDate > dteEndMaster) Then
                lRecStart = nTotalNum + 1
                nTotalNum = lRecStart

                ' SQL BUG FIX-VER6.0 8/29/97
                ' Need to change master file end date here.
                EndDateByIndex(nIndex, bXMaster) = dDate

                mbMasterHeader = True
                mbDataHeader = True
            Else
                lStartOfInsert = 2

                '   ****** PREPEND CASE: The record is earlier than the start date ******
                If (dDate < dteStartMaster) Then
                    nTotalNum = 1
                    lRecStart = 1

                    StartDateByIndex(nIndex, bXMaster) = dDate
                    EndDateByIndex(nIndex, bXMaster) = dDate
                    mbMasterHeader = True
                    mbDataHeader = True
                Else
                    lStartOfInsert = 3

                    If (dDate = dteEndMaster) Then
                        ' The record is already at the end of file
                        lRecStart = nTotalNum
                    Else
                        lStartOfInsert = 4

                        ' Record to be changed is in file and it is an edit in place
                        lRecStart = GetRecordIndexByDate(oReader, nNumField, dDate, Nothing) + 1

                        If lRecStart = 0 Then
                            modOTError.Log("PutRec", "Date " & CStr(dDate) & " does not exist in symbol " & sSymbol)
                        End If

                        nTotalNum = lRecStart
                        EndDateByIndex(nIndex, bXMaster) = dDate
                        mbDataHeader = True
                        mbMasterHeader = True
                    End If
                End If
            End If
        End If

        If lRecStart = 0 Then
            Exit Sub
        End If

        lStartOfInsert = 6

        ' Write the record at position lRecStart
        Select Case nNumField
            Case 5
                SaveRecordField5(oReader, _
                                oWriter, _
                                lRecStart, _
                                dDate, _
                                fHigh, _
                                fLow, _
                                fClose, _
                                fVolume)

            Case 7
                SaveRecordField7(oReader, _
                                oWriter, _
                                lRecStart, _
                                dDate, _
                                fOpen, _
                                fHigh, _
                                fLow, _
                                fClose, _
                                fVolume, _
                                fOpenInt)

            Case 6
                SaveRecordField6(oReader, _
                                oWriter, _
                                lRecStart, _
                                dDate, _
                                fOpen, _
                                fHigh, _
                                fLow, _
                                fClose, _
                                fVolume)

            Case Else
                modOTError.Log("PutRec", "Invalid field count: " & Str(nNumField))
        End Select

    End Sub

    ' New routine. 11/18/99
    ' Widens the master start/end dates to cover the dates in the array.
    Private Sub UpdateStartEndDate(ByVal adDate() As Date, _
                                   ByVal nIndex As Integer, _
                                   ByVal bXmaster As Boolean)

        Dim dteStartMaster As Date
        Dim dteEndMaster As Date
        Dim n As Integer


        If Not adDate Is Nothing Then
            If adDate.Length = 0 Then
                Exit Sub
            End If

            dteStartMaster = StartDateByIndex(nIndex, bXmaster)
            dteEndMaster = EndDateByIndex(nIndex, bXmaster)
            For n = 0 To adDate.Length - 1
                If (adDate(n) < dteStartMaster) Then
                    dteStartMaster = adDate(n)
                    dteEndMaster = adDate(n)
                Else
                    dteEndMaster = adDate(n)
                End If
            Next n

            EndDateByIndex(nIndex, bXmaster) = dteEndMaster
            StartDateByIndex(nIndex, bXmaster) = dteStartMaster
            mbMasterHeader = True
        End If
    End Sub

    ' New routine. 11/18/99
    Private Function SaveRecordField7(ByVal oReader As BinaryReader, _
                                      ByVal oWriter As BinaryWriter, _
                                      ByVal nRec As Integer, _
                                      ByVal dDate As Date, _
                                      ByVal fOpen As Single, _
                                      ByVal fHigh As Single, _
                                      ByVal fLow As Single, _
                                      ByVal fClose As Single, _
                                      ByVal fVolume As Single, _
                                      ByVal fOpenInt As Single) _
                                      As Short

        Dim lOffset As Integer, nRecSize As Integer

        Dim tRecord As tData7

        tRecord.Initialize()
        nRecSize = 28

        lOffset = nRecSize + (nRecSize * (nRec - 1))

        If lOffset <= oWriter.BaseStream.Length Then
            ' Go to the record to be replaced
            oWriter.Seek(lOffset, SeekOrigin.Begin)
            ConvertVBDate2MSDate(dDate, tRecord.abDate)
            ConvertFloat2MSBin(fOpen, tRecord.abOpen(0))
            ConvertFloat2MSBin(fHigh, tRecord.abHigh(0))
            ConvertFloat2MSBin(fLow, tRecord.abLow(0))
            ConvertFloat2MSBin(fClose, tRecord.abClose(0))

            ' Volume is a float, and SHOULD be passed to this routine
            ' as sngVol.
            ConvertFloat2MSBin(fVolume, tRecord.abVolume(0))

            ConvertFloat2MSBin(fOpenInt, tRecord.abOpenInt(0))

            tRecord.WriteData(oWriter)
        End If

    End Function
    Private Function SaveRecordField6(ByVal oReader As BinaryReader, _
                                      ByVal oWriter As BinaryWriter, _
                                      ByVal nRec As Integer, _
                                      ByVal dDate As Date, _
                                      ByVal fOpen As Single, _
                                      ByVal fHigh As Single, _
                                      ByVal fLow As Single, _
                                      ByVal fClose As Single, _
                                      ByVal fVolume As Single) _
                                        As Short

        Dim lOffset As Integer, nRecSize As Integer
        Dim tRecord As tData6

        tRecord.Initialize()
        ' Go to the record to be replaced
        nRecSize = 24
        lOffset = nRecSize + (nRecSize * (nRec - 1))

        oWriter.Seek(lOffset, SeekOrigin.Begin)

        ' Dump data into it
        ConvertVBDate2MSDate(dDate, tRecord.abDate)
        ConvertFloat2MSBin(fOpen, tRecord.abOpen(0))
        ConvertFloat2MSBin(fHigh, tRecord.abHigh(0))
        ConvertFloat2MSBin(fLow, tRecord.abLow(0))
        ConvertFloat2MSBin(fClose, tRecord.abClose(0))
        ConvertFloat2MSBin(fVolume, tRecord.abVolume(0))

        tRecord.WriteData(oWriter)

    End Function

    ' New routine. 11/18/99
    Private Function SaveRecordField5(ByVal oReader As BinaryReader, _
                                      ByVal oWriter As BinaryWriter, _
                                      ByVal nRec As Integer, _
                                      ByVal dDate As Date, _
                                      ByVal fHigh As Single, _
                                      ByVal fLow As Single, _
                                      ByVal fClose As Single, _
                                      ByVal fVolume As Single) _
                                        As Integer

        Dim lOffset As Integer, nRecSize As Integer

        Dim tRecord As tData5

        tRecord.Initialize()

        nRecSize = 20
        lOffset = nRecSize + (nRecSize * (nRec - 1))

        oWriter.Seek(lOffset, SeekOrigin.Begin)

        ConvertVBDate2MSDate(dDate, tRecord.abDate)
        ConvertFloat2MSBin(fHigh, tRecord.abHigh(0))
        ConvertFloat2MSBin(fLow, tRecord.abLow(0))
        ConvertFloat2MSBin(fClose, tRecord.abClose(0))
        ConvertFloat2MSBin(fVolume, tRecord.abVolume(0))

        tRecord.WriteData(oWriter)

    End Function

    ' Creates a MASTER file in the MS DIR specified.
    Public Sub CreateMasterFile()

        Dim oWriter As BinaryWriter
        Dim sNativeStack As String = String.Empty

        Try
            If msPath = "" Then
                modOTError.Log("CreateMasterFile", "Must specify path first.")
                Exit Sub
            End If

            If mnNumSymbols > 0 Then
                modOTError.Log("CreateMetaDir", "MS Directory already exists.")
                Exit Sub
            End If

            mnNumSymbols = 0

            ' Change to read/write
            ChangeAttr(msPath & "\MASTER.")

            oWriter = New BinaryWriter(New FileStream(msPath & "\MASTER", FileMode.OpenOrCreate, FileAccess.ReadWrite))
            mtHeader.Initialize()
            mtHeader.WriteData(oWriter)

            oWriter.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Private Sub ChangeAttr(ByVal sFile As String)

        ' Change to read/write
        If Dir(sFile, vbNormal) <> "" Then
            If File.GetAttributes(sFile) = FileAttributes.ReadOnly Then
                File.SetAttributes(sFile, FileAttributes.Normal)
            End If
        End If

    End Sub

    ' NOTE: We must specify an additional parameter bXMaster in GetDataFile
    ' as function will reference MASTER and/or MASTERX.
    Public Function CreateDataFile( _
        ByVal sSymbol As String, _
        ByVal sName As String, _
        ByVal nPeriodicity As enuPeriodicity, _
        ByVal nCompression As Short, _
        ByVal sPath As String, _
        ByVal dStartDate As Date, _
        ByVal dEndDate As Date, _
        ByRef bXMaster As Boolean) As Integer
        ' PURPOSE: Opens data file for symbol passed (creating the symbol and the
        ' file if needed), and returns the index of the symbol
        ' ARGS: Symbol directory for input only

        Dim nIndex As Integer
        Dim bCreating As Boolean
        Dim oHeader7 As tDataHeader7
        Dim oHeader6 As tDataHeader6
        Dim oHeader5 As tDataHeader5
        Dim sNativeStack As String = String.Empty

        Try
            SwitchToPath(sPath)

            nIndex = FindSymbol(sSymbol, bXMaster)
            If nIndex < 0 Then
                nIndex = CreateSymbol(sSymbol, sName, nPeriodicity, nCompression, bXMaster)

                bCreating = True

                Dim oWriter As BinaryWriter
                If (bXMaster) Then
                    oWriter = New BinaryWriter(New FileStream(sPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd", FileMode.OpenOrCreate, FileAccess.Write))
                Else
                    oWriter = New BinaryWriter(New FileStream(sPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat", FileMode.OpenOrCreate, FileAccess.Write))
                End If

                Dim f As Integer
                If matXSymbols.Length > 0 Then
                    f = matXSymbols(0).nNumFields
                Else
                    f = 7
                End If
                Select Case f
                    Case 7, 127
                        oHeader7.Initialize()
                        oHeader7.WriteData(oWriter)
                    Case 6, 63
                        oHeader6.Initialize()
                        oHeader6.WriteData(oWriter)
                    Case 5, 31
                        oHeader5.Initialize()
                        oHeader5.WriteData(oWriter)
                End Select

                oWriter.Close()
            End If

            If nIndex >= 0 Then
                ' Set to write to master file.
                mbMasterHeader = True
                If bXMaster Then
                    If Not bCreating Then
                        matXSymbols(nIndex).lStartDate = ConvertVBDate2MSLongEx(dStartDate)
                        matXSymbols(nIndex).lEndDate = ConvertVBDate2MSLongEx(dEndDate)
                    End If

                    WriteSingleXMasterRecord(nIndex)
                Else
                    If Not bCreating Then
                        ConvertVBDate2MSDate(dStartDate, matSymbols(nIndex).abStartDate)
                        ConvertVBDate2MSDate(dEndDate, matSymbols(nIndex).abEndDate)
                    End If

                    WriteSingleMasterRecord(nIndex)
                End If
            Else
                CreateDataFile = -1
                Exit Function
            End If

            CreateDataFile = nIndex
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ' Added this routine as a fail safe...
    ' Gets the record count quickly using the data headers
    Public Function RecordsCount(ByVal sSymbol As String, _
                                           ByVal nIndex As Integer) As Integer

        Dim bXMaster As Boolean
        Dim nNumField As Integer, sPath As String, nTotaleRecs As Integer
        Dim tDataHeader7 As tDataHeader7
        Dim tDataHeader6 As tDataHeader6
        Dim tDataHeader5 As tDataHeader5

        Dim oReader As BinaryReader
        Dim sNativeStack As String = String.Empty

        Try
            nTotaleRecs = 0

            If nIndex = -1 Then
                nIndex = FindSymbol(sSymbol, bXMaster)

                ' File not found case
                If nIndex < 0 Then
                    RecordsCount = -1
                    Exit Function
                End If
            End If

            If bXMaster Then
                nNumField = matXSymbols(nIndex).nNumFields
                sPath = msPath & "\F" & (matXSymbols(nIndex).nFileNum).ToString & ".mwd"
            Else
                nNumField = matSymbols(nIndex).nNumFields
                sPath = msPath & "\F" & (matSymbols(nIndex).nFileNum).ToString & ".dat"
            End If

            oReader = New BinaryReader(New FileStream(sPath, FileMode.Open, FileAccess.Read))

            Select Case nNumField
                Case 7, 127
                    tDataHeader7.Initialize()
                    tDataHeader7.ReadData(oReader)

                    nTotaleRecs = tDataHeader7.nNumRec - 1

                Case 6, 63
                    tDataHeader6.Initialize()
                    tDataHeader6.ReadData(oReader)
                    nTotaleRecs = tDataHeader6.nNumRec - 1

                Case 5, 31
                    tDataHeader5.Initialize()
                    tDataHeader5.ReadData(oReader)
                    nTotaleRecs = tDataHeader5.nNumRec - 1
            End Select

            oReader.Close()

            ' Negative recs
            Return TIIf(nTotaleRecs < 0, 0, nTotaleRecs) ' If the symbol is not in the file, the return value is going to be 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    Public Sub SetPath(ByVal sPath As String)
        Dim sNativeStack As String = String.Empty

        Try
            SwitchToPath(sPath)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    ' Function takes matSymbols and sees if the Recs in the data file are Adjusted Recs
    Public Function ScanForUnadjustedRecords(ByVal nIndex As Integer, _
                                            ByVal bXmaster As Boolean, _
                                            ByVal dteSplit As Date, _
                                            ByVal fRatio As Single) As Date

        ' Meaning: This function will scan from nStartOfAdjc Record to Record 0 checking for the
        ' first unadjusted Record
        ' ARGS: symPosition is symbol index in MS file system.

        Dim nStart As Integer, lRecNum As Integer
        Dim dteTempDate As Date
        Dim sngLow As Single, sngHigh As Single, sngOpen As Single, sngClose As Single, sngVOl As Single, sngOI As Single
        Dim bAll As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' Calculate the offset of last (first here) adjusted Record
            lRecNum = GetRecordIndexByDate(nIndex, bXmaster, dteSplit, False, Nothing)

            For nStart = lRecNum To 0 Step -1

                GetRecord(nIndex, bXmaster, nStart + 1, dteTempDate, sngOpen, sngHigh, sngLow, sngClose, sngVOl, sngOI, bAll)

                If Not IsAdjustedForSplit(nIndex, bXmaster, dteTempDate, fRatio, 0, 0) Then
                    ' Found the first unadjusted Record. So return
                    ScanForUnadjustedRecords = dteTempDate
                    Exit Function
                End If
            Next nStart

            ScanForUnadjustedRecords = dteSplit.AddDays(1)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function
    ' Added to support the add/get other functions DLL - APIWRAP.DLL
    Public Function NumSymbols(ByVal sPath As String) As Integer
        Dim sNativeStack As String = String.Empty

        Try
            SwitchToPath(sPath)
            NumSymbols = mtHeader.nNumSymbols + mtXHeader.nNumSymbols
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Function DataFileExits(ByVal sSymbol As String, ByVal sPath As String) As Boolean

        ' PURPOSE:   Function returns if data exists or not

        Dim nIndex As Integer, bXMaster As Boolean
        Dim sFile As String           ' Name of file containing symbol.
        Dim sNativeStack As String = String.Empty

        Try
            SwitchToPath(sPath)
            nIndex = FindSymbol(sSymbol, bXMaster)

            ' No symbol case
            If (nIndex = -1) Then
                DataFileExits = False
                Exit Function
            End If

            If (bXMaster) Then
                sFile = msPath & "\" & "F" & matXSymbols(nIndex).nFileNum.ToString & ".mwd"
            Else
                sFile = msPath & "\" & "F" & matSymbols(nIndex).nFileNum.ToString & ".dat"
            End If

            If (Not File.Exists(sFile)) Then
                DataFileExits = False
                Exit Function
            End If

            DataFileExits = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ' Reads the header and all records of a 7-field data file.
    Private Sub Display(ByVal oReader As BinaryReader)

        Dim tHeader As tDataHeader7
        Dim tRecord As tData7

        Dim n As Integer

        ' Set tHeader to the bytes starting at the right position
        oReader.BaseStream.Seek(0, SeekOrigin.Begin)
        tHeader.Initialize()
        tHeader.ReadData(oReader)
        tRecord.Initialize()

        ' Remember to load header
        For n = 0 To tHeader.nNumRec - 2
            tRecord.ReadData(oReader)
        Next n

    End Sub
End Class
