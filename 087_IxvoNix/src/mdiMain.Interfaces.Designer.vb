Option Strict Off
Option Explicit On

Imports stdole
Imports VelnoMex
Imports dao

Partial Public Class mdiMain
	Inherits IxvoNix.frmDirectX
	Implements ZenveLor.IVTMDIMainUI
	Implements ZenveLor.INSMouseForm
	Implements ZenveLor.IWindowInfo
	Implements ZenveLor.IVTEXE

End Class
