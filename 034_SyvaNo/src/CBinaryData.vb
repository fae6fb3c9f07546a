' Packs tagged values into one length-prefixed byte buffer and unpacks such a buffer back into
' those values. Callers add values with the Set methods, each keyed by a one-byte id within its
' type. Each call adds the entry to that type's SortedList field, grows mnLength by exactly the
' bytes the entry will take, and sets the type's bit in mnDataTypeMask. ToBinary writes a 7-byte
' header and then one section for each type present, in a fixed order. FromBinary reads the
' header, relies on the mask to know which sections follow, and refills the lists in the same
' order. The Get, Find and Contains methods read only from those lists, so they see what the Set
' calls or the last FromBinary put there.
Option Strict On

Imports System.Runtime.InteropServices

Public Class CBinaryData

    ''' <summary>
    ''' Each member is a single bit, and a set bit in mnDataTypeMask marks that the section is
    ''' present. Bit order is not stream order: ByteArrayLong (&amp;H80) sits between String and
    ''' ByteArray here, but ToBinary and FromBinary handle it last.
    ''' </summary>
    Private Enum enuDataType As Short
        enuDataTypeInvalid = &H0S
        enuDataTypeByte = &H1S
        enuDataTypeShort = &H2S
        enuDataTypeInt = &H4S
        enuDataTypeSingle = &H8S
        enuDataTypeDouble = &H10S
        enuDataTypeDate = &H20S
        enuDataTypeString = &H40S
        enuDataTypeByteArrayLong = &H80S
        enuDataTypeByteArray = &H100S
        enuDataTypeShortArray = &H200S
        enuDataTypeIntArray = &H400S
        enuDataTypeSingleArray = &H800S
        enuDataTypeDoubleArray = &H1000S
        enuDataTypeDateArray = &H2000S
        enuDataTypeStringArray = &H4000S
    End Enum
    ''' <summary>
    ''' A string array element carries its length in one byte, so SetStringArray cuts each element
    ''' to 255 characters.
    ''' </summary>
    Private Const MAX_STRING_LEN_ARR As Byte = 255
    ''' <summary>
    ''' A single string carries its length in two bytes, so SetString cuts text to 65535 characters.
    ''' </summary>
    Private Const MAX_STRING_LEN As Int32 = 65535
    Private Const LEN_BYTE As Short = 1
    Private Const LEN_SHORT As Short = 2
    Private Const LEN_INT As Short = 4
    Private Const LEN_SINGLE As Short = 4
    Private Const LEN_DOUBLE As Short = 8
    Private Const LEN_DATE As Short = 8
    ''' <summary>
    ''' Header size is a 4-byte total length, a 1-byte type and a 2-byte type mask. When mnLength
    ''' equals this value, no data has been added.
    ''' </summary>
    Private Const LEN_HEADER As Short = 7

    ''' <summary>
    ''' One list per value type, keyed by the Byte id given to the Set call. SortedList keeps its
    ''' keys in ascending order, so entries are serialized in id order. A field stays Nothing until
    ''' its first Set call or until FromBinary finds its section, and Reset returns it to Nothing.
    ''' </summary>
    Dim mDataByte As SortedList
    Dim mDataShort As SortedList
    Dim mDataInt As SortedList
    Dim mDataSingle As SortedList
    Dim mDataDouble As SortedList
    Dim mDataDate As SortedList
    Dim mDataString As SortedList
    Dim mDataBitArray As SortedList
    Dim mDataByteArray As SortedList
    Dim mDataByteArrayLong As SortedList
    Dim mDataShortArray As SortedList
    Dim mDataIntArray As SortedList
    Dim mDataSingleArray As SortedList
    Dim mDataDateArray As SortedList
    Dim mDataDoubleArray As SortedList
    Dim mDataStringArray As SortedList

    ''' <summary>
    ''' Type byte carried in the header. This class only stores and copies it, and Reset leaves it
    ''' unchanged.
    ''' </summary>
    Dim mbyType As Byte
    ''' <summary>
    ''' Running size of the whole serialized buffer, header included. The first Set call for a type
    ''' adds one byte for that section's count byte, and every Set call adds the bytes of its entry.
    ''' ToBinary allocates exactly this many bytes.
    ''' </summary>
    Dim mnLength As Integer
    ''' <summary>
    ''' OR of the enuDataType bits for the sections that hold data. FromBinary uses it to decide
    ''' which sections to read.
    ''' </summary>
    Dim mnDataTypeMask As Short
    ''' <summary>
    ''' Number of input bytes available to the last FromBinary call. CheckRange tests every read
    ''' against it.
    ''' </summary>
    Dim mnBufferLength As Integer

    ''' <summary>
    ''' RtlMoveMemory overloads copy raw bits between a float and an integer of the same size. This
    ''' lets Single and Double values pass through Marshal's integer read and write methods without
    ''' any numeric conversion. The nLength argument must equal the size of both ByRef operands: 4
    ''' for the Integer/Single pairs and 8 for the Int64/Double pairs.
    ''' </summary>
    Public Declare Ansi Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Integer, ByRef src As Single, ByVal nLength As Integer) As Boolean
    Public Declare Ansi Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Int64, ByRef src As Double, ByVal nLength As Integer) As Boolean
    Public Declare Ansi Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Single, ByRef src As Integer, ByVal nLength As Integer) As Boolean
    Public Declare Ansi Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Double, ByRef src As Int64, ByVal nLength As Integer) As Boolean

    ''' <summary>
    ''' Starts empty, counting only the header size. Until a value is set, Length reports 0 and
    ''' ToBinary returns Nothing.
    ''' </summary>
    Public Sub New()
        mnLength = LEN_HEADER
    End Sub

    ''' <summary>
    ''' Counts the header size, then parses abyData from nStartIndex. If the data is too short,
    ''' FromBinary returns 0 and the instance stays empty.
    ''' </summary>
    Public Sub New(ByRef abyData() As Byte, ByVal nStartIndex As Integer)
        mnLength = LEN_HEADER
        FromBinary(abyData, nStartIndex)
    End Sub

    Public Property Type() As Byte
        Get
            Return mbyType

        End Get

        Set(ByVal Value As Byte)
            mbyType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 0 instead of the bare header size of 7 when no value has been added. Otherwise it
    ''' gives the full size ToBinary will produce, for example 13 after a single SetInt.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
        Get
            Return CType(IIf(mnLength = 7, 0, mnLength), Integer)
        End Get

    End Property

    ''' <summary>
    ''' Clears every section and the mask and shrinks mnLength back to the header size. mbyType and
    ''' mnBufferLength keep their values. FromBinary calls this before filling the lists, so loading
    ''' replaces earlier data rather than merging with it.
    ''' </summary>
    Public Sub Reset()
        mnLength = LEN_HEADER
        mnDataTypeMask = enuDataType.enuDataTypeInvalid
        mDataByte = Nothing
        mDataShort = Nothing
        mDataInt = Nothing
        mDataSingle = Nothing
        mDataDouble = Nothing
        mDataDate = Nothing
        mDataString = Nothing
        mDataBitArray = Nothing
        mDataByteArray = Nothing
        mDataByteArrayLong = Nothing
        mDataShortArray = Nothing
        mDataIntArray = Nothing
        mDataSingleArray = Nothing
        mDataDateArray = Nothing
        mDataDoubleArray = Nothing
        mDataStringArray = Nothing
    End Sub

    ''' <summary>
    ''' Builds the buffer in two phases. Fixed-size sections are written with Marshal calls into an
    ''' unmanaged block of mnLength bytes, and that prefix is copied to the managed result. The
    ''' variable-size sections are then written straight into the managed array, with the block
    ''' reused as scratch space for turning lengths and typed arrays into bytes. Example: after
    ''' SetInt(3, 100), mnLength is 13 and the output is the length 13, the type byte, mask
    ''' &amp;H0004, count 1, id 3, then the four bytes of 100.
    ''' </summary>
    Public Function ToBinary() As Byte()
        Dim aby() As Byte
        Dim pData As IntPtr
        Dim nOffset As Integer = 0

        ' The result is sized from mnLength, so each Set method must add exactly the bytes its
        ' writer emits for the writes to end at the array's last byte.
        ReDim aby(mnLength - 1)
        ' With nothing added there is nothing to send, so the empty case returns Nothing rather
        ' than a header-only buffer.
        If mnLength = LEN_HEADER Then
            Return Nothing
        End If
        ' The block is as large as the whole output. That also makes it big enough to hold any
        ' single array when the writers below use it as scratch.
        pData = Marshal.AllocCoTaskMem(mnLength)
        Try
        ' The header's length field is the total buffer size including the header itself.
        ' FromBinary compares it against the number of bytes it receives.
        Marshal.WriteInt32(pData, nOffset, mnLength)
        nOffset += 4
        Marshal.WriteByte(pData, nOffset, mbyType)
        nOffset += 1
        Marshal.WriteInt16(pData, nOffset, mnDataTypeMask)
        nOffset += 2
        ' This section order must match the read order in FromBinary exactly. Sections carry no
        ' type marker of their own and are located only by position and the mask. A writer given a
        ' Nothing or empty list writes nothing, not even a count byte, which matches the cleared
        ' mask bit.
        WriteDataByte(mDataByte, pData, nOffset)
        WriteDataShort(mDataShort, pData, nOffset)
        WriteDataInt(mDataInt, pData, nOffset)
        WriteDataSingle(mDataSingle, pData, nOffset)
        WriteDataDouble(mDataDouble, pData, nOffset)
        WriteDataDouble(mDataDate, pData, nOffset) 'dates are passed and stored as OLE datetime values (double)

        ' So far everything has been written only to the unmanaged block. This copies those
        ' nOffset bytes into the result, so the remaining writers can append directly to aby from
        ' nOffset onward.
        Marshal.Copy(pData, aby, 0, nOffset)
        WriteDataString(mDataString, aby, nOffset)
        WriteDataByteArray(mDataByteArray, pData, aby, nOffset)
        WriteDataShortArray(mDataShortArray, pData, aby, nOffset)
        WriteDataIntArray(mDataIntArray, pData, aby, nOffset)
        WriteDataSingleArray(mDataSingleArray, pData, aby, nOffset)
        WriteDataDoubleArray(mDataDoubleArray, pData, aby, nOffset)
        WriteDataDoubleArray(mDataDateArray, pData, aby, nOffset) 'dates are passed and stored as OLE datetime values (double)
        WriteDataStringArray(mDataStringArray, pData, aby, nOffset)
        ' The long byte array section goes last, even though its mask bit is lower than the other
        ' array bits, because FromBinary reads it last.
        WriteDataByteArrayLong(mDataByteArrayLong, pData, aby, nOffset)
        Finally
            ' The block is released whether the writers finish or throw.
            Marshal.FreeCoTaskMem(pData)
        End Try
        Return aby
    End Function

    ''' <summary>
    ''' Copies the serialized buffer into abyData at nOffset and returns its length, so abyData
    ''' needs room for Length bytes from nOffset. When no value has been added, it copies nothing
    ''' and returns the Integer default 0 through Exit Function. nOffset is not advanced in either
    ''' case.
    ''' </summary>
    Public Function ToBinary(ByRef abyData() As Byte, ByRef nOffset As Integer) As Integer
        Dim aby() As Byte = ToBinary()
        If aby Is Nothing Then Exit Function

        Array.Copy(aby, 0, abyData, nOffset, aby.Length)
        Return aby.Length
    End Function

    ''' <summary>
    ''' Reads Binary Data
    ''' </summary>
    ''' <param name="abyDataIn"></param>
    ''' <param name="nStartIndex"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' The binary data passed to this subroutine are presumed to be in source code page on local machine
    ''' Because string data (codes and messages) do not have code page information string data is just stored as received
    ''' </remarks>
    Public Function FromBinary(ByRef abyDataIn() As Byte, ByVal nStartIndex As Integer) As Integer
        Dim aby() As Byte
        Dim nLen As Integer
        Dim xLen As Integer
        Dim pData As IntPtr
        Dim nOffset As Integer = 0

        ' Parses from nStartIndex to the end of abyDataIn and returns the bytes consumed, which is
        ' the offset just after the last section read. It returns 0 if the input is shorter than
        ' the length its header states. A successful load discards any earlier content first.
        nLen = abyDataIn.Length - nStartIndex
        ' Len of an Integer is 4, so at least 5 bytes must remain before the length field is read.
        ' For example, 4 remaining bytes return 0.
        If nLen <= Len(xLen) Then Return 0
        ' At offset 0 the caller's array is used as it is. Otherwise the tail from nStartIndex is
        ' copied, so every read below can start at 0.
        If nStartIndex = 0 Then
            aby = abyDataIn
        Else
            ReDim aby(nLen - 1)
            Array.Copy(abyDataIn, nStartIndex, aby, 0, nLen)
        End If

        ' The whole input is copied to unmanaged memory so numeric sections can be read with
        ' Marshal at byte offsets. String and byte-array sections read from the managed copy aby
        ' instead. Both hold the same bytes at the same offsets.
        pData = Marshal.AllocCoTaskMem(nLen)
        Try
            Marshal.Copy(aby, 0, pData, nLen)
            ' Set before any section is read, so CheckRange bounds reads by the bytes actually
            ' received rather than by the length the header claims.
            mnBufferLength = nLen

            xLen = Marshal.ReadInt32(pData, nOffset)
            ' A declared total larger than the input means the message is incomplete. The method
            ' returns 0 before Reset runs, so the current content stays intact.
            If nLen < xLen OrElse nLen < LEN_HEADER Then 'not all data
                Return 0
            End If

            Reset()
            ' mnLength takes the header's value, so Length reports the size of the loaded buffer.
            mnLength = xLen
            nOffset += 4
            mbyType = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            mnDataTypeMask = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            ' Each set mask bit means one section follows. Sections are read in the order ToBinary
            ' writes them, and each reader advances nOffset past the bytes it consumed.
            If (mnDataTypeMask And enuDataType.enuDataTypeByte) <> 0 Then mDataByte = ReadDataByte(pData, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeShort) <> 0 Then mDataShort = ReadDataShort(pData, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeInt) <> 0 Then mDataInt = ReadDataInt(pData, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeSingle) <> 0 Then mDataSingle = ReadDataSingle(pData, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeDouble) <> 0 Then mDataDouble = ReadDataDouble(pData, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeDate) <> 0 Then mDataDate = ReadDataDouble(pData, nOffset) 'dates are passed as OLE date time (double) values

            ' From the string section onward, readers also receive the managed copy aby, because
            ' strings and byte arrays are decoded from it directly.
            If (mnDataTypeMask And enuDataType.enuDataTypeString) <> 0 Then mDataString = ReadDataString(pData, aby, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeByteArray) <> 0 Then mDataByteArray = ReadDataByteArray(pData, aby, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeShortArray) <> 0 Then mDataShortArray = ReadDataShortArray(pData, aby, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeIntArray) <> 0 Then mDataIntArray = ReadDataIntArray(pData, aby, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeSingleArray) <> 0 Then mDataSingleArray = ReadDataSingleArray(pData, aby, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeDoubleArray) <> 0 Then mDataDoubleArray = ReadDataDoubleArray(pData, aby, nOffset)
            If (mnDataTypeMask And enuDataType.enuDataTypeDateArray) <> 0 Then mDataDateArray = ReadDataDoubleArray(pData, aby, nOffset) 'dates are passed as OLE date time (double) values
            If (mnDataTypeMask And enuDataType.enuDataTypeStringArray) <> 0 Then mDataStringArray = ReadDataStringArray(pData, aby, nOffset)

            ' Read last to match ToBinary, despite its lower mask bit.
            If (mnDataTypeMask And enuDataType.enuDataTypeByteArrayLong) <> 0 Then mDataByteArrayLong = ReadDataByteArrayLong(pData, aby, nOffset)

            ' nOffset now counts the header plus every section read. Adding it to nStartIndex
            ' gives the position just after this buffer in the caller's array.
            FromBinary = nOffset
        Finally
            Marshal.FreeCoTaskMem(pData)
        End Try
    End Function

    Private Sub CheckRange(ByVal nOffset As Integer, ByVal nSize As Integer)
        ' Throws unless nSize bytes starting at nOffset lie inside the input FromBinary received.
        ' The test is written as nOffset > mnBufferLength - nSize so that a large size cannot
        ' overflow a sum. With 13 bytes received, offset 8 with size 5 passes, while offset 9
        ' throws.
        If nSize < 0 OrElse nOffset < 0 OrElse nOffset > mnBufferLength - nSize Then
            Throw New IndexOutOfRangeException()
        End If
    End Sub


    ''' <summary>
    ''' Each Set method adds one id/value entry to its type's list and keeps mnLength equal to the
    ''' serialized size. SortedList.Add throws on a repeated id before mnLength or the mask is
    ''' touched, so a duplicate leaves both unchanged.
    ''' </summary>
    Public Sub SetByte(ByVal nId As Byte, ByVal byData As Byte)
        If mDataByte Is Nothing Then
            mDataByte = New SortedList(5)
            mnLength += 1
        End If
        mDataByte.Add(nId, byData)
        ' Len of a Byte is 1, so each entry adds 2 bytes: one id byte and one value byte, as
        ' WriteDataByte emits them.
        mnLength += CType(Len(byData) + 1, Integer)
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeByte, Short)
    End Sub

    Public Sub SetShort(ByVal nId As Byte, ByVal nData As Short)
        If mDataShort Is Nothing Then
            mDataShort = New SortedList(5)
            mnLength += 1
        End If
        mDataShort.Add(nId, nData)
        ' Len of a Short is 2, so each entry adds 3 bytes: the id byte plus the value.
        mnLength += CType(Len(nData) + 1, Integer)
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeShort, Short)
    End Sub

    Public Sub SetInt(ByVal nId As Byte, ByVal nData As Integer)
        If mDataInt Is Nothing Then
            mDataInt = New SortedList(5)
            mnLength += 1
        End If
        mDataInt.Add(nId, nData)
        ' One id byte plus four value bytes, as WriteDataInt writes them.
        mnLength += 5
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeInt, Short)
    End Sub

    Public Sub SetSingle(ByVal nId As Byte, ByVal fData As Single)
        If mDataSingle Is Nothing Then
            mDataSingle = New SortedList(5)
            mnLength += 1
        End If
        mDataSingle.Add(nId, fData)
        ' One id byte plus the four bytes of the Single's bit pattern.
        mnLength += 5
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeSingle, Short)
    End Sub

    Public Sub SetDouble(ByVal nId As Byte, ByVal dData As Double)
        If mDataDouble Is Nothing Then
            mDataDouble = New SortedList(5)
            mnLength += 1
        End If
        mDataDouble.Add(nId, dData)
        ' One id byte plus the eight bytes of the Double's bit pattern.
        mnLength += 9
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeDouble, Short)
    End Sub

    Public Sub SetDate(ByVal nId As Byte, ByVal dData As Date)
        If mDataDate Is Nothing Then
            mDataDate = New SortedList(5)
            mnLength += 1
        End If
        ' Dates are held as their OLE Automation double, so they take the same 9 bytes per entry
        ' as a Double and go through the double writer and reader. GetDate converts them back.
        mDataDate.Add(nId, dData.ToOADate)
        mnLength += 9
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeDate, Short)
    End Sub

    ''' <summary>
    ''' Each entry adds an id byte, two length bytes and one byte per character, because the ASCII
    ''' encoding used by the writer gives exactly one byte per character. For example, "AB" adds 5
    ''' bytes, plus 1 for the section count byte on first use.
    ''' </summary>
    Public Sub SetString(ByVal nId As Byte, ByVal sData As String)
        If mDataString Is Nothing Then
            mDataString = New SortedList(1)
            mnLength += 1
        End If
        If sData.Length > MAX_STRING_LEN Then 'maximum length allowed is 2 bytes
            sData = sData.Substring(0, MAX_STRING_LEN)
        End If
        mDataString.Add(nId, sData)
        mnLength += CType(sData.Length + LEN_BYTE + LEN_SHORT, Integer)
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeString, Short)
    End Sub
    ''' <summary>
    ''' Stores the array reference itself, not a copy. Each entry takes an id byte, a 2-byte element
    ''' count and then the bytes. The count is written as a Short, so it must fit in 32767; larger
    ''' data belongs in SetByteArrayLong.
    ''' </summary>
    Public Sub SetByteArray(ByVal nId As Byte, ByRef abyData() As Byte)

        If mDataByteArray Is Nothing Then
            mDataByteArray = New SortedList(1)
            mnLength += 1
        End If
        mDataByteArray.Add(nId, abyData)
        mnLength += abyData.Length * LEN_BYTE + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeByteArray, Short)
    End Sub

    ''' <summary>
    ''' Like SetByteArray, but the element count is a 4-byte Integer. Each entry costs the id byte
    ''' plus 4 plus the data, so 1000 bytes add 1005.
    ''' </summary>
    Public Sub SetByteArrayLong(ByVal nId As Byte, ByRef abyData() As Byte)
        If mDataByteArrayLong Is Nothing Then
            mDataByteArrayLong = New SortedList(1)
            mnLength += 1
        End If
        mDataByteArrayLong.Add(nId, abyData)
        mnLength += abyData.Length * LEN_BYTE + LEN_INT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeByteArrayLong, Short)
    End Sub

    Public Sub SetShortArray(ByVal nId As Byte, ByRef anData() As Short)

        If mDataShortArray Is Nothing Then
            mDataShortArray = New SortedList(1)
            mnLength += 1
        End If
        mDataShortArray.Add(nId, anData)
        ' Two bytes per Short, plus the 2-byte count and the id byte. Three elements add 9.
        mnLength += anData.Length * LEN_SHORT + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeShortArray, Short)
    End Sub

    Public Sub SetIntArray(ByVal nId As Byte, ByRef anData() As Integer)

        If mDataIntArray Is Nothing Then
            mDataIntArray = New SortedList(1)
            mnLength += 1
        End If
        mDataIntArray.Add(nId, anData)
        ' Four bytes per element, plus the count and the id. Ten elements add 43.
        mnLength += anData.Length * 4 + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeIntArray, Short)
    End Sub

    Public Sub SetSingleArray(ByVal nId As Byte, ByRef afData() As Single)

        If mDataSingleArray Is Nothing Then
            mDataSingleArray = New SortedList(6)
            mnLength += 1
        End If
        mDataSingleArray.Add(nId, afData)
        ' Four bytes per Single, plus the 2-byte count and the id byte.
        mnLength += afData.Length * LEN_SINGLE + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeSingleArray, Short)
    End Sub

    Public Sub SetDoubleArray(ByVal nId As Byte, ByRef adData() As Double)

        If mDataDoubleArray Is Nothing Then
            mDataDoubleArray = New SortedList(1)
            mnLength += 1
        End If
        mDataDoubleArray.Add(nId, adData)
        ' Eight bytes per Double, plus the 2-byte count and the id byte.
        mnLength += adData.Length * LEN_DOUBLE + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeDoubleArray, Short)
    End Sub

    Public Sub SetDateArray(ByVal nId As Byte, ByRef adData() As Date)
        ' Converts the dates into OLE Automation doubles in a new array, so the stored array is
        ' separate from the caller's. It is written and read by the double-array code, and
        ' GetDateArray converts it back.
        Dim ad(adData.Length - 1) As Double
        Dim nI1 As Integer

        If mDataDateArray Is Nothing Then
            mDataDateArray = New SortedList(1)
            mnLength += 1
        End If
        For nI1 = 0 To adData.Length - 1
            ad(nI1) = adData(nI1).ToOADate
        Next
        mDataDateArray.Add(nId, ad)
        mnLength += adData.Length * LEN_DOUBLE + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeDateArray, Short)
    End Sub


    ''' <summary>
    ''' Elements are cut to 255 characters because each length is written in one byte. The cut is
    ''' made in the caller's own array, which is then stored by reference. The loop adds each
    ''' element's character count, then the size gains one length byte per element, the 2-byte count
    ''' and the id byte. For example, {"A","BCD"} adds 4 + 2 + 2 + 1 = 9.
    ''' </summary>
    Public Sub SetStringArray(ByVal nId As Byte, ByRef asData() As String)
        Dim nI1 As Integer

        If mDataStringArray Is Nothing Then
            mDataStringArray = New SortedList(1)
            mnLength += 1
        End If
        For nI1 = 0 To asData.Length - 1
            If asData(nI1).Length > MAX_STRING_LEN_ARR Then asData(nI1) = asData(nI1).Substring(0, MAX_STRING_LEN_ARR)
            mnLength += CType(asData(nI1).Length, Short)
        Next
        mDataStringArray.Add(nId, asData)
        mnLength += asData.Length * LEN_BYTE + LEN_SHORT + LEN_BYTE
        mnDataTypeMask = CType(mnDataTypeMask Or enuDataType.enuDataTypeStringArray, Short)
    End Sub

    ''' <summary>
    ''' Get methods look the id up in their type's list and throw a NullReferenceException when that
    ''' type has no list yet. For an id missing from an existing list, SortedList returns Nothing.
    ''' CType then turns that into 0 for numeric types and Nothing for strings and arrays.
    ''' </summary>
    Public Function GetByte(ByVal nId As Byte) As Byte
        Return CType(mDataByte(nId), Byte)
    End Function

    Public Function GetShort(ByVal nId As Byte) As Short
        Return CType(mDataShort(nId), Short)
    End Function

    Public Function GetInt(ByVal nId As Byte) As Integer
        Return CType(mDataInt(nId), Integer)
    End Function

    Public Function GetSingle(ByVal nId As Byte) As Single
        Return CType(mDataSingle(nId), Single)
    End Function

    Public Function GetDouble(ByVal nId As Byte) As Double
        Return CType(mDataDouble(nId), Double)
    End Function

    ''' <summary>
    ''' Unlike the Get methods, these checks return False when the type has no list yet. They can be
    ''' called before the matching Get to avoid its exception for an absent type.
    ''' </summary>
    Public Function FindDate(ByVal nId As Byte) As Boolean
        If mDataDate Is Nothing Then Return False
        Return mDataDate.Contains(nId)
    End Function
    Public Function ContainsStringArray(ByVal nId As Byte) As Boolean
        If mDataStringArray Is Nothing Then Return False
        Return mDataStringArray.Contains(nId)
    End Function
    Public Function ContainsDoubleArray(ByVal nId As Byte) As Boolean
        If mDataDoubleArray Is Nothing Then Return False
        Return mDataDoubleArray.Contains(nId)
    End Function
    Public Function ContainsSingleArray(ByVal nId As Byte) As Boolean
        If mDataSingleArray Is Nothing Then Return False
        Return mDataSingleArray.Contains(nId)
    End Function
    Public Function ContainsInteger(ByVal nId As Byte) As Boolean
        If mDataInt Is Nothing Then Return False
        Return mDataInt.Contains(nId)
    End Function
    Public Function ContainsSingle(ByVal nId As Byte) As Boolean
        If mDataSingle Is Nothing Then Return False
        Return mDataSingle.Contains(nId)
    End Function

    ''' <summary>
    ''' The stored value is the OLE Automation double from SetDate or from the input buffer, and
    ''' Date.FromOADate turns it back into a Date.
    ''' </summary>
    Public Function GetDate(ByVal nId As Byte) As Date
        Dim d As Double = CType(mDataDate(nId), Double)

        Return Date.FromOADate(d)
    End Function

    Public Function GetString(ByVal nId As Byte) As String
        Return CType(mDataString(nId), String)
    End Function

    Public Function GetBitArray(ByVal nId As Byte) As Boolean()
        Dim abData As BitArray = CType(mDataBitArray(nId), BitArray)
        Dim abData1(abData.Length - 1) As Boolean

        abData.CopyTo(abData1, 0)
        Return abData1
    End Function

    Public Function GetByteArray(ByVal nId As Byte) As Byte()
        Return CType(mDataByteArray(nId), Byte())
    End Function
    Public Function GetByteArrayLong(ByVal nId As Byte) As Byte()
        Return CType(mDataByteArrayLong(nId), Byte())
    End Function
    Public Function GetShortArray(ByVal nId As Byte) As Short()
        Return CType(mDataShortArray(nId), Short())
    End Function

    Public Function GetIntArray(ByVal nId As Byte) As Integer()
        Return CType(mDataIntArray(nId), Integer())
    End Function

    Public Function GetSingleArray(ByVal nId As Byte) As Single()
        Return CType(mDataSingleArray(nId), Single())
    End Function

    Public Function GetDoubleArray(ByVal nId As Byte) As Double()
        Return CType(mDataDoubleArray(nId), Double())
    End Function

    ''' <summary>
    ''' Builds a new Date array from the stored doubles on each call, so edits to the returned array
    ''' do not change the stored values.
    ''' </summary>
    Public Function GetDateArray(ByVal nId As Byte) As Date()
        Dim ad() As Double
        Dim ad1() As Date
        Dim nI1 As Integer

        ad = CType(mDataDateArray(nId), Double())
        ReDim ad1(ad.Length - 1)
        For nI1 = 0 To ad1.Length - 1
            ad1(nI1) = Date.FromOADate(ad(nI1))
        Next
        Return ad1
    End Function

    Public Function GetStringArray(ByVal nId As Byte) As String()
        Return CType(mDataStringArray(nId), String())
    End Function

    ''' <summary>
    ''' Writes a Double at pData plus nOffset as its raw 8 bytes, by copying its bits into an Int64
    ''' and writing that. WriteDataDouble uses the same technique.
    ''' </summary>
    Public Shared Sub WriteDouble(ByVal dValue As Double, ByVal pData As IntPtr, ByVal nOffset As Integer)
        Dim nData As Int64

        MoveMemory(nData, dValue, Len(nData))
        Marshal.WriteInt64(pData, nOffset, nData)
    End Sub

    ''' <summary>
    ''' All section readers follow one pattern: a one-byte count, then that many entries, each
    ''' starting with a one-byte id. nOffset is passed by reference and left just past the section.
    ''' A count of 0 returns Nothing, so the field looks as if the section were absent. A count can
    ''' be at most 255 because it is a single byte.
    ''' </summary>
    Private Function ReadDataByte(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nValue As Byte
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            ' Each entry is range-checked as a whole, id and value together, before any read. A
            ' truncated entry therefore throws IndexOutOfRangeException instead of reading beyond
            ' the received bytes.
            CheckRange(nOffset, LEN_BYTE + LEN_BYTE)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nValue = Marshal.ReadByte(pData, nOffset)
            oDataList.Add(nId, nValue)
            nOffset += 1
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Entry layout is an id byte, then a 2-byte Short in native byte order, as WriteDataShort
    ''' writes it.
    ''' </summary>
    Private Function ReadDataShort(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nValue As Short
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nValue = Marshal.ReadInt16(pData, nOffset)
            oDataList.Add(nId, nValue)
            nOffset += 2
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Entry layout is an id byte, then a 4-byte Integer in native byte order.
    ''' </summary>
    Private Function ReadDataInt(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nValue As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_INT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nValue = Marshal.ReadInt32(pData, nOffset)
            oDataList.Add(nId, nValue)
            nOffset += 4
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Entry layout is an id byte, then the four bytes of a Single's bit pattern.
    ''' </summary>
    Private Function ReadDataSingle(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nTmp As Integer
        Dim fValue As Single
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SINGLE)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            ' The four bytes are read as an Integer and their bits copied into a Single, reversing
            ' WriteDataSingle. The value is restored bit for bit rather than converted
            ' numerically.
            nTmp = Marshal.ReadInt32(pData, nOffset)
            MoveMemory(fValue, nTmp, Len(fValue))
            oDataList.Add(nId, fValue)
            nOffset += 4
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Used for both the Double and the Date sections. Each entry is an id byte followed by eight
    ''' bytes of a Double's bit pattern.
    ''' </summary>
    Private Function ReadDataDouble(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nTmp As Int64
        Dim dValue As Double
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_DOUBLE)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            ' The eight bytes are read as an Int64 and their bits moved into a Double, reversing
            ' WriteDataDouble.
            nTmp = Marshal.ReadInt64(pData, nOffset)
            MoveMemory(dValue, nTmp, Len(dValue))
            oDataList.Add(nId, dValue)
            nOffset += 8
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' String entries are decoded from the managed copy rather than the unmanaged block. Each entry
    ''' is an id byte, a 2-byte length with the high byte first, then that many ASCII bytes.
    ''' </summary>
    Private Function ReadDataString(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim sData As String
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1

            ' The length is the high byte times 256 plus the low byte, matching WriteDataString.
            ' For example, bytes 1 and 4 give 260.
            nLen = Convert.ToInt32(Convert.ToUInt16(abyData(nOffset) * 256 + abyData(nOffset + 1)))
            nOffset += 2
            ' Encoding.ASCII maps bytes above 127 to '?', so only 7-bit text comes back unchanged.
            sData = System.Text.Encoding.ASCII.GetString(abyData, nOffset, nLen)
            nOffset += nLen

            oDataList.Add(nId, sData)
        Next nI1
        Return oDataList
    End Function

    Private Function ReadDataBitArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim aby() As Byte
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim nLen1 As Integer
        Dim baData As BitArray
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            nLen1 = CInt(Fix(nLen / 8)) + CInt(IIf(nLen Mod 8 <> 0, 1, 0))
            ReDim aby(nLen1 - 1)
            Array.Copy(abyData, nOffset, aby, 0, nLen1)
            baData = New BitArray(aby)
            baData.Length = nLen
            nOffset += nLen1 * LEN_BYTE
            oDataList.Add(nId, baData)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Each entry is an id byte, a 2-byte element count in native byte order, then the raw bytes.
    ''' These are copied out of the managed buffer into a new array that the list owns.
    ''' </summary>
    Private Function ReadDataByteArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim aby() As Byte
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            ' A count of 0 gives ReDim aby(-1), which is an empty array, followed by an Array.Copy
            ' of zero elements.
            ReDim aby(nLen - 1)
            Array.Copy(abyData, nOffset, aby, 0, nLen)
            nOffset += nLen * LEN_BYTE
            oDataList.Add(nId, aby)
        Next nI1
        Return oDataList
    End Function
    ''' <summary>
    ''' Same as ReadDataByteArray, but with a 4-byte Integer count for byte runs too long for a
    ''' Short.
    ''' </summary>
    Private Function ReadDataByteArrayLong(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim aby() As Byte
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_INT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt32(pData, nOffset)
            nOffset += 4
            ReDim aby(nLen - 1)
            Array.Copy(abyData, nOffset, aby, 0, nLen)
            nOffset += nLen * LEN_BYTE
            oDataList.Add(nId, aby)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Each entry is an id byte, a 2-byte element count, then count × 2 bytes. The whole payload is
    ''' range-checked before Marshal.Copy reads it from the unmanaged block.
    ''' </summary>
    Private Function ReadDataShortArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim anData() As Short
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            CheckRange(nOffset, nLen * LEN_SHORT)
            ReDim anData(nLen - 1)
            ' Adding nOffset to pData.ToInt64 gives the payload address. Marshal.Copy then turns
            ' the raw bytes into Short elements.
            Marshal.Copy(New IntPtr(pData.ToInt64 + nOffset), anData, 0, nLen)
            nOffset += nLen * LEN_SHORT
            oDataList.Add(nId, anData)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Same layout as the Short array reader, but each element takes 4 bytes and is copied into an
    ''' Integer array.
    ''' </summary>
    Private Function ReadDataIntArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim anData() As Integer
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            CheckRange(nOffset, nLen * LEN_INT)
            ReDim anData(nLen - 1)
            Marshal.Copy(New IntPtr(pData.ToInt64 + nOffset), anData, 0, nLen)
            nOffset += nLen * LEN_INT
            oDataList.Add(nId, anData)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Same layout with 4-byte Single elements, copied as raw bit patterns.
    ''' </summary>
    Private Function ReadDataSingleArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim afData() As Single
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            CheckRange(nOffset, nLen * LEN_SINGLE)
            ReDim afData(nLen - 1)
            Marshal.Copy(New IntPtr(pData.ToInt64 + nOffset), afData, 0, nLen)
            nOffset += nLen * LEN_SINGLE
            oDataList.Add(nId, afData)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Same layout with 8-byte Double elements. It serves both the Double array and the Date array
    ''' sections.
    ''' </summary>
    Private Function ReadDataDoubleArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim adData() As Double
        Dim nI1 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            CheckRange(nOffset, nLen * LEN_DOUBLE)
            ReDim adData(nLen - 1)
            Marshal.Copy(New IntPtr(pData.ToInt64 + nOffset), adData, 0, nLen)
            nOffset += nLen * LEN_DOUBLE
            oDataList.Add(nId, adData)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Each entry is an id byte and a 2-byte element count. Then each element follows as a one-byte
    ''' length and that many ASCII bytes, matching WriteDataStringArray, so each string is at most
    ''' 255 bytes.
    ''' </summary>
    Private Function ReadDataStringArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim asData() As String
        Dim nI1 As Integer
        Dim nI2 As Integer
        Dim nCount As Short
        Dim nId As Byte
        Dim nLen As Integer
        Dim nLen1 As Integer
        Dim oDataList As SortedList

        CheckRange(nOffset, LEN_BYTE)
        nCount = Marshal.ReadByte(pData, nOffset)
        nOffset += 1
        If nCount = 0 Then
            Return Nothing 'no data
        End If
        oDataList = New SortedList(nCount)
        For nI1 = 0 To nCount - 1
            CheckRange(nOffset, LEN_BYTE + LEN_SHORT)
            nId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            ReDim asData(nLen - 1)
            For nI2 = 0 To nLen - 1
                ' The element's length byte is read directly from the managed copy.
                nLen1 = abyData(nOffset)
                nOffset += 1
                asData(nI2) = System.Text.Encoding.ASCII.GetString(abyData, nOffset, nLen1)
                nOffset += nLen1
            Next nI2
            oDataList.Add(nId, asData)
        Next nI1
        Return oDataList
    End Function

    ''' <summary>
    ''' Every writer emits a count byte and then, for each key in ascending order, the id byte
    ''' followed by the value. The count is cast to Byte, so a section holds at most 255 entries.
    ''' </summary>
    Private Sub WriteDataByte(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTmp As Byte

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        Marshal.WriteByte(pData, nOffset, nCount)
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTmp = CType(oData.GetKey(nI1), Byte)  'ldTag
            Marshal.WriteByte(pData, nOffset, nTmp)
            nOffset += 1

            nTmp = CType(oData.GetByIndex(nI1), Byte)  'ldValue
            Marshal.WriteByte(pData, nOffset, nTmp)
            nOffset += 1
        Next nI1
    End Sub

    ''' <summary>
    ''' The Short value follows its id byte in native byte order, as ReadDataShort expects.
    ''' </summary>
    Private Sub WriteDataShort(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTmp As Byte
        Dim nValue As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        Marshal.WriteByte(pData, nOffset, nCount)
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTmp = CType(oData.GetKey(nI1), Byte)  'ldTag
            Marshal.WriteByte(pData, nOffset, nTmp)
            nOffset += 1

            nValue = CType(oData.GetByIndex(nI1), Short)  'ldValue
            Marshal.WriteInt16(pData, nOffset, nValue)
            nOffset += 2
        Next nI1
    End Sub

    ''' <summary>
    ''' The Integer value follows its id byte as four bytes in native order.
    ''' </summary>
    Private Sub WriteDataInt(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTmp As Byte
        Dim nValue As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        Marshal.WriteByte(pData, nOffset, nCount)
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTmp = CType(oData.GetKey(nI1), Byte)  'ldTag
            Marshal.WriteByte(pData, nOffset, nTmp)
            nOffset += 1

            nValue = CType(oData.GetByIndex(nI1), Integer)  'ldValue
            Marshal.WriteInt32(pData, nOffset, nValue)
            nOffset += 4
        Next nI1
    End Sub

    ''' <summary>
    ''' Each entry is an id byte followed by the Single's 4-byte bit pattern.
    ''' </summary>
    Private Sub WriteDataSingle(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTmp As Byte
        Dim fValue As Single
        Dim nValue As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        Marshal.WriteByte(pData, nOffset, nCount)
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTmp = CType(oData.GetKey(nI1), Byte)  'ldTag
            Marshal.WriteByte(pData, nOffset, nTmp)
            nOffset += 1

            fValue = CType(oData.GetByIndex(nI1), Single)  'ldValue
            ' Copies the Single's bits into an Integer so Marshal.WriteInt32 stores the exact IEEE
            ' 754 pattern. ReadDataSingle reverses this.
            MoveMemory(nValue, fValue, Len(nValue))
            Marshal.WriteInt32(pData, nOffset, nValue)
            nOffset += 4
        Next nI1
    End Sub


    ''' <summary>
    ''' Used for both the Double and the Date sections, since dates are held as OLE doubles.
    ''' </summary>
    Private Sub WriteDataDouble(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTmp As Byte
        Dim dValue As Double
        Dim nValue As Int64

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        Marshal.WriteByte(pData, nOffset, nCount)
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTmp = CType(oData.GetKey(nI1), Byte)  'ldTag
            Marshal.WriteByte(pData, nOffset, nTmp)
            nOffset += 1

            dValue = CType(oData.GetByIndex(nI1), Double)  'ldValue
            MoveMemory(nValue, dValue, Len(nValue))
            Marshal.WriteInt64(pData, nOffset, nValue)
            nOffset += 8
        Next nI1
    End Sub

    ''' <summary>
    ''' Writes straight into the managed result, which is why ToBinary first copies the fixed-size
    ''' sections out of the unmanaged block.
    ''' </summary>
    Private Sub WriteDataString(ByVal oData As SortedList, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTmp As Byte
        Dim sData As String

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTmp = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTmp
            nOffset += 1

            sData = CType(oData.GetByIndex(nI1), String)  'ldValue
            ' The length goes out high byte first: a 300-character string writes 1, then 44.
            abyData(nOffset) = CType(sData.Length \ 256, Byte)
            abyData(nOffset + 1) = CType(sData.Length Mod 256, Byte)
            nOffset += 2
            ' ASCII gives one byte per character, so nOffset moves by the character count,
            ' matching what SetString added. Non-ASCII characters are written as '?'.
            System.Text.Encoding.ASCII.GetBytes(sData, 0, sData.Length, abyData, nOffset)
            nOffset += sData.Length
        Next nI1
    End Sub

    ''' <summary>
    ''' Each entry is an id byte, a 2-byte element count and the raw bytes, written into the managed
    ''' result.
    ''' </summary>
    Private Sub WriteDataByteArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim aby() As Byte
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            aby = CType(oData.GetByIndex(nI1), Byte())  'ldValue
            nLen = CType(aby.Length, Short)
            ' The unmanaged block serves only as scratch here. The Short count is written at its
            ' start and its two bytes copied into the result, so the count lands in native byte
            ' order, unlike WriteDataString's high-byte-first length.
            Marshal.WriteInt16(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_SHORT)
            nOffset += LEN_SHORT
            Array.Copy(aby, 0, abyData, nOffset, nLen)
            nOffset += CType(nLen * LEN_BYTE, Short)
        Next nI1
    End Sub

    ''' <summary>
    ''' Same as WriteDataByteArray, but with a 4-byte Integer count passed through scratch.
    ''' </summary>
    Private Sub WriteDataByteArrayLong(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim aby() As Byte
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            aby = CType(oData.GetByIndex(nI1), Byte())  'ldValue
            nLen = aby.Length
            Marshal.WriteInt32(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_INT)
            nOffset += LEN_INT
            Array.Copy(aby, 0, abyData, nOffset, nLen)
            nOffset += nLen * LEN_BYTE
        Next nI1
    End Sub

    ''' <summary>
    ''' Both the count and the elements go through scratch.
    ''' </summary>
    Private Sub WriteDataShortArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim ans() As Short
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            ans = CType(oData.GetByIndex(nI1), Short())  'ldValue
            nLen = CType(ans.Length, Short)
            Marshal.WriteInt16(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_SHORT)
            nOffset += LEN_SHORT
            ' Marshal.Copy puts the Short array into the block as raw bytes, and ans.Length × 2 of
            ' those bytes are then copied into the result. The block holds mnLength bytes, which
            ' is more than any one array's bytes, so the scratch copy fits.
            Marshal.Copy(ans, 0, pData, ans.Length)
            Marshal.Copy(pData, abyData, nOffset, ans.Length * 2)
            nOffset += ans.Length * LEN_SHORT
        Next nI1
    End Sub

    ''' <summary>
    ''' Same scratch technique as the Short array writer, with 4 bytes per Integer element.
    ''' </summary>
    Private Sub WriteDataIntArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim anData() As Integer
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            anData = CType(oData.GetByIndex(nI1), Integer())  'ldValue
            nLen = CType(anData.Length, Short)
            Marshal.WriteInt16(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_SHORT)
            nOffset += LEN_SHORT
            Marshal.Copy(anData, 0, pData, anData.Length)
            Marshal.Copy(pData, abyData, nOffset, anData.Length * LEN_INT)
            nOffset += anData.Length * LEN_INT
        Next nI1
    End Sub

    ''' <summary>
    ''' Same scratch technique, with each Single written as its 4-byte bit pattern.
    ''' </summary>
    Private Sub WriteDataSingleArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim afData() As Single
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            afData = CType(oData.GetByIndex(nI1), Single())  'ldValue
            nLen = CType(afData.Length, Short)
            Marshal.WriteInt16(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_SHORT)
            nOffset += LEN_SHORT
            Marshal.Copy(afData, 0, pData, afData.Length)
            Marshal.Copy(pData, abyData, nOffset, afData.Length * LEN_SINGLE)
            nOffset += afData.Length * LEN_SINGLE
        Next nI1
    End Sub

    ''' <summary>
    ''' Same scratch technique with 8-byte elements. It serves both the Double array and Date array
    ''' sections.
    ''' </summary>
    Private Sub WriteDataDoubleArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim adData() As Double
        Dim nI1 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            adData = CType(oData.GetByIndex(nI1), Double())  'ldValue
            nLen = CType(adData.Length, Short)
            Marshal.WriteInt16(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_SHORT)
            nOffset += LEN_SHORT
            Marshal.Copy(adData, 0, pData, adData.Length)
            Marshal.Copy(pData, abyData, nOffset, adData.Length * LEN_DOUBLE)
            nOffset += adData.Length * LEN_DOUBLE
        Next nI1
    End Sub

    ''' <summary>
    ''' Writes the element count through scratch like the other array writers. Then each element
    ''' goes directly into the result as a one-byte length and its ASCII bytes.
    ''' </summary>
    Private Sub WriteDataStringArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)
        Dim asData() As String
        Dim nI1 As Integer
        Dim nI2 As Integer
        Dim nCount As Byte
        Dim nTag As Byte
        Dim nLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        nCount = CType(oData.Count, Byte)
        abyData(nOffset) = nCount
        nOffset += 1
        'data
        For nI1 = 0 To oData.Count - 1
            nTag = CType(oData.GetKey(nI1), Byte)  'ldTag
            abyData(nOffset) = nTag
            nOffset += 1

            asData = CType(oData.GetByIndex(nI1), String())  'ldValue
            nLen = CType(asData.Length, Short)
            Marshal.WriteInt16(pData, 0, nLen)
            Marshal.Copy(pData, abyData, nOffset, LEN_SHORT)
            nOffset += LEN_SHORT
            For nI2 = 0 To asData.Length - 1
                ' SetStringArray has already cut elements to 255 characters, so the length fits in
                ' this one byte.
                abyData(nOffset) = CType(asData(nI2).Length, Byte)
                nOffset += 1
                System.Text.Encoding.ASCII.GetBytes(asData(nI2), 0, asData(nI2).Length, abyData, nOffset)
                nOffset += asData(nI2).Length
            Next nI2
        Next nI1
    End Sub
End Class
