' Packs integers and flags into a byte array using chosen bit widths, and reads them back in the
' same order. To encode, call OpenBitEncoder, then any mix of Encode calls, then CloseBitEncoder.
' To decode, call OpenBitDecoder, then Decode calls that match the encoded widths and types, then
' CloseBitDecoder. Both sides share mlBits as a bit accumulator and mnCurBit as the count of bits
' pending in it, and they emit or consume whole bytes most significant first. Once mbHasError is
' set, every later encode, decode or close call returns without doing work until the next Open
' call clears the flag.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CBitEncoder
  Private moStream As IO.MemoryStream
  Private moWrite As IO.BinaryWriter
  Private moRead As IO.BinaryReader
  ''' <summary>
  ''' Number of low bits of mlBits not yet written (encoder) or not yet returned (decoder); each
  ''' successful Encode or Decode leaves it below 8.
  ''' </summary>
  Private mnCurBit As Integer
  Private mlBits As Long
  ''' <summary>
  ''' Set by a failed stream operation or an out-of-range value; only OpenBitEncoder and
  ''' OpenBitDecoder clear it.
  ''' </summary>
  Private mbHasError As Boolean

  Public ReadOnly Property HasError() As Boolean
    Get
      Dim sNativeInfo As String = String.Empty
      Try
        HasError = mbHasError

      Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, _
            ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try
    End Get
  End Property

