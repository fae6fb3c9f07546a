' Declares the events this partial user control raises to its host, and keeps a WithEvents
' reference to a fundamental rule editor form so the class can handle that form's events.
#Region " IMPORTS "

Imports System.Management

#End Region

Partial Public Class ctlOmniScansV2
    Inherits ZenveLor.ctlVB6UserControlBase

#Region " TREEVIEW EVENTS "

#Region " CONTROL INSTANTIATION "

    ''' <summary>
    ''' Stays Nothing until a form is assigned; assigning a new instance moves any Handles-bound
    ''' handlers to it.
    ''' </summary>
    Private WithEvents mfrmFundamentalEditor As frmFundamentalRuleEditor

#End Region

#End Region

#Region " PRIVATE UI ELEMENTS "

#Region " MENU ITEMS "

#End Region

#Region " UI GROUPS "

#End Region

#Region " STARTING LISTS CONTROLS "

#End Region

#Region " CRITERIA RULES CONTROLS "

#End Region

#Region " EVENTS "

    Public Event StaticSymbolAdded As StaticSymbolAddedEventHandler
    Public Event StaticSymbolDeleted As StaticSymbolDeletedEventHandler
    ''' <summary>
    ''' Shadows hides any inherited member named MessageBox, so code using this class sees this
    ''' event instead.
    ''' </summary>
    Public Shadows Event MessageBox As MessageBoxEventHandler
    Public Event ReleaseDatabaseObjects As ReleaseDatabaseObjectsEventHandler
    Public Event ReOpenDatabaseObjects As ReOpenDatabaseObjectsEventHandler

    Public Event RestoreLists As RestoreListsEventHandler

#End Region

#End Region

End Class
