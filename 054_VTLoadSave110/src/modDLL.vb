Imports System.Runtime.CompilerServices

Module modDLL

    Friend Const VOTING_ENG_NAMESPACE As String = "VTVotingEngine110"

    ''' <summary>
    ''' The routines of the program's native Dlls\VTUtil110.dll, in managed code (no Windows DLL
    ''' loads here). ByRef is the address of this byte, so a caller hands over the first element of
    ''' a byte array holding the whole value: a Microsoft Binary Format single (MetaStock and CSI
    ''' files), whose last byte is the exponent (bias 128, 0 for zero) and whose third byte holds
    ''' the sign bit above the mantissa.
    ''' </summary>
    Public Function ConvertMSBin2Float(ByRef nData As Byte) As Single
        Dim nMBF As UInteger = Unsafe.ReadUnaligned(Of UInteger)(nData)
        If (nMBF >> 24) < 3 Then Return 0
        Return BitConverter.ToSingle(BitConverter.GetBytes((((nMBF >> 23) And 1UI) << 31) Or (((nMBF >> 24) - 2UI) << 23) Or (nMBF And &H7FFFFFUI)), 0)
    End Function
    Public Sub ConvertFloat2MSBin(ByVal fX As Single, ByRef abData As Byte)
        Dim nIEEE As UInteger = BitConverter.ToUInt32(BitConverter.GetBytes(fX), 0)
        If (nIEEE And &H7FFFFFFFUI) = 0 Then
            Unsafe.WriteUnaligned(Of UInteger)(abData, 0UI)
        Else
            Unsafe.WriteUnaligned(Of UInteger)(abData, ((((nIEEE >> 23) And &HFFUI) + 2UI) << 24) Or ((nIEEE >> 31) << 23) Or (nIEEE And &H7FFFFFUI))
        End If
    End Sub

    ''' <summary>
    ''' A price blob (CLSDalriza's DataBlock) holds one 32-byte record a bar: the date's ticks, then
    ''' open, high, low, close, volume and open interest as singles. ConvertBlobToArray fills new
    ''' arrays from it and returns the bar count; ConvertArrayToBlob packs the first lNumRec bars.
    ''' </summary>
    Public Function ConvertBlobToArray(ByRef vatBlob As Object, ByRef adDate As Object, ByRef afOpen As Object, ByRef afHigh As Object, ByRef afLow As Object, ByRef afClose As Object, ByRef afVolume As Object, ByRef afOpenInt As Object) As Integer
        Dim abBlob() As Byte = CType(vatBlob, Byte())
        Dim lNumRec As Integer = abBlob.Length \ 32
        Dim adD(lNumRec - 1) As Date, afO(lNumRec - 1) As Single, afH(lNumRec - 1) As Single, afL(lNumRec - 1) As Single
        Dim afC(lNumRec - 1) As Single, afV(lNumRec - 1) As Single, afOI(lNumRec - 1) As Single
        Dim oReader As New System.IO.BinaryReader(New System.IO.MemoryStream(abBlob))
        For n As Integer = 0 To lNumRec - 1
            adD(n) = New Date(oReader.ReadInt64())
            afO(n) = oReader.ReadSingle() : afH(n) = oReader.ReadSingle() : afL(n) = oReader.ReadSingle()
            afC(n) = oReader.ReadSingle() : afV(n) = oReader.ReadSingle() : afOI(n) = oReader.ReadSingle()
        Next n
        adDate = adD : afOpen = afO : afHigh = afH : afLow = afL : afClose = afC : afVolume = afV : afOpenInt = afOI
        Return lNumRec
    End Function
    Public Function ConvertArrayToBlob(ByRef vatBlob As Object, ByVal lNumRec As Integer, ByRef adDate As Object, ByRef afOpen As Object, ByRef afHigh As Object, ByRef afLow As Object, ByRef afClose As Object, ByRef afVolume As Object, ByRef afOpenInt As Object) As Integer
        Dim oStream As New System.IO.MemoryStream()
        Dim oWriter As New System.IO.BinaryWriter(oStream)
        For n As Integer = 0 To lNumRec - 1
            oWriter.Write(CDate(adDate(n)).Ticks)
            For Each afField As Object In New Object() {afOpen, afHigh, afLow, afClose, afVolume, afOpenInt}
                oWriter.Write(CSng(afField(n)))
            Next afField
        Next n
        vatBlob = oStream.ToArray()
        Return Math.Max(lNumRec, 0)
    End Function

End Module
