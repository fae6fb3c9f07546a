Module modDLL

    Friend Const VOTING_ENG_NAMESPACE As String = "VTVotingEngine110"

    ''' <summary>
    ''' ByRef passes the address of this byte, so a caller can hand over the first element of a byte
    ''' array holding the whole value.
    ''' </summary>
    Public Declare Function ConvertMSBin2Float Lib "Dlls\VTUtil110.dll" (ByRef nData As Byte) As Single
    Public Declare Sub ConvertFloat2MSBin Lib "Dlls\VTUtil110.dll" (ByVal fX As Single, ByRef abData As Byte)

    ''' <summary>
    ''' ByRef Object parameters are marshalled as Variant pointers, so the native side can fill the
    ''' arrays in place.
    ''' </summary>
    Public Declare Function ConvertBlobToArray Lib "Dlls\VTUtil110.dll" (ByRef vatBlob As Object, ByRef adDate As Object, ByRef afOpen As Object, ByRef afHigh As Object, ByRef afLow As Object, ByRef afClose As Object, ByRef afVolume As Object, ByRef afOpenInt As Object) As Integer
    Public Declare Function ConvertArrayToBlob Lib "Dlls\VTUtil110.dll" (ByRef vatBlob As Object, ByVal lNumRec As Integer, ByRef adDate As Object, ByRef afOpen As Object, ByRef afHigh As Object, ByRef afLow As Object, ByRef afClose As Object, ByRef afVolume As Object, ByRef afOpenInt As Object) As Integer

End Module
