Imports System.Text

Module modTextUtils
  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Converts a base-64 string to ASCII.
  ''' </summary>
  ''' <param name="sBase64String">A base-64 encoding of a string.</param>
  ''' <returns>The ASCII string.</returns>
  ''' --------------------------------------------------------------------------------
  Public Function ConvertBase64StringToASCII(ByVal sBase64String As String) As String
    Dim yBuffer() As Byte

    ' Convert.FromBase64String throws FormatException for malformed input and
    ' ArgumentNullException for Nothing; neither is caught here.
    yBuffer = Convert.FromBase64String(sBase64String)
    ' Bytes above 127 decode to "?", so text that was not pure ASCII comes back altered. Use the
    ' UTF8 pair for such data.
    Return Encoding.ASCII.GetString(yBuffer)

  End Function  'ConvertBase64StringToASCII

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Converts an ASCII string to a base64-encoded string.
  ''' </summary>
  ''' <param name="sASCIIString">An ASCII string.</param>
  ''' <returns>The base64-encoded string.</returns>
  ''' --------------------------------------------------------------------------------
  Public Function ConvertASCIIStringToBase64(ByVal sASCIIString As String) As String
    Dim yBuffer() As Byte

    ' Characters outside ASCII encode as "?", so decoding this result does not give back the
    ' original text.
    yBuffer = Encoding.ASCII.GetBytes(sASCIIString)
    Return Convert.ToBase64String(yBuffer)

  End Function  'ConvertASCIIStringToBase64

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Converts a base-64 string to UTF8.
  ''' </summary>
  ''' <param name="sBase64String">A base-64 encoding of a string.</param>
  ''' <returns>The UTF8 string.</returns>
  ''' --------------------------------------------------------------------------------
  Public Function ConvertBase64StringToUTF8(ByVal sBase64String As String) As String
    Dim yBuffer() As Byte

    ' Throws the same exceptions as the ASCII decoder for bad or missing input.
    yBuffer = Convert.FromBase64String(sBase64String)
    Return Encoding.UTF8.GetString(yBuffer)

  End Function  'ConvertBase64StringToUTF8

  ''' --------------------------------------------------------------------------------
  ''' <summary>
  ''' Converts an UTF8 string to a base64-encoded string.
  ''' </summary>
  ''' <param name="sUTF8String">An UTF8 string.</param>
  ''' <returns>The base64-encoded string.</returns>
  ''' --------------------------------------------------------------------------------
  Public Function ConvertUTF8StringToBase64(ByVal sUTF8String As String) As String
    Dim yBuffer() As Byte

    ' UTF-8 keeps every valid character, so ConvertBase64StringToUTF8 returns this string
    ' unchanged.
    yBuffer = Encoding.UTF8.GetBytes(sUTF8String)
    Return Convert.ToBase64String(yBuffer)

  End Function  'ConvertUTF8StringToBase64

End Module    'modTextUtils
