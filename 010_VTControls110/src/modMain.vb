' Shared module state: the texture table and the paths that CVTControlsLib fills, user32
' class-long imports with their window-class constants, and the texture size and transparency
' values.
Option Strict Off
Option Explicit On

Imports ZenveLor.modDeclarations

Module modMain

Public Const GCL_STYLE As Integer = (-26)
Public Const CS_DBLCLKS As Integer = 8
Public Const MK_SHIFT As Integer = 4

Public gsTexturePath As String
Public gsAppPath As String

Public Declare Function GetClassLong Lib "user32" Alias "GetClassLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer) As Integer
Public Declare Function SetClassLong Lib "user32" Alias "SetClassLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal wNewWord As Integer) As Integer
Public Const TEXTURESIZE As Short = 256

Public Const TEXTURETRANSPARENCY As Integer = &HFFFF00FF

''' <summary>
''' The bound nMaxTexture is inclusive, giving one slot per style plus the nMaxTexture slot itself.
''' The CVTControlsLib constructor fills each slot.
''' </summary>
Public gaoTexture(IVTControls.enuTextureID.nMaxTexture) As CTexturedSquare

End Module
