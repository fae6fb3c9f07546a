' Declares menu item fields on the scans user control, each marked WithEvents so any procedure in
' the class can attach to its events through a Handles clause.
Option Strict Off
Option Explicit On

Imports ZenveLor.modMain
Imports VelnoMex.modApplication
Imports VTVBA110
Imports ZenveLor.modEventIds
Imports VTOmniVestAPI110.VTAppLayer
Imports VTNDSServices110.clsFolderSettings
Imports VTVendorUtils110.modVendorUtilities

Partial Public Class ctlOmniScansV2
	Inherits ZenveLor.ctlVB6UserControlBase
	
	Friend WithEvents mnuFolder_AddGroupList As MenuItem
	Friend WithEvents mnuList_SaveAsSeparator As MenuItem
	Friend WithEvents mnuList_ImportSeparator As MenuItem
	''' <summary>
	''' The list menu and the folder menu each get their own Manual and Auto restore items, declared
	''' as two separate pairs.
	''' </summary>
	Friend WithEvents mnuList_RestoreListsManual As MenuItem
	Friend WithEvents mnuList_RestoreListsAuto As MenuItem
	Friend WithEvents mnuFolder_RestoreListsManual As MenuItem
	Friend WithEvents mnuFolder_RestoreListsAuto As MenuItem
End Class
