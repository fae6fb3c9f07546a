''' <summary>
''' Project:	    VT
''' 
''' Class:		    FrmBlockConfirmationProbe
''' Description:    UI Form for the confirmation vote probe.
''' 
''' Input Parameters:   None
''' 
''' Output Parameters: None
''' 
'''</summary>

Friend Class FrmBlockConfirmationProbe
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' 
    ''' Add Customization for your form, default code ok.
    ''' 
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

    End Sub
End Class
