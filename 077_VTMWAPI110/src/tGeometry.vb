' Holds a symbol's geometry values and converts the five shape fields to and from a 4-byte block
' at a given offset in a byte array. Three Pack and three Unpack overloads work on the instance,
' on a passed tGeometry, or on separate values, and all repeat one bit layout, so a layout change
' must be made in all six to keep them interchangeable. lSymbolId, nPeriodicity and nCompression
' are never packed. Every member runs inside a Try whose FilterNativeException filter gathers
' native details for LogError.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Structure tGeometry
    Dim lSymbolId As Integer
    Dim nPeriodicity As Byte
    Dim nCompression As Byte
    ''' <summary>
    ''' Packing keeps only a sign and the low 8 bits of each magnitude, so heights round-trip only
    ''' within -255..255; a height of 300 packs as 44 and unpacks as 44.
    ''' </summary>
    Dim nHeight As Short
    Dim nTrailHeight As Short

    ''' <summary>
    ''' Packed widths: radius keeps its low 4 bits (0-15) and body color its low 5 bits (0-31); roof
    ''' color is ORed in unmasked, so only 0-31 comes back intact.
    ''' </summary>
    Dim byRadius As Byte
    Dim byBodyColor As Byte
    Dim byRoofColor As Byte

    ReadOnly Property IsEmpty() As Boolean
        Get
            Const PH_SOURCE As String = "tGeometry.IsEmpty"
            Dim sNativeInfo As String = String.Empty

            Try
                ' Tests only the five packed fields; lSymbolId, nPeriodicity and nCompression do
                ' not affect the result.
                IsEmpty = (nHeight = 0) And (nTrailHeight = 0) And (byRadius = 0) And (byBodyColor = 0) And (byRoofColor = 0)

            Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Writes abyData(nStartIndex) through abyData(nStartIndex + 3) from this instance; the array
    ''' must hold those four slots, and if it is too short, the bytes before the missing slot are
    ''' already written when the index error is raised.
    ''' </summary>
    Sub Pack(ByRef abyData() As Byte, nStartIndex As Integer)
        Const PH_SOURCE As String = "tGeometry.Pack"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nHeightReal As Short, nTrailHeightReal As Short
            Dim byHeightSign As Byte, byTrailHeightSign As Byte

            ' Break heights into values and sign
            If nHeight < 0 Then
                ' The bytes store a magnitude plus a separate sign bit (0x80) rather than two's
                ' complement, so the sign is split off here and its bit is placed apart from the
                ' magnitude bits.
                nHeightReal = -nHeight
                byHeightSign = &H80
            Else
                nHeightReal = nHeight
            End If

            If nTrailHeight < 0 Then
                nTrailHeightReal = -nTrailHeight
                byTrailHeightSign = &H80
            Else
                nTrailHeightReal = nTrailHeight
            End If

            ' Change to dimension of height and trailH to 255 max
            abyData(nStartIndex) = nHeightReal And &HFF
            ' Byte 1: bit 7 is the height's sign and bits 0-6 are the trail magnitude's low seven
            ' bits; And binds tighter than Or, so each term is masked before the merge.
            abyData(nStartIndex + 1) = byHeightSign Or nTrailHeightReal And 127
            ' Byte 2: bit 7 is the trail sign, bit 6 is trail magnitude bit 7 (128 \ 2 = 64), bits
            ' 2-5 hold radius, and bits 0-1 hold body color's low two bits.
            abyData(nStartIndex + 2) = byTrailHeightSign Or ((nTrailHeightReal And 128) \ 2) Or (byRadius And 15) << 2 Or byBodyColor And 3
            ' Byte 3: body color bits 2-4 (mask 28) move to bits 5-7 and roof color fills bits
            ' 0-4. For example, height -5, trail 200, radius 9, body 22 and roof 7 pack as 5, 200,
            ' 102, 167.
            abyData(nStartIndex + 3) = ((byBodyColor And 28) << 3) Or byRoofColor

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reverses Pack into this instance. All four bytes are read before any field is set, so an
    ''' array too short for the block leaves the fields unchanged when the index error is raised.
    ''' The bytes 5, 200, 102, 167 give height -5, trail 200, radius 9, body 22 and roof 7.
    ''' </summary>
    Sub Unpack(ByRef abyData() As Byte, nStartIndex As Integer)
        Const PH_SOURCE As String = "tGeometry.Unpack"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim byHeight As Byte, byTrailHeight As Byte, by9thBitOfTrailHeight As Byte
            Dim byBodyColorData As Byte

            byHeight = abyData(nStartIndex)
            byTrailHeight = abyData(nStartIndex + 1)
            by9thBitOfTrailHeight = abyData(nStartIndex + 2)
            byBodyColorData = abyData(nStartIndex + 3)

            nHeight = byHeight
            ' The height's sign comes from bit 7 of byte 1, not from byte 0, which holds only the
            ' magnitude.
            If (byTrailHeight And &H80) <> 0 Then nHeight = -nHeight

            ' Bit 6 of byte 2 moves back to bit 7 and joins byte 1's low seven bits: (102 And 64)
            ' << 1 = 128, Or 72, gives 200.
            nTrailHeight = ((by9thBitOfTrailHeight And 64) << 1) Or (byTrailHeight And 127)
            If (by9thBitOfTrailHeight And &H80) <> 0 Then nTrailHeight = -nTrailHeight

            ' Bits 2-5 of byte 2: (102 And 60) \ 4 = 9.
            byRadius = (by9thBitOfTrailHeight And 60) \ 4
            ' Byte 3's bits 5-7 drop to bits 2-4 and join byte 2's bits 0-1: (167 And 224) \ 8 =
            ' 20, Or 2, gives 22.
            byBodyColor = ((byBodyColorData And 224) \ 8) Or (by9thBitOfTrailHeight And 3)
            byRoofColor = byBodyColorData And 31

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same layout as the instance Pack, but it reads the passed structure; tyGeometry is only read
    ''' here.
    ''' </summary>
    Public Shared Sub Pack(ByRef tyGeometry As tGeometry, ByRef abyData() As Byte, nStartIndex As Integer)
        Const PH_SOURCE As String = "tGeometry.Pack.Static"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nHeightReal As Short, nTrailHeightReal As Short
            Dim byHeightSign As Byte, byTrailHeightSign As Byte

            ' Break heights into values and sign
            If tyGeometry.nHeight < 0 Then
                nHeightReal = -tyGeometry.nHeight
                byHeightSign = &H80
            Else
                nHeightReal = tyGeometry.nHeight
            End If

            If tyGeometry.nTrailHeight < 0 Then
                nTrailHeightReal = -tyGeometry.nTrailHeight
                byTrailHeightSign = &H80
            Else
                nTrailHeightReal = tyGeometry.nTrailHeight
            End If

            ' Change to dimension of height and trailH to 255 max now with top bit a sign
            abyData(nStartIndex) = nHeightReal And &HFF
            abyData(nStartIndex + 1) = byHeightSign Or nTrailHeightReal And 127
            abyData(nStartIndex + 2) = byTrailHeightSign Or ((nTrailHeightReal And 128) \ 2) Or (tyGeometry.byRadius And 15) << 2 Or tyGeometry.byBodyColor And 3
            abyData(nStartIndex + 3) = ((tyGeometry.byBodyColor And 28) << 3) Or tyGeometry.byRoofColor

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills only the five packed fields of tyGeometry, so its lSymbolId, nPeriodicity and
    ''' nCompression keep whatever the caller set.
    ''' </summary>
    Public Shared Sub Unpack(ByRef abyData() As Byte, nStartIndex As Integer, ByRef tyGeometry As tGeometry)
        Const PH_SOURCE As String = "tGeometry.Unpack.Static"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim byHeight As Byte, byTrailHeight As Byte, by9thBitOfTrailHeight As Byte
            Dim byBodyColorData As Byte

            byHeight = abyData(nStartIndex)
            byTrailHeight = abyData(nStartIndex + 1)
            by9thBitOfTrailHeight = abyData(nStartIndex + 2)
            byBodyColorData = abyData(nStartIndex + 3)

            tyGeometry.nHeight = byHeight
            If (byTrailHeight And &H80) <> 0 Then tyGeometry.nHeight = -tyGeometry.nHeight

            tyGeometry.nTrailHeight = ((by9thBitOfTrailHeight And 64) << 1) Or (byTrailHeight And 127)
            If (by9thBitOfTrailHeight And &H80) <> 0 Then tyGeometry.nTrailHeight = -tyGeometry.nTrailHeight

            tyGeometry.byRadius = (by9thBitOfTrailHeight And 60) \ 4
            tyGeometry.byBodyColor = ((byBodyColorData And 224) \ 8) Or (by9thBitOfTrailHeight And 3)
            tyGeometry.byRoofColor = byBodyColorData And 31

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Packs loose values without a tGeometry, under the same ranges: heights within -255..255,
    ''' radius 0-15, colors 0-31.
    ''' </summary>
    Public Shared Sub Pack(nHeight As Short, nTrailHeight As Short, byRadius As Byte, byBodyColor As Byte, byRoofColor As Byte, ByRef abyData() As Byte, nStartIndex As Integer)
        Const PH_SOURCE As String = "tGeometry.Pack.Static"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim nHeightReal As Short, nTrailHeightReal As Short
            Dim byHeightSign As Byte, byTrailHeightSign As Byte

            ' Break heights into values and sign
            If nHeight < 0 Then
                nHeightReal = -nHeight
                byHeightSign = &H80
            Else
                nHeightReal = nHeight
            End If

            If nTrailHeight < 0 Then
                nTrailHeightReal = -nTrailHeight
                byTrailHeightSign = &H80
            Else
                nTrailHeightReal = nTrailHeight
            End If

            ' Change to dimension of height and trailH to 255 max
            abyData(nStartIndex) = nHeightReal And &HFF
            abyData(nStartIndex + 1) = byHeightSign Or nTrailHeightReal And 127
            abyData(nStartIndex + 2) = byTrailHeightSign Or ((nTrailHeightReal And 128) \ 2) Or (byRadius And 15) << 2 Or byBodyColor And 3
            abyData(nStartIndex + 3) = ((byBodyColor And 28) << 3) Or byRoofColor

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the five unpacked values through its ByRef parameters; because every read happens
    ''' before the first assignment, they stay as passed in if reading the array fails.
    ''' </summary>
    Public Shared Sub Unpack(ByRef abyData() As Byte, nStartIndex As Integer, ByRef nHeight As Short, ByRef nTrailHeight As Short, ByRef byRadius As Byte, ByRef byBodyColor As Byte, ByRef byRoofColor As Byte)
        Const PH_SOURCE As String = "tGeometry.Unpack.Static"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim byHeight As Byte, byTrailHeight As Byte, by9thBitOfTrailHeight As Byte
            Dim byBodyColorData As Byte

            byHeight = abyData(nStartIndex)
            byTrailHeight = abyData(nStartIndex + 1)
            by9thBitOfTrailHeight = abyData(nStartIndex + 2)
            byBodyColorData = abyData(nStartIndex + 3)

            nHeight = byHeight
            If (byTrailHeight And &H80) <> 0 Then nHeight = -nHeight

            nTrailHeight = ((by9thBitOfTrailHeight And 64) << 1) Or (byTrailHeight And 127)
            If (by9thBitOfTrailHeight And &H80) <> 0 Then nTrailHeight = -nTrailHeight

            byRadius = (by9thBitOfTrailHeight And 60) \ 4
            byBodyColor = ((byBodyColorData And 224) \ 8) Or (by9thBitOfTrailHeight And 3)
            byRoofColor = byBodyColorData And 31

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Structure
