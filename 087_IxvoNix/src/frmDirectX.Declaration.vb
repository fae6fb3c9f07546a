Imports System.Drawing.Drawing2D
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing.Printing
Imports VelnoMex
Imports CyraLia.ViewModel
Imports CyraLia.Common
Imports VTProcess110

Partial Public Class frmDirectX
	Inherits ZenveLor.frmBase
	Implements ZenveLor.IVTMDIMainUIPopup

End Class
