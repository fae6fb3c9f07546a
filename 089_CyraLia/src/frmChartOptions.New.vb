' Chart options form that loads its window icon from the application's Bitmaps folder and releases
' its designer components on disposal.
#Region " Imports "

Imports System.Data.OleDb
Imports VTUIControls110.modUIControls
Imports VTIndicators110.modIndicators
Imports VTPatternEngine110.modPatternEngine
Imports VTColors110.modColors
Imports VTFibonacci110.modFibonacci
Imports VTGraphs110.modGraphs
Imports ZenveLor.modBase
Imports VTVBA110.modVBA
Imports VTEditor110.modEditor
Imports VTUIControls110

#End Region

Partial Friend Class frmChartOptions
    Inherits ZenveLor.frmBase

#Region " Constructor "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Set after InitializeComponent, so this icon replaces any icon the designer assigned.
        Me.Icon = New Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

#End Region

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposes components only on an explicit Dispose call and only when the designer created
        ' them.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#Region " Form Designer Code "

    ''' <summary>
    ''' Initialized right after MyBase.New, so the control exists before InitializeComponent runs.
    ''' </summary>
    Friend WithEvents ctlTradeScopeSettings1 As ctlTradeScopeSettings = New ctlTradeScopeSettings

#End Region

End Class
