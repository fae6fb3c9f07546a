' A Windows form built on ZenveLor.frmBase and exposed to COM under fixed class, interface and
' event identifiers. The constructor runs the base constructor, then InitializeComponent, and
' Dispose releases the designer's component container before handing off to the base class.
#Region "imports"
Imports System
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor.Constants
Imports VelnoMex
Imports VTPatternEngine110
Imports VTIndicators110
Imports VTVotingEngine110
Imports ZenveLor.Dimensionality
Imports System.Drawing.Image
#End Region
<ComClass("AED0FF1F-205E-429D-A6D2-B89A2D11233C", "1004F833-A74C-4117-95BF-8DA06723FCB0", "F8764867-83AE-45E1-9741-9C43419834B8")> _
Partial Public Class frmEditMapProperties
    Inherits ZenveLor.frmBase

#Region "windows form designer code"
#Disable Warning IDE0079 ' Remove unnecessary suppression
#Disable Warning IDE1006 ' Naming Styles
    Private components As System.ComponentModel.IContainer
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning IDE0079 ' Remove unnecessary suppression

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The container is released only on an explicit Dispose; components can be Nothing
            ' when the designer created none.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Sitting in Finally, the base disposal still runs if releasing the components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

#End Region
#Region "self powered declarations"


#End Region

#Region "internal declarations"
    ''' <summary>
    ''' Starts True, while the other two flags take the Boolean default of False.
    ''' </summary>
    Private mbInitializing As Boolean = True
    Private mbOK As Boolean
    Private mbDirty As Boolean
#End Region

#Region "##### Self Powered Constructors #####"
#End Region

#Region "Form Events"
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region


End Class