#Region "Encoder"
  ''' <summary>
  ''' Resets the bit state and the error flag and creates a new stream; nMaxSize is only the initial
  ''' capacity, so longer output still fits. A failure while creating the stream or writer sets the
  ''' error flag.
  ''' </summary>
  Public Sub OpenBitEncoder(ByVal nMaxSize As Integer)
    Dim sNativeInfo As String = String.Empty
    Try
      mlBits = 0
      mnCurBit = 0
      mbHasError = False

      Try
        moStream = New IO.MemoryStream(nMaxSize)
        moWrite = New IO.BinaryWriter(CType(moStream, IO.Stream))
      Catch ex As Exception
        If moWrite IsNot Nothing Then moWrite.Close()
        mbHasError = True
      End Try
      Exit Sub

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Flushes any partial byte padded with zero bits, then returns the whole stream as an array.
  ''' Returns Nothing if an error was already flagged or the flush fails; for example, after 3 + 6
  ''' bits the last byte holds the ninth bit followed by seven zeros.
  ''' </summary>
  Public Function CloseBitEncoder() As Byte()
    Dim sNativeInfo As String = String.Empty
    Try
      Dim aByte() As Byte

      If mbHasError Then
        CloseBitEncoder = Nothing
        Exit Function
      ElseIf WriteRemainingBits(mnCurBit, mlBits, moWrite, mbHasError) Then
        CloseBitEncoder = Nothing
        Exit Function
      End If

      Try
        aByte = moStream.ToArray
      Catch ex As Exception
        mbHasError = True
      Finally
        ' The writer is closed even when ToArray fails, so the encoder has to be reopened before
        ' it can encode again.
        moWrite.Close()
      End Try
      CloseBitEncoder = aByte

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Appends nInt as a field nNumBits wide below the pending bits, then writes out every complete
  ''' byte. Example: Encode(3, 5) then Encode(6, 10) builds 101 001010 = 330 over 9 bits; DumpBytes
  ''' writes 330 &gt;&gt; 1 = 0xA5 and keeps the last bit (0) pending.
  ''' </summary>
  Public Sub Encode(ByVal nNumBits As Integer, ByVal nInt As Integer)
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nHighestVal As Integer

      ' Largest value that fits in nNumBits, e.g. 7 for 3 bits; a larger nInt sets the error flag,
      ' which stops later calls.
      nHighestVal = (1 << nNumBits) - 1

      If mbHasError Then
        Exit Sub
      ElseIf nInt > nHighestVal Then
        mbHasError = True
      End If

      mlBits = mlBits << nNumBits
      mlBits = mlBits + nInt
      mnCurBit = mnCurBit + nNumBits
      DumpBytes(mnCurBit, mlBits, moWrite, mbHasError)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Appends the flag as a field nNumBits wide holding 1 for True and 0 for False, so a Decode of
  ''' the same width reads it back as non-zero or zero.
  ''' </summary>
  Public Sub Encode(ByVal nNumBits As Integer, ByVal bBool As Boolean)
    Dim sNativeInfo As String = String.Empty
    Try
      If mbHasError Then
        Exit Sub
      End If

      mlBits = mlBits << nNumBits
      mlBits = mlBits + CInt(IIf(bBool = True, 1, 0))
      mnCurBit = mnCurBit + nNumBits
      DumpBytes(mnCurBit, mlBits, moWrite, mbHasError)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Pads the pending bits to a byte boundary first, so a raw value starts on a whole byte;
  ''' Decode(Type) discards pending bits to match. Only Boolean, Int32 and Single are accepted. Any
  ''' other type, or Nothing, lands in the inner Catch, which closes the writer and sets the error
  ''' flag.
  ''' </summary>
  Public Sub Encode(ByVal oValue As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      If mbHasError Then
        Exit Sub
      ElseIf WriteRemainingBits(mnCurBit, mlBits, moWrite, mbHasError) Then
        Exit Sub
      End If

      Try
        Select Case Type.GetTypeCode(oValue.GetType)
          Case TypeCode.Boolean
            ' BinaryWriter stores a Boolean as one byte, and an Int32 or Single as four
            ' little-endian bytes.
            moWrite.Write(CBool(oValue))
          Case TypeCode.Int32
            moWrite.Write(CInt(oValue))
          Case TypeCode.Single
            moWrite.Write(CSng(oValue))
          Case Else
            Err.Raise(&H80040202, "BitEncoder", _
                "Data type has not been implemented yet.")
        End Select
      Catch ex As Exception
        moWrite.Close()
        mbHasError = True
      End Try

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub
#End Region

#Region "Decoder"
  ''' <summary>
  ''' Wraps the given array in a stream and clears the bit state; a Nothing array makes the stream
  ''' constructor throw, which sets the error flag.
  ''' </summary>
  Public Sub OpenBitDecoder(ByVal aByte() As Byte)
    Dim sNativeInfo As String = String.Empty
    Try
      mlBits = 0
      mnCurBit = 0
      mbHasError = False

      Try
        moStream = New IO.MemoryStream(aByte)
        moRead = New IO.BinaryReader(CType(moStream, IO.Stream))
      Catch ex As Exception
        If moRead IsNot Nothing Then moRead.Close()
        mbHasError = True
      End Try
      Exit Sub

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' When the error flag is set the reader is left as it is, because the decoder paths that set the
  ''' flag close the reader themselves.
  ''' </summary>
  Public Sub CloseBitDecoder()
    Dim sNativeInfo As String = String.Empty
    Try
      If mbHasError Then
        Exit Sub
      End If
      moRead.Close()

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Reads whole bytes into the low end of mlBits until at least nNumBits are pending, returns the
  ''' top nNumBits and keeps the rest pending. With bytes A5 00 from the Encode example, Decode(3)
  ''' loads 165 and returns 165 &gt;&gt; 5 = 5, leaving 5 in 5 bits. Decode(6) then loads the next
  ''' byte to get 1280 over 13 bits and returns 1280 &gt;&gt; 7 = 10.
  ''' </summary>
  Public Function Decode(ByVal nNumBits As Integer, ByVal oType As Type) As Object
    Dim sNativeInfo As String = String.Empty
    Try
      Dim lTemp As Long
      Dim nExtraBits As Integer

      If mbHasError Then
        Decode = Nothing
        Exit Function
      End If

      While mnCurBit < nNumBits
        mlBits = mlBits << 8
        mnCurBit = mnCurBit + 8
        Try
          ' Reading past the end of the data throws, which closes the reader, sets the flag and
          ' returns Nothing.
          mlBits = mlBits + moRead.ReadByte
        Catch ex As Exception
          moRead.Close()
          mbHasError = True
          Decode = Nothing
          Exit Function
        End Try
      End While

      nExtraBits = mnCurBit - nNumBits
      lTemp = mlBits >> nExtraBits
      mlBits = mlBits And ((1 << nExtraBits) - 1)
      mnCurBit = nExtraBits

      ' A Boolean type yields True for any non-zero field, Int32 yields a narrowed Integer, and
      ' any other type yields the raw Long.
      Select Case Type.GetTypeCode(oType)
        Case TypeCode.Boolean
          Decode = IIf(lTemp = 0, False, True)
        Case TypeCode.Int32
          Decode = CInt(lTemp)
        Case Else
          Decode = lTemp
      End Select

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  ''' <summary>
  ''' Drops any pending bits so the read starts on the byte boundary that Encode(Object) aligned to,
  ''' then reads the value in the layout BinaryWriter used. Unsupported types raise an error that
  ''' closes the reader and sets the flag.
  ''' </summary>
  Public Function Decode(ByVal oType As Type) As Object
    Dim sNativeInfo As String = String.Empty
    Try
      If mbHasError Then
        Decode = Nothing
        Exit Function
      End If

      mnCurBit = 0
      mlBits = 0
      Try
        Select Case Type.GetTypeCode(oType)
          Case TypeCode.Boolean
            Decode = moRead.ReadBoolean
          Case TypeCode.Int32
            Decode = moRead.ReadInt32
          Case TypeCode.Single
            Decode = moRead.ReadSingle
          Case Else
            Err.Raise(&H80040202, "BitEncoder", _
                "Data type has not been implemented.")
            Decode = Nothing
        End Select
      Catch ex As Exception
        moRead.Close()
        mbHasError = True
        Decode = Nothing
      End Try

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function
#End Region

  ''' <summary>
  ''' Writes the whole bytes held in the top of the nCurBit pending bits and keeps the remaining
  ''' nCurBit Mod 8 bits; for example, 19 pending bits write two bytes and leave 3. If a write
  ''' fails, the accumulator is left unchanged and the error flag is set through ByRef.
  ''' </summary>
  Private Shared Sub DumpBytes(ByRef nCurBit As Integer, _
      ByRef lBits As Long, ByRef oWrite As IO.BinaryWriter, _
      ByRef bHasError As Boolean)
    Dim lTemp As Long
    Dim nExtraBits As Integer

    If nCurBit < 8 Then
      Exit Sub
    End If

    nExtraBits = nCurBit Mod 8
    lTemp = lBits >> nExtraBits
    If WriteBytes(nCurBit, lTemp, oWrite, bHasError) Then
      Exit Sub
    End If
    lBits = lBits And ((1 << nExtraBits) - 1)
    nCurBit = nExtraBits
  End Sub

  ''' <summary>
  ''' Writes nCurBit \ 8 bytes from lBits, most significant first. While at least two bytes remain
  ''' it recurses on lBits &gt;&gt; 8, so the higher byte is written before control returns to write
  ''' the low byte. Returns True on error and otherwise returns the default False.
  ''' </summary>
  Private Shared Function WriteBytes(ByVal nCurBit As Integer, _
      ByVal lBits As Long, ByRef oWrite As IO.BinaryWriter, _
      ByRef bHasError As Boolean) As Boolean
    If bHasError Then
      Return True
    End If

    If (nCurBit - 8) >= 8 Then
      If WriteBytes(nCurBit - 8, lBits >> 8, oWrite, bHasError) Then
        Return True
      End If
    End If

    Try
      oWrite.Write(CByte(lBits And &HFF))

    Catch ex As Exception
      oWrite.Close()
      bHasError = True
      Return True
    End Try
  End Function

  ''' <summary>
  ''' Shifts the pending bits up to fill one byte with zeros on the right, writes that byte and
  ''' clears the accumulator; for example, pending 101 becomes 10100000 = 0xA0. Returns True only
  ''' when the write fails, and then the state is left uncleared.
  ''' </summary>
  Private Shared Function WriteRemainingBits(ByRef nCurBit As Integer, _
      ByRef lBits As Long, ByRef oWrite As IO.BinaryWriter, _
      ByRef bHasError As Boolean) As Boolean
    If nCurBit > 0 Then
      lBits = lBits << (8 - nCurBit)
      If WriteBytes(8, lBits, oWrite, bHasError) Then
        Return True
      End If
    End If
    nCurBit = 0
    lBits = 0
  End Function
End Class
