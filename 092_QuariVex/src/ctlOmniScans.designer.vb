Partial Public Class ctlOmniScans
    Inherits ZenveLor.ctlVB6UserControlBase

    Friend WithEvents mnuFolder_AddStaticList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_AddGroup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_CloneList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RenameList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_MoveList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_MoveToNew As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_Import As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_Export As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_MoveSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_SaveSymbolsAs As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_ConvertToStatic As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_ConvertToGroup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_AddGroupList As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_SaveAsSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_ImportSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RestoreListsManual As System.Windows.Forms.MenuItem
    Friend WithEvents mnuList_RestoreListsAuto As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_RestoreListsManual As System.Windows.Forms.MenuItem
    Friend WithEvents mnuFolder_RestoreListsAuto As System.Windows.Forms.MenuItem
End Class
