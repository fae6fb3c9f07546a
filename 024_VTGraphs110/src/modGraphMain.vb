' Shared helpers for the graph objects: constants for the alert texture and the selection color,
' an entry point with native-aware error logging, one-time texture loading, and conversions
' between bar offsets and dates that always use the data provider's own periodicity and
' compression.
Imports VelnoMex.modAppUtils

Module modGraphMain

    'Textures
    Public Const BOX_DIM As Short = 3

    Public Const SELECTEDCOLOR As Integer = &HFFFFFF40 ' color used for selectionbox around a graph object
    ''' <summary>
    ''' Starts with a backslash because it is appended directly to AppPath with no separator added.
    ''' </summary>
    Public Const BITMAPPATH As String = "\Textures\AlertGraph.bmp"
    Public Const BITMAPSIZE As Short = 32

    Friend Const PROJECT_NAME As String = "Graph Library"

    Public Sub Main()
        Dim sNativeInfo As String = ""
        Try
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            ' sNativeInfo was filled by the When filter, which runs before the stack unwinds, so
            ' the log gets both the managed trace and the native details.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads only while lTexture is still the -1 sentinel and writes the handle back through ByRef,
    ''' so later calls reuse it; the key color is magenta's OLE value &amp;H00FF00FF with the top
    ''' byte forced to FF.
    ''' </summary>
    Public Sub InitTexture(oPicture As ZenveLor.IOTPicture, ByRef lTexture As Integer)
        If (lTexture = -1) Then
            lTexture = oPicture.LoadTexture(AppPath & BITMAPPATH, BITMAPSIZE, ColorTranslator.ToOle(Color.Magenta) Or &HFF000000)
        End If
    End Sub

    ''' <summary>
    ''' The timeframe flag and the settings arguments are ignored; CInt rounds half to even, so 2.5
    ''' becomes bar 2 and 3.5 becomes bar 4.
    ''' </summary>
    Friend Function ConvertTBOToDate(ByVal fTBO As Single, ByVal oDp As ZenveLor.IOTDP, ByVal bShowAcrossTimeframes As Boolean, ByVal nPeriodInSettings As ZenveLor.enuPeriodicity, ByVal nCompressionInSettings As Short) As Date
        ConvertTBOToDate = oDp.ConvertTBOToDate(CInt(fTBO), oDp.Periodicity, oDp.Compression)
    End Function

    ''' <summary>
    ''' Mirrors ConvertTBOToDate and also ignores the timeframe and settings arguments, but returns
    ''' the provider's offset as a Single.
    ''' </summary>
    Friend Function ConvertDateToTBO(ByVal dDate As Date, ByVal oDp As ZenveLor.IOTDP, ByVal bShowAcrossTimeframes As Boolean, ByVal nPeriodInSettings As Integer, ByVal nCompressionInSettings As Short) As Single
        ConvertDateToTBO = oDp.ConvertDateToTBO(dDate, oDp.Periodicity, oDp.Compression)
    End Function
End Module
