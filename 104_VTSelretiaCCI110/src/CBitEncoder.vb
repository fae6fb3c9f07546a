' Packs values of any bit width into a byte array and unpacks them in the same order.
' OpenBitEncoder starts a buffer, and the bit-width Encode overloads collect bits in a Long and
' write each complete byte most significant first. The Object overload pads to a byte boundary and
' writes a whole Boolean, Single or Integer through BinaryWriter, and CloseBitEncoder pads the
' tail and returns the bytes. OpenBitDecoder and the Decode overloads mirror these steps, so reads
' must repeat the write sequence of widths and types. A failure sets a flag that makes later calls
' return early until the next Open call.
Option Strict On
Option Explicit On

Imports System.IO
Imports ZenveLor.modOTError

Public Class CBitEncoder
   Private moStream As MemoryStream
   Private moWrite As BinaryWriter
   Private moRead As BinaryReader
   ''' <summary>
   ''' Count of bits in mlBits not yet written (encoding) or consumed (decoding); between calls it
   ''' stays below 8.
   ''' </summary>
   Private mnCurBit As Integer
   ''' <summary>
   ''' Bit accumulator; new bits enter at the low end, so the oldest pending bit is at position
   ''' mnCurBit - 1.
   ''' </summary>
   Private mlBits As Long
   ''' <summary>
   ''' Set by any write, read, range or type failure and cleared only by OpenBitEncoder or
   ''' OpenBitDecoder.
   ''' </summary>
   Private mbHasError As Boolean

   Public ReadOnly Property HasError() As Boolean
      Get
         Dim sNativeError As String = String.Empty
         Try
            Return mbHasError
         Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
            ' Reached only when FilterNativeException returns True for the exception, appending
            ' the text it put in sNativeError; other exceptions propagate. Every public member
            ' uses this same outer handler.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' nMaxSize is only the initial capacity; MemoryStream grows past it.
   ''' </summary>
   Public Sub OpenBitEncoder(ByVal nMaxSize As Integer)
      Dim sNativeError As String = String.Empty
      Try
         mlBits = 0
         mnCurBit = 0
         mbHasError = False
         Try
            moStream = New MemoryStream(nMaxSize)
            moWrite = New BinaryWriter(moStream)
         Catch eError As Exception
            If moWrite IsNot Nothing Then
               moWrite.Close()
            End If
            mbHasError = True
         End Try
      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Returns Nothing if any earlier step failed, so callers should check the result or HasError.
   ''' </summary>
   Public Function CloseBitEncoder() As Byte()
      Dim sNativeError As String = String.Empty
      Try
         Dim aByte() As Byte = Nothing
         If mbHasError = True Then
            Return Nothing
         End If
         ' Pads the pending bits into a final byte, otherwise up to 7 trailing bits would be lost.
         If WriteRemainingBits(mnCurBit, mlBits, moWrite, mbHasError) = True Then
            Return Nothing
         End If

         Try
            aByte = moStream.ToArray
         Catch eError As Exception
            mbHasError = True
         Finally
            ' The writer is closed whether or not ToArray succeeded, so the encoder must be
            ' reopened before further use.
            moWrite.Close()
         End Try

         Return aByte

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Function

   Public Sub Encode(ByVal nNumBits As Integer, ByVal nInt As Integer)
      Dim sNativeError As String = String.Empty
      Try
         ' The value is an Integer, so nNumBits must be 1 to 31.
         ' For example, 5 bits gives a maximum of 31.
         Dim lMaxValue As Long = ((1L << nNumBits) - 1)
         If mbHasError = True Then
            Return
         End If
         ' An oversized value only raises the flag; it is still added below, and later calls then
         ' return early.
         If nInt > lMaxValue Then
            mbHasError = True
         End If
         ' Example: pending 101 (3 bits) then Encode(5, 7) gives 10100111, 8 bits, which DumpBytes
         ' writes as one byte, leaving mnCurBit 0.
         mlBits <<= nNumBits
         mlBits += nInt
         mnCurBit += nNumBits
         ' Writing complete bytes at once keeps at most 7 bits pending, so with 31 new bits the
         ' Long peaks at 38 bits.
         DumpBytes(mnCurBit, mlBits, moWrite, mbHasError)
      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Puts 1 or 0 in the lowest bit of an nNumBits-wide field with the higher bits zero; Decode
   ''' with the same width maps any nonzero value to True.
   ''' </summary>
   Public Sub Encode(ByVal nNumBits As Integer, ByVal bBool As Boolean)
      Dim sNativeError As String = String.Empty
      Try
         If mbHasError = True Then
            Return
         End If
         mlBits <<= nNumBits
         mlBits += CType(IIf(bBool = True, 1, 0), Integer)
         mnCurBit += nNumBits
         DumpBytes(mnCurBit, mlBits, moWrite, mbHasError)
      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Sub

   Public Sub Encode(ByVal oValue As Object)
      Dim sNativeError As String = String.Empty
      Try
         If mbHasError = True Then
            Return
         End If
         ' Pads the partial byte with zero bits so the value starts on a byte boundary;
         ' Decode(Type) drops the same padding when reading.
         If WriteRemainingBits(mnCurBit, mlBits, moWrite, mbHasError) = True Then
            Return
         End If
         Try
            Select Case Type.GetTypeCode(oValue.GetType)
               Case TypeCode.Boolean
                  moWrite.Write(CType(oValue, Boolean))
               Case TypeCode.Single
                  moWrite.Write(CType(oValue, Single))
               Case TypeCode.Int32
                  moWrite.Write(CType(oValue, Integer))
               Case Else
                  ' Raised inside the inner Try, so an unsupported type closes the writer and sets
                  ' the flag instead of reaching the caller.
                  Err.Raise(&H80040202, "BitEncoder", "Data type has not been implemented yet.")
            End Select
         Catch eError As Exception
            moWrite.Close()
            mbHasError = True
         End Try

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Sub

   ''' <summary>
   ''' aByte should be the array returned by CloseBitEncoder.
   ''' </summary>
   Public Sub OpenBitDecoder(ByVal aByte() As Byte)
      Dim sNativeError As String = String.Empty
      Try
         mlBits = 0
         mnCurBit = 0
         mbHasError = False
         ' Cleared first so the Catch below cannot close a reader left from an earlier session.
         moRead = Nothing
         Try
            moStream = New MemoryStream(aByte)
            moRead = New BinaryReader(moStream)
         Catch eError As Exception
            If moRead IsNot Nothing Then
               moRead.Close()
            End If
            mbHasError = True
         End Try
      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Sub

   Public Sub CloseBitDecoder()
      Dim sNativeError As String = String.Empty
      Try
         If mbHasError = True Then
            Return
         End If
         moRead.Close()
      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Sub

   ''' <summary>
   ''' Returns the next nNumBits bits as a Boolean, an Integer, or a Long for any other type.
   ''' </summary>
   Public Function Decode(ByVal nNumBits As Integer, ByVal oType As Type) As Object
      Dim sNativeError As String = String.Empty
      Try
         Dim lTmp As Long
         Dim nShift As Integer

         If mbHasError = True Then
            Return Nothing
         End If

         ' Pulls whole bytes into the low end until enough bits are pending; fewer than 8 were
         ' left over, so nShift ends between 0 and 7.
         While mnCurBit < nNumBits
            mlBits <<= 8
            mnCurBit += 8
            Try
               mlBits += moRead.ReadByte
            Catch eError As Exception
               moRead.Close()
               mbHasError = True
               ' Running out of data closes the reader, so a truncated array yields Nothing from
               ' here on.
               Return Nothing
            End Try
         End While

         ' Example: nothing pending, a 5-bit read of byte 10100111 gives mnCurBit 8 and nShift 3,
         ' returns 10100 and keeps 111 with mnCurBit 3.
         nShift = mnCurBit - nNumBits
         lTmp = mlBits >> nShift
         mlBits = mlBits And ((1 << nShift) - 1)
         mnCurBit = nShift
         Select Case Type.GetTypeCode(oType)
            Case TypeCode.Boolean
               Return IIf(lTmp = 0, False, True)
            Case TypeCode.Int32
               Return CType(lTmp, Integer)
            Case Else
               Return lTmp
         End Select

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Function

   ''' <summary>
   ''' The pending bits are dropped because they are the zero padding the encoder added before a
   ''' whole value.
   ''' </summary>
   Public Function Decode(ByVal oType As Type) As Object
      Dim sNativeError As String = String.Empty
      Try
         If mbHasError = True Then
            Return Nothing
         End If
         mnCurBit = 0
         mlBits = 0
         Try
            Select Case Type.GetTypeCode(oType)
               Case TypeCode.Boolean
                  Return moRead.ReadBoolean
               Case TypeCode.Single
                  Return moRead.ReadSingle
               Case TypeCode.Int32
                  Return moRead.ReadInt32()
               Case Else
                  ' Caught by the inner Catch like a read failure: the reader is closed, the flag
                  ' set and Nothing returned.
                  Err.Raise(&H80040202, "BitEncoder", "Data type has not been implemented.")
                  Return Nothing
            End Select

         Catch eError As Exception
            moRead.Close()
            mbHasError = True
            Return Nothing
         End Try

      Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError) = True
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
      End Try
   End Function

   ''' <summary>
   ''' Example: 13 pending bits give nDiff 5; the upper 8 bits go out as one byte and the low 5
   ''' remain with nCurBit 5.
   ''' </summary>
   Private Shared Sub DumpBytes(ByRef nCurBit As Integer, ByRef lBits As Long, ByRef oWrite As BinaryWriter, ByRef bHasError As Boolean)
      If nCurBit >= 8 Then
         Dim nDiff As Integer = nCurBit Mod 8
         If WriteBytes(nCurBit, lBits >> nDiff, oWrite, bHasError) = True Then
            Return
         End If
         lBits = lBits And ((1 << nDiff) - 1)
         nCurBit = nDiff
      End If
   End Sub

   ''' <summary>
   ''' Recurses on the higher byte first, so runs are written most significant byte first: with
   ''' nCurBit 17 it writes bits 15-8, then bits 7-0. Returns True on failure.
   ''' </summary>
   Private Shared Function WriteBytes(ByVal nCurBit As Integer, ByVal lBits As Long, ByRef oWrite As BinaryWriter, ByRef bHasError As Boolean) As Boolean
      If bHasError = True Then
         Return True
      End If
      If (nCurBit - 8) >= 8 Then
         If WriteBytes(nCurBit - 8, lBits >> 8, oWrite, bHasError) = True Then
            Return True
         End If
      End If

      Try
         oWrite.Write(CType(lBits And &HFF, Byte))
      Catch eError As Exception
         oWrite.Close()
         bHasError = True
         Return True
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Shifts the partial byte to the top and fills the rest with zeros, e.g. 101 becomes 10100000,
   ''' and writes it. On failure it returns True, leaving the state as it was; otherwise it clears
   ''' the accumulator and returns the default False.
   ''' </summary>
   Private Shared Function WriteRemainingBits(ByRef nCurBit As Integer, ByRef lBits As Long, ByRef oWrite As BinaryWriter, ByRef bHasError As Boolean) As Boolean
      If nCurBit > 0 Then
         lBits <<= 8 - nCurBit
         If WriteBytes(8, lBits, oWrite, bHasError) = True Then
            Return True
         End If
      End If
      nCurBit = 0
      lBits = 0
   End Function
End Class
