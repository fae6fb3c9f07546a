' Gives COM callers the shared table of per-style texture layouts and sets up error logging. The
' constructor fills every empty slot of the module-level gaoTexture array. InitializeTexture then
' writes one style's measurements into its slot, and Textures hands that slot to the drawing code.
' InitError sets the application and default texture paths before the log starts, and the
' TexturePath setter can later replace that path with an existing file. Most members wrap their
' work in a Try whose filter decides which exceptions are logged and swallowed; any other
' exception reaches the caller.
Option Explicit On

Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The main class in the VTControlsLib. It has a number of functions which can be called to handle the VTControls,
''' for initialisation, error handling and drawing.
''' </summary>
<ComClass(CVTControlsLibClassID, CVTControlsLibInterfaceID, CVTControlsLibEventID)>
Public Class CVTControlsLib

    ''' <summary>
    ''' Gives every style its textured square, which InitializeTexture then lays out; the controls
    ''' draw from them.
    ''' </summary>
    Public Sub New()
        ' The loop runs to nMaxTexture inclusive, which matches the inclusive upper bound of
        ' gaoTexture in modMain. Only empty slots get a new object, so a second instance shares
        ' the existing objects and keeps the values that earlier InitializeTexture calls wrote.
        For i As Integer = 0 To IVTControls.enuTextureID.nMaxTexture
            If gaoTexture(i) Is Nothing Then gaoTexture(i) = New CTexturedSquare
        Next
    End Sub

    ''' <summary>
    ''' The caller gets the shared object itself, so changing its fields affects every control using
    ''' that style. nIndex is not range-checked. If the filter catches an out-of-range failure, the
    ''' property returns Nothing.
    ''' </summary>
    Public ReadOnly Property Textures(ByVal nIndex As Short) As CTexturedSquare
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Textures = gaoTexture(nIndex)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The getter returns whatever InitError or the setter last stored, and it does not check that
    ''' the file exists.
    ''' </summary>
    Public Property TexturePath() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TexturePath = gsTexturePath
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sPath As String)
            ' This check runs outside any Try, so a missing file always raises
            ' FileNotFoundException to the caller and leaves the previous path unchanged.
            If Not File.Exists(sPath) Then Throw New FileNotFoundException("Texture file not found", sPath)
            gsTexturePath = sPath
        End Set
    End Property

    ''' <summary>
    ''' The default path is built by appending "\Textures\Controls.bmp", so sAppPath is expected to
    ''' have no trailing backslash.
    ''' </summary>
    Public Sub InitError(ByVal sAppPath As String, ByVal sLogFileName As String)

        Dim sNativeInfo As String = String.Empty
        Try
            gsAppPath = sAppPath
            ' Calling InitError after TexturePath has been set replaces the chosen file with this
            ' default.
            gsTexturePath = gsAppPath & "\Textures\Controls.bmp"

            ' Both path globals are assigned before the log is initialised, so they hold their
            ' values even if this call fails.
            modOTError.InitError(sAppPath, sLogFileName)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' If the filter catches a failure here, the function returns its default, False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean

        Dim sNativeInfo As String = String.Empty
        Try
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' With inlining and optimisation turned off, this method stays as its own frame, so the logged
    ''' stack trace names it.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining Or MethodImplOptions.NoOptimization)>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim e As Exception

            Try
                ' The flag picks -1 or -2 as the error number. The inner Catch logs the exception
                ' and ends it here, so the outer handler never sees it.
                Err.Raise(modUtility.TIIf(bErrorHasBeenSolved, -1, -2), "CVTControls.TestErrorHandling", "Testing error handling")
            Catch e
                ' At this point Err.Number and Err.Description still hold the values given to
                ' Err.Raise, so the log receives -1 or -2 and the test message.
                modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace, False)
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one style's layout into its shared slot, and a later call for the same style
    ''' overwrites it. The parameters map to several fields each. State1 fills both the Selected and
    ''' Checked offsets, and State2 fills Grayed. The border size also serves as the arrow size for
    ''' both scroll directions. nWidth and nHeight give the repeating band, while nWidth2 and
    ''' nHeight2 give the slider. The clicked offsets are reused for both arrow pairs. nStyle is not
    ''' range-checked.
    ''' </summary>
    Public Sub InitializeTexture(ByVal nStyle As IVTControls.enuTextureID, ByVal bCaptionUsesBorder As Boolean, ByVal nBorderWidth As Integer, ByVal nBorderHeight As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nWidth2 As Integer, ByVal nHeight2 As Integer, ByVal nOffsetX_MouseOver As Integer, ByVal nOffsetY_MouseOver As Integer, ByVal nOffsetX_Clicked As Integer, ByVal nOffsetY_Clicked As Integer, ByVal nOffsetX_State1 As Integer, ByVal nOffsetY_State1 As Integer, ByVal nOffsetX_State2 As Integer, ByVal nOffsetY_State2 As Integer, ByVal nTU1 As Integer, ByVal nTV1 As Integer, ByVal nTU2 As Integer, ByVal nTV2 As Integer, ByVal nTU3 As Integer, ByVal nTV3 As Integer, ByVal nTU4 As Integer, ByVal nTV4 As Integer)

        Dim sNativeInfo As String = String.Empty
        Try
            ' The bitmap side is taken as 256 pixels, the same value as TEXTURESIZE in modMain.
            Dim nBitmapSize As Integer = 256

            With gaoTexture(nStyle)
                .mnBitmapSize = nBitmapSize
                ' -65281 is the signed Integer form of &HFFFF00FF, the value of
                ' TEXTURETRANSPARENCY in modMain.
                .mlTransparentColor = -65281
                .bCaptionUsesBorder = bCaptionUsesBorder

                .nWidth = nWidth
                .nHeight = nHeight

                .nBorderWidth = nBorderWidth
                .nBorderHeight = nBorderHeight

                .nOffsetX_MouseOver = nOffsetX_MouseOver
                .nOffsetY_MouseOver = nOffsetY_MouseOver
                .nOffsetX_Clicked = nOffsetX_Clicked
                .nOffsetY_Clicked = nOffsetY_Clicked

                ' Selected and Checked get the same offsets, so both states draw from one spot in
                ' the bitmap.
                .nOffsetX_Selected = nOffsetX_State1
                .nOffsetY_Selected = nOffsetY_State1
                .nOffsetX_Checked = nOffsetX_State1
                .nOffsetY_Checked = nOffsetY_State1

                .nOffsetX_Grayed = nOffsetX_State2
                .nOffsetY_Grayed = nOffsetY_State2

                ' Horizontal arrows use the border width and the shared arrow height, and vertical
                ' arrows use the border height and the shared arrow width.
                .nPXWidthArrow = nBorderWidth
                .nPXHeight = nBorderHeight
                .nPXWidthBand = nWidth
                .nPXWidthSlider = nWidth2
                .nOffsetX_LeftRightClicked = nOffsetX_Clicked
                .nOffsetY_LeftRightClicked = nOffsetY_Clicked

                .nPXWidth = nBorderWidth
                .nPXHeightArrow = nBorderHeight
                .nPXHeightBand = nHeight
                .nPXHeightSlider = nHeight2
                .nOffsetX_TopBottomClicked = nOffsetX_Clicked
                .nOffsetY_TopBottomClicked = nOffsetY_Clicked

                ' Texture position and transparency.
                .mfTU1 = (nTU1 + 0.5F) / nBitmapSize
                ' Each pixel position becomes a 0–1 texture coordinate at the centre of that
                ' pixel. For example, nTV1 = 31 gives (31 + 0.5) / 256 = 0.123046875. Sampling at
                ' the centre keeps filtering from blending in the neighbouring texel.
                .mfTV1 = (nTV1 + 0.5F) / nBitmapSize
                .mfTU2 = (nTU2 + 0.5F) / nBitmapSize
                .mfTV2 = (nTV2 + 0.5F) / nBitmapSize
                .mfTU3 = (nTU3 + 0.5F) / nBitmapSize
                .mfTV3 = (nTV3 + 0.5F) / nBitmapSize
                .mfTU4 = (nTU4 + 0.5F) / nBitmapSize
                .mfTV4 = (nTV4 + 0.5F) / nBitmapSize

            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

End Class
