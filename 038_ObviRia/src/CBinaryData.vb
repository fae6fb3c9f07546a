' Packs typed values, each tagged with a one-byte id, into a flat binary packet and unpacks them
' again. Callers fill an instance through the Set methods, which add each value to a per-type
' SortedList and keep a running byte total and a bitmask of the type sections present. ToBinary
' then writes a seven-byte header (total length, packet type, mask) followed by one section per
' present type in a fixed order. FromBinary reads the header, checks the declared length against
' the buffer, and reads the sections back in that same order, each guarded by its mask bit, after
' which the Get methods look values up by id. Both directions must keep the section order and the
' per-section layout (count byte, then id and payload per entry) identical, or every later section
' is misread.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' An instance is either built up by Set calls and serialized with ToBinary, or filled by
''' FromBinary and read through the Get calls; Reset returns it to the empty state so it can be
''' filled again.
''' </summary>
Public Class CBinaryData

    'const
    Private Const MAX_STRING_LEN_ARR As Byte = 255 'if you change this value also change constant in C++ module
    ''' <summary>
    ''' Upper bound for a single string from SetString, the largest value the two-byte length prefix
    ''' written by WriteDataString can hold; longer strings are cut to this many characters.
    ''' </summary>
    Private Const MAX_STRING_LEN As Integer = 65535


    ''' <summary>
    ''' Byte widths of each value on the wire; the Set methods add them to mnLength and the array
    ''' readers and writers use them to size element blocks, so they must match what Marshal reads
    ''' and writes for each type.
    ''' </summary>
    Private Const LEN_BYTE As Short = 1
    Private Const LEN_SHORT As Short = 2
    Private Const LEN_INT As Short = 4
    Private Const LEN_SINGLE As Short = 4
    Private Const LEN_DOUBLE As Short = 8
    ''' <summary>
    ''' Dates travel as OLE Automation dates held in a Double, so they take the same eight bytes as
    ''' a Double.
    ''' </summary>
    Private Const LEN_DATE As Short = 8 'changed from 10 to 8

    ''' <summary>
    ''' On the wire the header order is total length (4 bytes), then packet type (1), then data type
    ''' mask (2); every empty instance starts its mnLength at this value.
    ''' </summary>
    Private Const LEN_HEADER As Short = 7 '1 byte for Type, 2 bytes for data type mask, 4 bytes for length

    ''' <summary>
    ''' Reinterpreting overloads of RtlMoveMemory: each copies the raw bits between a float and an
    ''' integer of the same width, so a Single or Double can be written and read with Marshal's
    ''' integer routines without any numeric conversion.
    ''' </summary>
    Public Declare Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Integer, ByRef src As Single, ByVal nLength As Integer) As Boolean
    Public Declare Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Int64, ByRef src As Double, ByVal nLength As Integer) As Boolean
    Public Declare Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Single, ByRef src As Integer, ByVal nLength As Integer) As Boolean
    Public Declare Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByRef dst As Double, ByRef src As Int64, ByVal nLength As Integer) As Boolean

    ''' <summary>
    ''' Raw block copy between two unmanaged addresses, used by the array readers to lift an element
    ''' block out of the packet copy.
    ''' </summary>
    Public Declare Function MoveMemory Lib "KERNEL32.DLL" Alias "RtlMoveMemory" (ByVal dst As IntPtr, ByVal src As IntPtr, ByVal nLength As Integer) As Boolean

    ''' <summary>
    ''' One SortedList per value type, keyed by the Byte id given to the Set method; a list stays
    ''' Nothing until its first Set or until FromBinary finds its mask bit, and because keys sort
    ''' ascending, entries are written in id order.
    ''' </summary>
    Dim mDataByte As SortedList
    Dim mDataShort As SortedList
    Dim mDataInt As SortedList
    Dim mDataSingle As SortedList
    Dim mDataDouble As SortedList
    ''' <summary>
    ''' Holds Doubles from Date.ToOADate rather than Date values, so it is written and read by the
    ''' Double routines.
    ''' </summary>
    Dim mDataDate As SortedList
    Dim mDataString As SortedList

    Dim mDataBitArray As SortedList
    Dim mDataByteArray As SortedList
    Dim mDataByteArrayLong As SortedList

    Dim mDataShortArray As SortedList
    Dim mDataIntArray As SortedList
    Dim mDataSingleArray As SortedList
    ''' <summary>
    ''' Holds Double arrays of OADate values, converted in SetDateArray and converted back in
    ''' GetDateArray.
    ''' </summary>
    Dim mDataDateArray As SortedList
    Dim mDataDoubleArray As SortedList
    Dim mDataStringArray As SortedList

    ''' <summary>
    ''' Packet type byte, written after the length in the header; this class stores it but does not
    ''' interpret it.
    ''' </summary>
    Dim mbyType As Byte
    ''' <summary>
    ''' Running size in bytes of the whole serialized packet, header included; every Set adds
    ''' exactly what ToBinary will write for that entry, and ToBinary sizes its buffer from it.
    ''' Example: a fresh instance is 7; one SetInt adds 1 for the section count, 1 for the id and 4
    ''' for the value, giving 13.
    ''' </summary>
    Dim mnLength As Integer
    ''' <summary>
    ''' Bitmask of enuDataType flags, one per section present; FromBinary uses it to decide which
    ''' sections to read, so a bit set without its section, or a section without its bit, shifts
    ''' every later read.
    ''' </summary>
    Dim mnDataTypeMask As Int16

    ''' <summary>
    ''' Each value is one bit of the 16-bit mask in the header; the bits say which sections exist,
    ''' not the order they are written in, which is fixed by ToBinary and FromBinary (ByteArrayLong,
    ''' bit 128, is written after StringArray, for example).
    ''' </summary>
    Private Enum enuDataType As Short
        enuDataTypeInvalid = 0
        enuDataTypeByte = 1 'mask
        enuDataTypeShort = 2 'mask
        enuDataTypeInt = 4 'mask
        enuDataTypeSingle = 8 'mask
        enuDataTypeDouble = 16 'mask
        enuDataTypeDate = 32 'mask
        enuDataTypeString = 64 'mask
        enuDataTypeByteArrayLong = 128 'mask
        enuDataTypeByteArray = 256 'mask
        enuDataTypeShortArray = 512 'mask
        enuDataTypeIntArray = 1024 'mask
        enuDataTypeSingleArray = 2048 'mask
        enuDataTypeDoubleArray = 4096 'mask
        enuDataTypeDateArray = 8192 'mask
        enuDataTypeStringArray = 16384 'mask
        ''' <summary>
        ''' &amp;H8000S is the sign bit of the Int16, so as a Short it equals -32768; the And tests
        ''' still work because they compare bits only.
        ''' </summary>
        enuDataTypeBitArray = &H8000S 'mask
    End Enum

    ''' <summary>
    ''' Packet types of the connection layer (MelvaVik.CConnection): heartbeat, error note and file
    ''' transfer. They sit below 13, where the services' own packet types begin (enuScanData).
    ''' </summary>
    Public Enum enuDataTypes As Byte
        NSError = 1         '1: error code (byte), 2: description
        TimeUpdate = 9      '1: server time (UTC)
        SendFile = 10       '1: file name, 2: length, 3: zipped
        SendFileData = 11   '1: packet number, 2: length, 3: offset, 4: bytes
        EndFileSend = 12    '1: file name, 2: packet count
    End Enum


    ''' <summary>
    ''' Starts the running length at the header size so that Length reports 0 and ToBinary returns
    ''' Nothing until something is set.
    ''' </summary>
    Public Sub New()

        mnLength = LEN_HEADER 'initialize length here

    End Sub

    ''' <summary>
    ''' Fills the instance straight from a received buffer; the byte count FromBinary returns is
    ''' dropped here, and a buffer that fails its checks leaves the lists unset.
    ''' </summary>
    Public Sub New(ByRef abyData() As Byte, ByVal nStartIndex As Integer)

        FromBinary(abyData, nStartIndex)

    End Sub

    Public Property Type() As Byte
        Get
            Type = mbyType
        End Get
        Set(ByVal Value As Byte)
            mbyType = Value
        End Set
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            ' Reports 0 while only the header is counted, and otherwise the full packet size
            ' including the 7 header bytes, which is the length of the array ToBinary returns.
            Length = IIf(mnLength = LEN_HEADER, 0, mnLength)
        End Get
    End Property

    ''' <summary>
    ''' Empties every section and restores the header-only length so the instance can be filled
    ''' again; the packet type is kept.
    ''' </summary>
    Public Sub Reset()

        mnLength = LEN_HEADER
        mnDataTypeMask = 0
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
    ''' Builds the packet in two stages. The header and the fixed-width sections are written through
    ''' Marshal into an unmanaged block of mnLength bytes and then copied into the managed array;
    ''' the string and array sections go straight into the managed array, using the unmanaged block
    ''' only as scratch for length words and element blocks. The result is exactly mnLength bytes,
    ''' so the Set methods' length accounting has to match what the writers emit.
    ''' </summary>
    Public Function ToBinary() As Byte()

        Dim abyData() As Byte
        ReDim abyData(mnLength - 1)
        Dim nBufOffset As Integer = 0
        Dim pData As IntPtr

        ' A packet holding only the header gives Nothing, not a seven-byte array.
        If mnLength = LEN_HEADER Then
            Return Nothing
        End If

        pData = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(mnLength)

        ' Header order on the wire: total length, then type, then mask.
        Marshal.WriteInt32(pData, nBufOffset, mnLength) 'write out total length
        nBufOffset += 4

        Marshal.WriteByte(pData, nBufOffset, mbyType) 'write out type
        nBufOffset += 1

        Marshal.WriteInt16(pData, nBufOffset, mnDataTypeMask) 'write out data mask
        nBufOffset += 2

        ' Section order here must match the read order in FromBinary; each writer skips its
        ' section entirely when its list is Nothing or empty, in step with the mask bit being
        ' absent.
        WriteDataByte(mDataByte, pData, nBufOffset)
        WriteDataShort(mDataShort, pData, nBufOffset)
        WriteDataInt(mDataInt, pData, nBufOffset)
        WriteDataSingle(mDataSingle, pData, nBufOffset)
        WriteDataDouble(mDataDouble, pData, nBufOffset)
        ' Dates reuse the Double writer because mDataDate holds OADate Doubles.
        WriteDataDouble(mDataDate, pData, nBufOffset)

        ' Copies the header and fixed-width sections into the result; after this, pData may be
        ' overwritten from offset 0 by the later writers, which is why they can use it as scratch.
        ' Its size of mnLength bytes is larger than any single element block they place there.
        System.Runtime.InteropServices.Marshal.Copy(pData, abyData, 0, nBufOffset)

        ' From here on nBufOffset indexes the managed array directly, continuing where the
        ' fixed-width sections ended.
        WriteDataString(mDataString, abyData, nBufOffset)

        WriteDataByteArray(mDataByteArray, pData, abyData, nBufOffset)
        WriteDataShortArray(mDataShortArray, pData, abyData, nBufOffset)
        WriteDataIntArray(mDataIntArray, pData, abyData, nBufOffset)
        WriteDataSingleArray(mDataSingleArray, pData, abyData, nBufOffset)
        WriteDataDoubleArray(mDataDoubleArray, pData, abyData, nBufOffset)
        WriteDataDoubleArray(mDataDateArray, pData, abyData, nBufOffset)
        WriteDataStringArray(mDataStringArray, pData, abyData, nBufOffset)
        WriteDataByteArrayLong(mDataByteArrayLong, pData, abyData, nBufOffset)
        WriteDataBitArray(mDataBitArray, pData, abyData, nBufOffset)

        ' Released only after the last array writer, since they all borrow it as scratch.
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pData)

        Return abyData

    End Function

    ''' <summary>
    ''' Serializes into a caller-supplied buffer at nOffset and returns the number of bytes copied;
    ''' an empty instance copies nothing and returns 0. The buffer must already have room for the
    ''' whole packet, and nOffset is not advanced here, so the caller adds the returned count
    ''' itself.
    ''' </summary>
    Public Function ToBinary(ByRef abyData() As Byte, ByRef nOffset As Integer) As Integer
        Dim abyCBindata() As Byte = ToBinary()
        If abyCBindata Is Nothing Then
            Exit Function
        End If

        Array.Copy(abyCBindata, 0, abyData, nOffset, abyCBindata.Length)
        Return abyCBindata.Length
    End Function

    ''' <summary>
    ''' Parses a packet beginning at nStartIndex and returns how many bytes it consumed, or 0 when
    ''' four bytes or fewer follow the start or fewer bytes remain than the declared total length.
    ''' Fixed-width values are read from an unmanaged copy via Marshal, strings and byte blocks from
    ''' the managed copy; both begin at the packet's first byte, so one offset serves both. Example:
    ''' the 13-byte packet from a single SetInt yields length 13, the type, mask 4, then count 1,
    ''' the id and the Integer, and returns 13.
    ''' </summary>
    Public Function FromBinary(ByRef abyDataIn() As Byte, ByVal nStartIndex As Integer) As Integer

        Dim abyData() As Byte
        Dim nBufOffset As Integer = 0
        Dim nLengthCheck As Integer
        Dim pData As IntPtr
        Dim nLength As Integer = abyDataIn.Length - nStartIndex

        ' Len of an Integer is 4, so at least five bytes past the start are needed before the
        ' length field is read.
        If nLength <= Len(nLengthCheck) Then 'insufficient data
            Exit Function
        End If

        ' With a non-zero start the tail is copied so that index 0 of abyData is the packet's
        ' first byte; the readers index abyData with the same offsets they use on pData.
        If nStartIndex = 0 Then
            abyData = abyDataIn
        Else
            ReDim abyData(nLength - 1)
            Array.Copy(abyDataIn, nStartIndex, abyData, 0, nLength)
        End If

        pData = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(nLength)

        System.Runtime.InteropServices.Marshal.Copy(abyData, 0, pData, nLength)

        nLengthCheck = Marshal.ReadInt32(pData, nBufOffset)

        ' The declared total length may not exceed the bytes available; a smaller declared length
        ' is accepted and any trailing bytes are left alone.
        If nLength < nLengthCheck Then
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pData)
            Exit Function
        End If

        ' Only lists whose mask bit is set are assigned below; the others keep whatever they held
        ' before the call.
        mnLength = nLengthCheck

        nBufOffset += 4

        mbyType = Marshal.ReadByte(pData, nBufOffset)
        nBufOffset += 1

        mnDataTypeMask = Marshal.ReadInt16(pData, nBufOffset)
        nBufOffset += 2

        ' Read order must mirror the write order in ToBinary; VB treats a non-zero And result as
        ' True.
        If mnDataTypeMask And enuDataType.enuDataTypeByte Then mDataByte = ReadDataByte(pData, nBufOffset)
        If mnDataTypeMask And enuDataType.enuDataTypeShort Then mDataShort = ReadDataShort(pData, nBufOffset)
        If mnDataTypeMask And enuDataType.enuDataTypeInt Then mDataInt = ReadDataInt(pData, nBufOffset)
        If mnDataTypeMask And enuDataType.enuDataTypeSingle Then mDataSingle = ReadDataSingle(pData, nBufOffset)
        If mnDataTypeMask And enuDataType.enuDataTypeDouble Then mDataDouble = ReadDataDouble(pData, nBufOffset)
        ' Date values come back as OADate Doubles and are converted only when GetDate is called.
        If mnDataTypeMask And enuDataType.enuDataTypeDate Then mDataDate = ReadDataDouble(pData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeString) Then mDataString = ReadDataString(pData, abyData, nBufOffset)

        If (mnDataTypeMask And enuDataType.enuDataTypeByteArray) Then mDataByteArray = ReadDataByteArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeShortArray) Then mDataShortArray = ReadDataShortArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeIntArray) Then mDataIntArray = ReadDataIntArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeSingleArray) Then mDataSingleArray = ReadDataSingleArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeDoubleArray) Then mDataDoubleArray = ReadDataDoubleArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeDateArray) Then mDataDateArray = ReadDataDoubleArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeStringArray) Then mDataStringArray = ReadDataStringArray(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeByteArrayLong) Then mDataByteArrayLong = ReadDataByteArrayLong(pData, abyData, nBufOffset)
        If (mnDataTypeMask And enuDataType.enuDataTypeBitArray) Then mDataBitArray = ReadDataBitArray(pData, abyData, nBufOffset)

        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pData)

        ' The offset after the last section is the number of bytes consumed from nStartIndex,
        ' which can be less than the declared length.
        Return nBufOffset

    End Function

    ''' <summary>
    ''' Each Set method follows one pattern: the first entry of a type creates its list and counts
    ''' the one-byte section count, then each entry adds its id byte and its payload to mnLength and
    ''' sets the type's mask bit. SortedList.Add throws on a repeated id, before the length and mask
    ''' are touched for that entry.
    ''' </summary>
    Public Sub SetByte(ByVal nId As Byte, ByVal byData As Byte)

        If mDataByte Is Nothing Then
            mDataByte = New SortedList(5)
            mnLength += 1 'Number of elements
        End If

        mDataByte.Add(nId, byData)

        ' Len of a Byte is 1, so each byte entry costs 2 bytes.
        mnLength += Len(byData) + 1 'id
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeByte

    End Sub

    Public Sub SetShort(ByVal nId As Byte, ByVal nData As Short)

        If mDataShort Is Nothing Then
            mDataShort = New SortedList(5)
            mnLength += 1 'Number of elements
        End If

        mDataShort.Add(nId, nData)

        ' Len of a Short is 2, so each entry costs 3 bytes with its id.
        mnLength += Len(nData) + 1 'id
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeShort

    End Sub

    Public Sub SetInt(ByVal nId As Byte, ByVal nData As Integer)

        If mDataInt Is Nothing Then
            mDataInt = New SortedList(5)
            mnLength += 1 'Number of elements
        End If

        mDataInt.Add(nId, nData)

        mnLength += LEN_INT + 1 'id
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeInt

    End Sub

    Public Sub SetSingle(ByVal nId As Byte, ByVal fData As Single)

        If mDataSingle Is Nothing Then
            mDataSingle = New SortedList(5)
            mnLength += 1 'Number of elements
        End If

        mDataSingle.Add(nId, fData)

        mnLength += LEN_SINGLE + 1 'id
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeSingle

    End Sub

    Public Sub SetDouble(ByVal nId As Byte, ByVal dData As Double)

        If mDataDouble Is Nothing Then
            mDataDouble = New SortedList(5)
            mnLength += 1 'Number of elements
        End If

        mDataDouble.Add(nId, dData)

        mnLength += LEN_DOUBLE + 1 'id
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeDouble

    End Sub

    Public Sub SetDate(ByVal nId As Byte, ByVal dData As Date)

        If mDataDate Is Nothing Then
            mDataDate = New SortedList(5)
            mnLength += 1 'Number of elements
        End If

        mDataDate.Add(nId, dData.ToOADate)

        mnLength += LEN_DATE + 1 'id
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeDate

    End Sub

    ''' <summary>
    ''' Strings are sent as ASCII, one byte per character, so the character count equals the byte
    ''' count used for the length prefix.
    ''' </summary>
    Public Sub SetString(ByVal nId As Byte, ByVal sData As String)

        If mDataString Is Nothing Then
            mDataString = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        ' Cut to fit the two-byte length prefix.
        If sData.Length > MAX_STRING_LEN Then sData = sData.Substring(0, MAX_STRING_LEN)
        mDataString.Add(nId, sData)

        ' Example: a 10-character string adds 10 + 1 id + 2 length bytes = 13.
        mnLength += sData.Length + 1 + 2 'id plus word length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeString

    End Sub

    ''' <summary>
    ''' The list keeps a reference to the caller's array, so element changes made by the caller
    ''' before ToBinary show up in the packet.
    ''' </summary>
    Public Sub SetByteArray(ByVal nId As Byte, ByRef abyData() As Byte)

        If mDataByteArray Is Nothing Then
            mDataByteArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        mDataByteArray.Add(nId, abyData)

        ' Cost per entry is the bytes, a two-byte element count and the id. Example: 100 bytes add
        ' 103.
        mnLength += (abyData.Length * LEN_BYTE + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeByteArray

    End Sub

    ''' <summary>
    ''' Same as SetByteArray but the element count takes four bytes, so arrays longer than a
    ''' two-byte count allows can be sent. Example: 100 bytes add 105.
    ''' </summary>
    Public Sub SetByteArrayLong(ByVal nId As Byte, ByRef abyData() As Byte)

        If mDataByteArrayLong Is Nothing Then
            mDataByteArrayLong = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        mDataByteArrayLong.Add(nId, abyData)

        mnLength += (abyData.Length * LEN_BYTE + LEN_INT) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeByteArrayLong

    End Sub

    Public Sub SetShortArray(ByVal nId As Byte, ByRef anData() As Short)

        If mDataShortArray Is Nothing Then
            mDataShortArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        mDataShortArray.Add(nId, anData)

        ' Example: 5 Shorts add 5*2 + 2 + 1 = 13.
        mnLength += (anData.Length * LEN_SHORT + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeShortArray

    End Sub

    Public Sub SetIntArray(ByVal nId As Byte, ByRef anData() As Integer)

        If mDataIntArray Is Nothing Then
            mDataIntArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        mDataIntArray.Add(nId, anData)

        mnLength += (anData.Length * LEN_INT + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeIntArray

    End Sub

    Public Sub SetSingleArray(ByVal nId As Byte, ByRef afData() As Single)

        If mDataSingleArray Is Nothing Then
            mDataSingleArray = New SortedList(6)
            mnLength += 1 'Number of elements
        End If

        mDataSingleArray.Add(nId, afData)

        mnLength += (afData.Length * LEN_SINGLE + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeSingleArray

    End Sub

    Public Sub SetDoubleArray(ByVal nId As Byte, ByRef adData() As Double)

        If mDataDoubleArray Is Nothing Then
            mDataDoubleArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        mDataDoubleArray.Add(nId, adData)

        mnLength += (adData.Length * LEN_DOUBLE + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeDoubleArray

    End Sub

    ''' <summary>
    ''' Dates are converted to OADate Doubles up front so the packet carries only Doubles, costing
    ''' eight bytes per element.
    ''' </summary>
    Public Sub SetDateArray(ByVal nId As Byte, ByRef adData() As Date)
        Dim i As Integer
        Dim adOADate(adData.Length - 1) As Double

        If mDataDateArray Is Nothing Then
            mDataDateArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        For i = 0 To adData.Length - 1
            adOADate(i) = adData(i).ToOADate
        Next i
        mDataDateArray.Add(nId, adOADate)

        mnLength += (adData.Length * LEN_DOUBLE + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeDateArray

    End Sub

    ''' <summary>
    ''' Each element costs its characters plus one length byte, and the array adds a two-byte count
    ''' and the id. Elements longer than 255 characters are cut, and the cut string is stored back
    ''' into the caller's array. Example: two strings of 3 and 4 characters add 7 + 2*1 + 2 + 1 =
    ''' 12.
    ''' </summary>
    Public Sub SetStringArray(ByVal nId As Byte, ByRef asData() As String)

        If mDataStringArray Is Nothing Then
            mDataStringArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        Dim nIndex As Integer
        For nIndex = 0 To asData.Length - 1
            If asData(nIndex).Length > MAX_STRING_LEN_ARR Then
                asData(nIndex) = asData(nIndex).Substring(0, MAX_STRING_LEN_ARR)
            End If
            mnLength += asData(nIndex).Length
        Next nIndex

        mDataStringArray.Add(nId, asData)

        mnLength += (asData.Length * LEN_BYTE + 2) + 1 'id plus word for length
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeStringArray

    End Sub

    ''' <summary>
    ''' The Booleans are packed into a BitArray, eight to a byte. Example: 10 flags need (10+7)\8 =
    ''' 2 bytes, plus 2 for the bit count and 1 for the id, 5 in all.
    ''' </summary>
    Public Sub SetBitArray(ByVal nId As Byte, ByRef abData() As Boolean)

        If mDataBitArray Is Nothing Then
            mDataBitArray = New SortedList(1)
            mnLength += 1 'Number of elements
        End If

        mDataBitArray.Add(nId, New BitArray(abData))

        mnLength += (((abData.Length + 7) \ 8) * LEN_BYTE + 2) + 1 'id plus word for the number of bits
        mnDataTypeMask = mnDataTypeMask Or enuDataType.enuDataTypeBitArray

    End Sub

    ''' <summary>
    ''' Getters look the id up in the type's list; a missing id yields the type's default value
    ''' through Option Strict Off conversion of Nothing, while a type with no list at all raises
    ''' NullReferenceException. FindDate and the Contains methods test for presence first.
    ''' </summary>
    Public Function GetByte(ByVal nId As Byte) As Byte

        GetByte = mDataByte.Item(nId)

    End Function

    Public Function GetShort(ByVal nId As Byte) As Short

        GetShort = mDataShort.Item(nId)

    End Function

    Public Function GetInt(ByVal nId As Byte) As Integer

        GetInt = mDataInt.Item(nId)

    End Function

    Public Function GetSingle(ByVal nId As Byte) As Single

        GetSingle = mDataSingle.Item(nId)

    End Function

    Public Function GetDouble(ByVal nId As Byte) As Double

        GetDouble = mDataDouble.Item(nId)

    End Function

    ''' <summary>
    ''' Returns False both when no date was ever set and when this id is absent, so True means
    ''' GetDate will find the id.
    ''' </summary>
    Public Function FindDate(ByVal nId As Byte) As Boolean

        If mDataDate Is Nothing Then
            FindDate = False
        Else
            FindDate = mDataDate.Contains(nId)
        End If

    End Function

    Public Function ContainsStringArray(ByVal nId As Byte) As Boolean

        If mDataStringArray Is Nothing Then
            Return False
        Else
            Return mDataStringArray.Contains(nId)
        End If

    End Function

    Public Function ContainsDoubleArray(ByVal nId As Byte) As Boolean

        If mDataDoubleArray Is Nothing Then
            Return False
        Else
            Return mDataDoubleArray.Contains(nId)
        End If

    End Function

    Public Function ContainsSingleArray(ByVal nId As Byte) As Boolean

        If mDataSingleArray Is Nothing Then
            Return False
        Else
            Return mDataSingleArray.Contains(nId)
        End If

    End Function

    Public Function ContainsInteger(ByVal nId As Byte) As Boolean

        If mDataInt Is Nothing Then
            Return False
        Else
            Return mDataInt.Contains(nId)
        End If

    End Function

    Public Function ContainsSingle(ByVal nId As Byte) As Boolean

        If mDataSingle Is Nothing Then
            Return False
        Else
            Return mDataSingle.Contains(nId)
        End If

    End Function

    ''' <summary>
    ''' Turns the stored OADate Double back into a Date.
    ''' </summary>
    Public Function GetDate(ByVal nId As Byte) As Date

        Dim dOADate As Double
        dOADate = mDataDate.Item(nId)
        GetDate = Date.FromOADate(dOADate)

    End Function

    Public Function GetString(ByVal nId As Byte) As String

        GetString = mDataString.Item(nId)

    End Function

    ''' <summary>
    ''' Copies the bits into a new Boolean array sized to the stored bit count, so padding bits from
    ''' the last byte are not returned.
    ''' </summary>
    Public Function GetBitArray(ByVal nId As Byte) As Boolean()

        Dim bData() As Boolean
        Dim bitData As BitArray
        bitData = CType(mDataBitArray.Item(nId), BitArray)
        ReDim bData(bitData.Length - 1)
        bitData.CopyTo(bData, 0)

        GetBitArray = bData

    End Function

    ''' <summary>
    ''' Returns the stored array itself, not a copy.
    ''' </summary>
    Public Function GetByteArray(ByVal nId As Byte) As Byte()

        GetByteArray = CType(mDataByteArray.Item(nId), Byte())

    End Function

    Public Function GetByteArrayLong(ByVal nId As Byte) As Byte()

        GetByteArrayLong = CType(mDataByteArrayLong.Item(nId), Byte())

    End Function

    Public Function GetShortArray(ByVal nId As Byte) As Short()

        GetShortArray = CType(mDataShortArray.Item(nId), Short())

    End Function

    Public Function GetIntArray(ByVal nId As Byte) As Integer()

        GetIntArray = CType(mDataIntArray.Item(nId), Integer())

    End Function

    Public Function GetSingleArray(ByVal nId As Byte) As Single()

        GetSingleArray = CType(mDataSingleArray.Item(nId), Single())

    End Function

    Public Function GetDoubleArray(ByVal nId As Byte) As Double()

        GetDoubleArray = CType(mDataDoubleArray.Item(nId), Double())

    End Function

    ''' <summary>
    ''' Builds a new Date array on each call from the stored OADate values.
    ''' </summary>
    Public Function GetDateArray(ByVal nId As Byte) As Date()

        Dim i As Integer
        Dim adOADate() As Double = CType(mDataDateArray.Item(nId), Double())
        Dim adData(adOADate.Length - 1) As Date
        For i = 0 To adData.Length - 1
            adData(i) = Date.FromOADate(adOADate(i))
        Next i
        Return adData

    End Function

    Public Function GetStringArray(ByVal nId As Byte) As String()

        GetStringArray = CType(mDataStringArray.Item(nId), String())

    End Function

    ''' <summary>
    ''' Writes a Double's exact bit pattern as eight bytes at nOffset; MoveMemory reinterprets the
    ''' bits, whereas a numeric conversion to Int64 would round the value.
    ''' </summary>
    Public Shared Sub WriteDouble(ByVal dValue As Double, ByVal pData As IntPtr, ByVal nOffset As Integer)

        Dim nLongValue As Int64
        MoveMemory(nLongValue, dValue, Len(nLongValue)) 'copy bits, avoid conversion by byte conversion
        Marshal.WriteInt64(pData, nOffset, nLongValue)

    End Sub

    'helper functions
    Private Shared Sub CheckRange(ByVal abyData() As Byte, ByVal nOffset As Integer, ByVal nCount As Long)

        ' Throws when the nCount bytes starting at nOffset would run past the end of the buffer,
        ' or when either value is negative. The sum is done in Long so a large offset plus count
        ' cannot wrap past Integer.MaxValue and slip under the check; for example 2,000,000,000 +
        ' 500,000,000 stays positive as a Long.
        If nCount < 0 OrElse nOffset < 0 OrElse CLng(nOffset) + nCount > abyData.Length Then
            Throw New ArgumentOutOfRangeException("nCount")
        End If

    End Sub

    ''' <summary>
    ''' Each reader takes the section count byte (0 to 255), returns Nothing for a zero count with
    ''' the offset moved past that byte, and otherwise reads id and value pairs into a new
    ''' SortedList, advancing the shared offset past everything it consumed so the next reader
    ''' starts at its own section.
    ''' </summary>
    Private Function ReadDataByte(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList

        Dim byId, byData As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataByte = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            byData = Marshal.ReadByte(pData, nOffset)
            ReadDataByte.Add(byId, byData)
            nOffset += 1
        Next nItem

    End Function

    Private Function ReadDataShort(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim nData As Short
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataShort = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nData = Marshal.ReadInt16(pData, nOffset)
            ReadDataShort.Add(byId, nData)
            nOffset += 2
        Next nItem

    End Function

    Private Function ReadDataInt(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList
        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim nData As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataInt = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nData = Marshal.ReadInt32(pData, nOffset)
            ReadDataInt.Add(byId, nData)
            nOffset += 4
        Next nItem

    End Function

    Private Function ReadDataSingle(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim nIntValue As Integer
        Dim fData As Single
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataSingle = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            ' The four bytes are read as an Integer and their bits moved into a Single, undoing
            ' the reinterpretation done in WriteDataSingle.
            nIntValue = Marshal.ReadInt32(pData, nOffset)
            MoveMemory(fData, nIntValue, Len(fData))
            ReadDataSingle.Add(byId, fData)
            nOffset += 4
        Next nItem

    End Function

    ''' <summary>
    ''' Serves both the Double and the Date sections.
    ''' </summary>
    Private Function ReadDataDouble(ByVal pData As IntPtr, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim dData As Double
        Dim nLongValue As Int64
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataDouble = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLongValue = Marshal.ReadInt64(pData, nOffset)
            MoveMemory(dData, nLongValue, Len(dData)) 'copy bits, avoid conversion by byte conversion
            ReadDataDouble.Add(byId, dData)
            nOffset += 8
        Next nItem

    End Function

    Private Function ReadDataString(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim nLen As Integer
        Dim sData As String
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataString = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            ' The length prefix is high byte first, as WriteDataString writes it. Example: bytes 1
            ' and 44 give 1*256 + 44 = 300 characters.
            nLen = Convert.ToUInt16(abyData(nOffset) * 256 + abyData(nOffset + 1)) 'next 2 bytes represent length of string
            nOffset += 2
            ' Decoded as ASCII from the managed copy, whose indexes line up with pData.
            sData = System.Text.Encoding.ASCII.GetString(abyData, nOffset, nLen)
            nOffset += nLen 'if ever using a different string format, adjust here
            ReadDataString.Add(byId, sData)
        Next nItem

    End Function

    Private Function ReadDataBitArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim byTemp() As Byte
        Dim nBitArrayLen As Integer
        Dim nByteLen As Integer
        Dim bitData As BitArray
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataBitArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1

            ' The bit count is read in native byte order, matching Marshal.WriteInt16 in
            ' WriteDataBitArray.
            nBitArrayLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2
            ' Rounds the bit count up to whole bytes. Example: 10 bits give 1 + 1 = 2 bytes; 16
            ' bits give exactly 2.
            nByteLen = CInt(Fix(nBitArrayLen / 8)) + CInt(IIf(nBitArrayLen Mod 8 <> 0, 1, 0)) 'divide array length by bits in byte to get byte array length

            ReDim byTemp(nByteLen - 1)
            Array.Copy(abyData, nOffset, byTemp, 0, nByteLen)
            bitData = New BitArray(byTemp)
            ' A BitArray built from bytes holds eight bits per byte, so 2 bytes give 16 bits;
            ' setting Length to 10 drops the six padding bits.
            bitData.Length = nBitArrayLen 'get this operator to resize so that excess bits not counted in length
            nOffset += nByteLen * LEN_BYTE
            ReadDataBitArray.Add(byId, bitData)
        Next nItem
    End Function

    Private Function ReadDataByteArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim byData() As Byte
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataByteArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            ' Element count is a native-order Int16, matching the two bytes written by
            ' WriteDataByteArray; the bytes themselves are copied from the managed buffer.
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2

            ReDim byData(nLen - 1)
            Array.Copy(abyData, nOffset, byData, 0, nLen)
            nOffset += nLen * LEN_BYTE
            ReadDataByteArray.Add(byId, byData)
        Next nItem

    End Function

    Private Function ReadDataByteArrayLong(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim byData() As Byte
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataByteArrayLong = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            ' Four-byte element count, as written by WriteDataByteArrayLong.
            nLen = Marshal.ReadInt32(pData, nOffset)
            nOffset += 4

            ReDim byData(nLen - 1)
            Array.Copy(abyData, nOffset, byData, 0, nLen)
            nOffset += nLen * LEN_BYTE
            ReadDataByteArrayLong.Add(byId, byData)
        Next nItem

    End Function

    ''' <summary>
    ''' The Short, Integer, Single and Double array readers share one pattern: read the id and
    ''' two-byte element count, check that the element block lies inside the buffer, then copy it
    ''' from the unmanaged packet copy into a temporary block and from there into a typed array with
    ''' Marshal.Copy, which takes the bytes in native order just as the writer emitted them.
    ''' </summary>
    Private Function ReadDataShortArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim anData() As Short
        Dim pTempData As System.IntPtr
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataShortArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2

            ' Checked before allocating, so a count that overruns the buffer throws
            ' ArgumentOutOfRangeException instead of reading past the packet copy. Example: 4
            ' Shorts need 8 bytes from nOffset.
            CheckRange(abyData, nOffset, CLng(nLen) * LEN_SHORT)
            ReDim anData(nLen - 1)
            pTempData = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(nLen * LEN_SHORT)
            ' pData + nOffset is IntPtr arithmetic, giving the address of the element block inside
            ' the packet copy.
            MoveMemory(pTempData, pData + nOffset, nLen * LEN_SHORT)
            System.Runtime.InteropServices.Marshal.Copy(pTempData, anData, 0, nLen)

            nOffset += nLen * LEN_SHORT

            ReadDataShortArray.Add(byId, anData)
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pTempData)

        Next nItem

    End Function

    Private Function ReadDataIntArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim anData() As Integer
        Dim pTempData As System.IntPtr
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataIntArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2

            CheckRange(abyData, nOffset, CLng(nLen) * LEN_INT)
            ReDim anData(nLen - 1)
            pTempData = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(nLen * LEN_INT)
            MoveMemory(pTempData, pData + nOffset, nLen * LEN_INT)
            System.Runtime.InteropServices.Marshal.Copy(pTempData, anData, 0, nLen)

            nOffset += nLen * LEN_INT

            ReadDataIntArray.Add(byId, anData)
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pTempData)

        Next nItem

    End Function

    Private Function ReadDataSingleArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim afData() As Single
        Dim pTempData As System.IntPtr
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataSingleArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2

            CheckRange(abyData, nOffset, CLng(nLen) * LEN_SINGLE)
            ReDim afData(nLen - 1)
            pTempData = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(nLen * LEN_SINGLE)

            MoveMemory(pTempData, pData + nOffset, nLen * LEN_SINGLE)
            System.Runtime.InteropServices.Marshal.Copy(pTempData, afData, 0, nLen)

            nOffset += nLen * LEN_SINGLE

            ReadDataSingleArray.Add(byId, afData)

            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pTempData)
        Next nItem

    End Function

    ''' <summary>
    ''' Serves both Double arrays and the OADate arrays of the Date array section.
    ''' </summary>
    Private Function ReadDataDoubleArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList

        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim afData() As Double
        Dim pTempData As System.IntPtr
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataDoubleArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nLen = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2

            CheckRange(abyData, nOffset, CLng(nLen) * LEN_DOUBLE)
            ReDim afData(nLen - 1)
            pTempData = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(nLen * LEN_DOUBLE)
            MoveMemory(pTempData, pData + nOffset, nLen * LEN_DOUBLE)
            System.Runtime.InteropServices.Marshal.Copy(pTempData, afData, 0, nLen)

            nOffset += nLen * LEN_DOUBLE

            ReadDataDoubleArray.Add(byId, afData)
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pTempData)
        Next nItem

    End Function

    ''' <summary>
    ''' Each string array carries a two-byte element count, then each element as a one-byte length
    ''' followed by that many ASCII bytes, so no element can exceed 255 characters.
    ''' </summary>
    Private Function ReadDataStringArray(ByVal pData As IntPtr, ByVal abyData() As Byte, ByRef nOffset As Integer) As SortedList
        Dim byId As Byte
        Dim nItem As Integer
        Dim nItemCount As Short = Marshal.ReadByte(pData, nOffset)
        Dim sData() As String
        Dim nElem As Integer
        Dim nIndex As Integer
        Dim nLen As Integer
        nOffset += 1

        If nItemCount = 0 Then Exit Function

        ReadDataStringArray = New SortedList(nItemCount)
        For nItem = 0 To nItemCount - 1
            byId = Marshal.ReadByte(pData, nOffset)
            nOffset += 1
            nElem = Marshal.ReadInt16(pData, nOffset)
            nOffset += 2

            ReDim sData(nElem - 1)
            For nIndex = 0 To nElem - 1
                ' Length byte read from the managed copy; a zero gives an empty string.
                nLen = abyData(nOffset)
                nOffset += 1
                sData(nIndex) = System.Text.Encoding.ASCII.GetString(abyData, nOffset, nLen)
                nOffset += nLen
            Next nIndex
            ReadDataStringArray.Add(byId, sData)
        Next nItem

    End Function

    ''' <summary>
    ''' Each fixed-width writer emits the count byte, then for each entry in ascending id order the
    ''' id byte and the value, advancing the shared offset; it writes nothing at all for a Nothing
    ''' or empty list. The count has to be 255 or less to pass CByte.
    ''' </summary>
    Private Sub WriteDataByte(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)

        Dim byItemCount, byData As Byte
        Dim i As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        byItemCount = CByte(oData.Count)
        Marshal.WriteByte(pData, nOffset, byItemCount)
        nOffset += 1

        For i = 0 To oData.Count - 1
            byData = CByte(oData.GetKey(i))
            Marshal.WriteByte(pData, nOffset, byData)
            nOffset += 1
            byData = CByte(oData.GetByIndex(i))
            Marshal.WriteByte(pData, nOffset, byData)
            nOffset += 1
        Next i

    End Sub

    Private Sub WriteDataShort(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)

        Dim byData, byItemCount As Byte
        Dim nData As Short
        Dim i As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        byItemCount = CByte(oData.Count)
        Marshal.WriteByte(pData, nOffset, byItemCount)
        nOffset += 1

        For i = 0 To oData.Count - 1
            byData = CByte(oData.GetKey(i))
            Marshal.WriteByte(pData, nOffset, byData)
            nOffset += 1
            nData = CShort(oData.GetByIndex(i))
            Marshal.WriteInt16(pData, nOffset, nData)
            nOffset += 2
        Next i

    End Sub

    Private Sub WriteDataInt(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)

        Dim byData, byItemCount As Byte
        Dim nData As Integer
        Dim i As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        byItemCount = CByte(oData.Count)
        Marshal.WriteByte(pData, nOffset, byItemCount)
        nOffset += 1

        For i = 0 To oData.Count - 1
            byData = CByte(oData.GetKey(i))
            Marshal.WriteByte(pData, nOffset, byData)
            nOffset += 1
            nData = CInt(oData.GetByIndex(i))
            Marshal.WriteInt32(pData, nOffset, nData)
            nOffset += 4
        Next i

    End Sub

    Private Sub WriteDataSingle(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)

        Dim byData, byItemCount As Byte
        Dim fData As Single
        Dim nIntValue As Integer
        Dim i As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        byItemCount = CByte(oData.Count)
        Marshal.WriteByte(pData, nOffset, byItemCount)
        nOffset += 1

        For i = 0 To oData.Count - 1
            byData = CByte(oData.GetKey(i))
            Marshal.WriteByte(pData, nOffset, byData)
            nOffset += 1
            fData = CSng(oData.GetByIndex(i))
            ' Moves the Single's bits into an Integer so WriteInt32 stores the exact four bytes;
            ' CInt would round the value instead.
            MoveMemory(nIntValue, fData, Len(nIntValue)) 'copy bits, avoid conversion by byte conversion
            Marshal.WriteInt32(pData, nOffset, nIntValue)
            nOffset += 4
        Next i

    End Sub

    Private Sub WriteDataDouble(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef nOffset As Integer)

        Dim byData, byItemCount As Byte
        Dim dData As Double
        Dim nLongValue As Int64
        Dim i As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        byItemCount = CByte(oData.Count)
        Marshal.WriteByte(pData, nOffset, byItemCount)
        nOffset += 1

        For i = 0 To oData.Count - 1
            byData = CByte(oData.GetKey(i))
            Marshal.WriteByte(pData, nOffset, byData)
            nOffset += 1
            dData = CDbl(oData.GetByIndex(i))
            MoveMemory(nLongValue, dData, Len(nLongValue)) 'copy bits, avoid conversion by byte conversion
            Marshal.WriteInt64(pData, nOffset, nLongValue)
            nOffset += 8
        Next i

    End Sub

    ''' <summary>
    ''' Writes into the managed buffer; each string's length goes out high byte first, unlike the
    ''' native-order Int16 used for array counts, and ReadDataString reads it the same way. Example:
    ''' 300 characters give bytes 1 and 44.
    ''' </summary>
    Private Sub WriteDataString(ByVal oData As SortedList, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim i As Integer
        Dim nLen As Integer
        Dim sData As String

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            sData = CStr(oData.GetByIndex(i))
            nLen = sData.Length

            abyData(nOffset) = CByte(nLen \ 256)
            abyData(nOffset + 1) = CByte(nLen Mod 256)
            nOffset += 2

            ' ASCII encoding writes one byte per character, so nLen bytes land exactly where the
            ' length prefix says; characters outside ASCII become '?'.
            System.Text.Encoding.ASCII.GetBytes(sData, 0, nLen, abyData, nOffset)
            nOffset += nLen

        Next i

    End Sub

    ''' <summary>
    ''' Array writers put the count byte and each id straight into the managed buffer, but pass
    ''' lengths and element blocks through pData at offset 0 so that Marshal produces their native
    ''' byte layout, which the readers undo with ReadInt16, ReadInt32 and Marshal.Copy.
    ''' </summary>
    Private Sub WriteDataByteArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim byData() As Byte
        Dim i As Integer
        Dim nLen As Integer
        Dim shLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            byData = CType(oData.GetByIndex(i), Byte())
            nLen = byData.Length
            shLen = CShort(nLen)
            ' Scratch use of pData works because ToBinary already copied the header and
            ' fixed-width sections out of it.
            Marshal.WriteInt16(pData, 0, shLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2
            Array.Copy(byData, 0, abyData, nOffset, shLen * LEN_BYTE)
            nOffset += shLen * LEN_BYTE
        Next i

    End Sub

    Private Sub WriteDataByteArrayLong(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim byData() As Byte
        Dim i As Integer
        Dim nLen As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            byData = CType(oData.GetByIndex(i), Byte())
            nLen = byData.Length
            ' Four-byte length, so arrays whose size exceeds a Short fit in this section.
            Marshal.WriteInt32(pData, 0, nLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 4)
            nOffset += 4
            Array.Copy(byData, 0, abyData, nOffset, nLen * LEN_BYTE)
            nOffset += nLen * LEN_BYTE
        Next i

    End Sub

    Private Sub WriteDataShortArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim anData() As Short
        Dim i As Integer
        Dim nLen As Integer
        Dim shLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            anData = CType(oData.GetByIndex(i), Short())
            nLen = anData.Length
            shLen = CShort(nLen)
            Marshal.WriteInt16(pData, 0, shLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2
            ' Copies the Shorts into pData as raw bytes, then those nLen*2 bytes into the result;
            ' pData holds mnLength bytes, more than any one element block.
            Marshal.Copy(anData, 0, pData, anData.Length)
            Marshal.Copy(pData, abyData, nOffset, nLen * LEN_SHORT)
            nOffset += nLen * LEN_SHORT
        Next i

    End Sub

    Private Sub WriteDataIntArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim anData() As Integer
        Dim i As Integer
        Dim nLen As Integer
        Dim shLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            anData = CType(oData.GetByIndex(i), Integer())
            nLen = anData.Length
            shLen = CShort(nLen)
            Marshal.WriteInt16(pData, 0, shLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2
            Marshal.Copy(anData, 0, pData, anData.Length)
            Marshal.Copy(pData, abyData, nOffset, nLen * LEN_INT)
            nOffset += nLen * LEN_INT
        Next i

    End Sub

    Private Sub WriteDataSingleArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer) 'can optimize to combine with DateArray

        Dim afData() As Single
        Dim i As Integer
        Dim nLen As Integer
        Dim shLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            afData = CType(oData.GetByIndex(i), Single())
            nLen = afData.Length
            shLen = CShort(nLen)
            Marshal.WriteInt16(pData, 0, shLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2
            Marshal.Copy(afData, 0, pData, afData.Length)
            Marshal.Copy(pData, abyData, nOffset, nLen * LEN_SINGLE)
            nOffset += nLen * LEN_SINGLE
        Next i

    End Sub

    Private Sub WriteDataDoubleArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer) 'can optimize to combine with DateArray

        Dim adData() As Double
        Dim i As Integer
        Dim nLen As Integer
        Dim shLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            adData = CType(oData.GetByIndex(i), Double())
            nLen = adData.Length
            shLen = CShort(nLen)
            Marshal.WriteInt16(pData, 0, shLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2
            ' Also serves the Date array section, whose lists hold OADate Doubles.
            Marshal.Copy(adData, 0, pData, adData.Length)
            Marshal.Copy(pData, abyData, nOffset, nLen * LEN_DOUBLE)
            nOffset += nLen * LEN_DOUBLE
        Next i

    End Sub

    ''' <summary>
    ''' Element count goes out as a native-order Int16; each element follows as one length byte and
    ''' its ASCII bytes. SetStringArray has already cut elements to 255 characters, so the length
    ''' fits CByte.
    ''' </summary>
    Private Sub WriteDataStringArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim asData() As String
        Dim i, k As Integer
        Dim shLen As Short

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            asData = CType(oData.GetByIndex(i), String())
            shLen = CShort(asData.Length)
            Marshal.WriteInt16(pData, 0, shLen) 'write array length
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2

            For k = 0 To asData.Length - 1
                abyData(nOffset) = CByte(asData(k).Length)
                nOffset += 1
                System.Text.Encoding.ASCII.GetBytes(asData(k), 0, asData(k).Length, abyData, nOffset)
                nOffset += asData(k).Length
            Next k

        Next i

    End Sub

    ''' <summary>
    ''' Writes each BitArray as id, a two-byte bit count and the bits packed into whole bytes.
    ''' Example: 10 bits take (10+7)\8 = 2 bytes, the last six bits being padding that
    ''' ReadDataBitArray trims off by setting Length.
    ''' </summary>
    Private Sub WriteDataBitArray(ByVal oData As SortedList, ByVal pData As IntPtr, ByRef abyData() As Byte, ByRef nOffset As Integer)

        Dim bitData As BitArray
        Dim byData() As Byte
        Dim i As Integer

        If oData Is Nothing Then Exit Sub
        If oData.Count = 0 Then Exit Sub

        abyData(nOffset) = CByte(oData.Count)
        nOffset += 1

        For i = 0 To oData.Count - 1
            abyData(nOffset) = CByte(oData.GetKey(i))
            nOffset += 1
            bitData = CType(oData.GetByIndex(i), BitArray)
            Marshal.WriteInt16(pData, 0, CShort(bitData.Length)) 'write the number of bits
            Marshal.Copy(pData, abyData, nOffset, 2)
            nOffset += 2
            ReDim byData((bitData.Length + 7) \ 8 - 1)
            bitData.CopyTo(byData, 0) 'first bit in the low bit of the first byte, as ReadDataBitArray reads it
            Array.Copy(byData, 0, abyData, nOffset, byData.Length)
            nOffset += byData.Length * LEN_BYTE
        Next i

    End Sub

End Class
