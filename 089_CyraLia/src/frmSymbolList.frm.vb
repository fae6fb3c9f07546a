Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ADODB
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTPatternEngine110
Imports dao

<ComClass("EE499472-69FE-4631-B18F-061F049601B3", "21BED442-8501-48AE-909F-26E9D2EE5822")> _
Partial Public Class frmSymbolList
	Inherits Form

#Region "Windows Form Designer generated code "
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Designer components are released only on an explicit Dispose, not when the form is
        ' finalized.
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
        ' The exchange connection is closed here only when Disposing is True, after the
        ' base form and its components are disposed. It is closed only when its State is Open, so
        ' a connection that never opened or is already closed is left alone.
        If Disposing AndAlso Not (mConnExchange Is Nothing) Then
            If mConnExchange.State = ConnectionState.Open Then
                mConnExchange.Close()
            End If
        End If
        ' Clearing the field makes a second call to Dispose skip the close.
        mConnExchange = Nothing
    End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents cmdSetDataSource As System.Windows.Forms.Button
	Public WithEvents lblAddSymbol As System.Windows.Forms.Label
	Public WithEvents lblAddGroup As System.Windows.Forms.Label
	Public WithEvents lblFind1 As System.Windows.Forms.Label
	Public WithEvents fraSymbolList As System.Windows.Forms.GroupBox
	Public WithEvents cmdCancel As System.Windows.Forms.Button
	Public WithEvents cmdSave As System.Windows.Forms.Button
	Public WithEvents cmdAddGroup As System.Windows.Forms.Button
	Public WithEvents cmdAddSymbol As System.Windows.Forms.Button
	Friend WithEvents cmdEditListSymbol As System.Windows.Forms.Button
	Friend WithEvents cmdRemoveListSym As System.Windows.Forms.Button
	Friend WithEvents cmdAddListSymbol As System.Windows.Forms.Button
	Public WithEvents fraListSelection As System.Windows.Forms.GroupBox
	Public WithEvents cmdEditPaths As System.Windows.Forms.Button
    Public WithEvents cmbDataSource As System.Windows.Forms.ComboBox
	Public WithEvents lblDataSource As System.Windows.Forms.Label
	Public WithEvents lblList As System.Windows.Forms.Label
	Public WithEvents lblFind2 As System.Windows.Forms.Label
	Public WithEvents cmdRemoveAll As System.Windows.Forms.Button
	Public WithEvents cmdAddAll As System.Windows.Forms.Button
	Public WithEvents cmdAdd As System.Windows.Forms.Button
	Public WithEvents cmdRemove As System.Windows.Forms.Button
	Public WithEvents lblRemoveAll As System.Windows.Forms.Label
	Public WithEvents lblAddAll As System.Windows.Forms.Label
#End Region
	
	Const IDC_FL_DragSymbolCursor As Short = 125
	Public Const INI_SECT_DATA As String = "Data Settings"
	
	''' <summary>
	''' The extension includes its leading dot, so it can be appended straight to a profile name.
	''' </summary>
	Public Const PROFILE_EXT As String = ".vtp"
	
    ' it also keys the TagVariant to symbol for names in list.
	'Profile File
	Dim mbSymbolSaved As Boolean
	
    ''' <summary>
    ''' This form owns the exchange connection: Dispose closes it and clears this field, so code
    ''' that outlives the form should not hold on to it.
    ''' </summary>
    Dim mConnExchange As CADOConnection
    'mcolPrevSymbols stores the symbols in the profile when the symbol list screen was opened
	
	'Database Types
	Const ID_NEXT_CONTRACT As Integer = 1
	Const ID_NEXT_CONTRACT_NIGHT As Integer = 2
	Const ID_SPECIFIC_CONTRACT As Integer = 3
	Const ID_SPECIFIC_CONTRACT_NIGHT As Integer = 4
	Const ID_CONTINUOUS_CONTRACT As Integer = 5
	Const ID_FOREX_SPOT_CONTRACT As Integer = 6
	Const ID_FOREX_SPECIFIC_CONTRACT As Integer = 7
	
	'Data Source Info for setting the datasource
	'Common Profile Connection
    Dim moConnProfile As CADOConnection
	
    Dim moWorldManager As IWorldManager
	
    Dim mnInitSymbolCount As Integer
    Dim maColAllLoadSave As String()

    'Symbol edit form

    'Commodity Edit Form UI

    Dim msDisplayDataSource As String
    Dim msDisplayOmniDataEODSource As String

    'Used to detect the group of the selected source symbols

    Dim moMSLoadSave As INSLoadSave
End Class
