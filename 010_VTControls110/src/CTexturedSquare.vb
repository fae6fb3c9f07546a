Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' This holds the layout of one control style inside the shared texture: the picture corners as
''' 0..1 coordinates, plus the pixel sizes and state offsets. InitializeTexture fills every field. A
''' new instance holds only zeros.
''' </summary>
Public Class CTexturedSquare
    
    ' Used to store all the handles, bitmaps and size
    ' information.
    
    Friend mlTransparentColor As Integer
    ''' <summary>
    ''' This is the edge length in pixels of the square texture. InitializeTexture always sets it to
    ''' 256.
    ''' </summary>
    Friend mnBitmapSize As Integer
    ' Top and left of lower right texture bitmaps.
    Friend mfTU1 As Single
    ''' <summary>
    ''' These values are already normalized as (pixel + 0.5) / mnBitmapSize. Pixel 0 gives
    ''' 0.001953125 and pixel 255 gives 0.998046875.
    ''' </summary>
    Friend mfTV1 As Single
    Friend mfTU2 As Single
    Friend mfTV2 As Single
    Friend mfTU3 As Single
    Friend mfTV3 As Single
    Friend mfTU4 As Single
    Friend mfTV4 As Single
    ' Use this (or multiplies of it) for the length of each
    ' unit.
    Public nWidth As Integer
    ''' <summary>
    ''' nWidth and nHeight are also copied into nPXWidthBand and nPXHeightBand.
    ''' </summary>
    Public nHeight As Integer
    
    ' Size of lefttop bitmap.. This should be scaled for
    ' low- and high-res pictures.
    Public bCaptionUsesBorder As Boolean 'whether the text is located just below/right of the border (as in the buttons), or vertically below the border half the border aligned with the left of it (as in the numeric spinboxes)
    ''' <summary>
    ''' The border size is also used as the arrow size for both scrollbar directions.
    ''' </summary>
    Public nBorderWidth As Integer
    Public nBorderHeight As Integer
    
    ' Offset in lefttop bitmap for highlighted bitmap.
    Public nOffsetX_Clicked As Integer
    ''' <summary>
    ''' The same X and Y are copied into the LeftRight and TopBottom clicked offsets.
    ''' </summary>
    Public nOffsetY_Clicked As Integer
    Public nOffsetX_MouseOver As Integer
    Public nOffsetY_MouseOver As Integer
    
    'the middle band is what repeats in each of the three
    'the nPXWidth and nPXHeight denote the width and the height of the two arrows together (the top and bottom for the vertical, left and right for the horizontal)
    Public nPXHeight As Integer 'height of the arrows
    ''' <summary>
    ''' nPXHeight and nPXWidthArrow come from nBorderHeight and nBorderWidth. These Single fields
    ''' receive Integer arguments, so they hold whole numbers when set by InitializeTexture.
    ''' </summary>
    Public nPXWidthArrow As Single
    Public nPXWidthBand As Single
    Public nPXWidthSlider As Single
    
    'Offset in lefttop bitmap showing whether the left and right arrow for a horizontal slider have been clicked or not
    Public nOffsetX_LeftRightClicked As Integer
    Public nOffsetY_LeftRightClicked As Integer
    
    ''' <summary>
    ''' This is set from nBorderWidth, the same value as nPXWidthArrow.
    ''' </summary>
    Public nPXWidth As Integer 'width of the arrows
    Public nPXHeightArrow As Single
    Public nPXHeightBand As Single
    Public nPXHeightSlider As Single
    
    'Offset in lefttop bitmap showing whether the top and bottom arrow for a vertival slider have been clicked or not
    Public nOffsetX_TopBottomClicked As Integer
    Public nOffsetY_TopBottomClicked As Integer
    
    'Offset in the top bitmap with the selected, checked, grayed, ... variations
    Public nOffsetX_Selected As Integer
    Public nOffsetY_Selected As Integer
    
    ''' <summary>
    ''' This is filled from the same State1 offsets as Selected, so both states show the same
    ''' picture unless one field is changed later.
    ''' </summary>
    Public nOffsetX_Checked As Integer
    Public nOffsetY_Checked As Integer
    
    ''' <summary>
    ''' This is filled from the State2 offsets.
    ''' </summary>
    Public nOffsetX_Grayed As Integer 'e.g. Grayed as the triangle on a combo box
    Public nOffsetY_Grayed As Integer
    
    ''' <summary>
    ''' This is a read-only view of mnBitmapSize. Callers outside the assembly cannot change the
    ''' size.
    ''' </summary>
    Public ReadOnly Property nBitmapSize() As Integer
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                nBitmapSize = mnBitmapSize
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    ''' <summary>
    ''' The fTU and fTV getters expose the Friend fields read-only. Their Catch runs only when
    ''' FilterNativeException returns True, which is evaluated before unwinding while
    ''' Marshal.GetExceptionPointers is valid. After logging, the getter returns 0.
    ''' </summary>
    Public ReadOnly Property fTU1() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTU1 = mfTU1
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTV1() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTV1 = mfTV1
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTU2() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTU2 = mfTU2
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTV2() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTV2 = mfTV2
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTU3() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTU3 = mfTU3
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTV3() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTV3 = mfTV3
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTU4() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTU4 = mfTU4
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
    Public ReadOnly Property fTV4() As Single
        Get
            
            Dim sNativeInfo As String = String.Empty
            Try
                fTV4 = mfTV4
                
                Exit Property
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    
End Class
