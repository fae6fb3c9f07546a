Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
''' -----------------------------------------------------------------------------
''' <summary>
''' This class will show a form to the user asking whether or not to enter
''' the CD-key of a newly found library.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class frmCDKeys
    Inherits ZenveLor.frmBase

    Private mbDoNotAskAgain As Boolean
    Private mbEnterCDKeys As Boolean
    Private msLblCDKeysText As String
    Private msChkAskTest As String

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Default constructor, set the icon.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialize the form.
    ''' </summary>
    ''' <param name="sName">the library name</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub Initialize(ByVal sName As String)

        ' Only stored here, with %1 replaced by sName. TranslateForm copies both texts to the
        ' label and check box, so they show only if Initialize runs before TranslateForm does.
        msLblCDKeysText = TL("A new systems library has been found (%1). Would you like to enter the CD-key?", sName)
        msChkAskTest = TL("Do not ask me again about %1 CD-Key.", sName)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Keep track of whether to prompt the user for CD keys in the future.
    ''' </summary>
    ''' <param name="sender">standard</param>
    ''' <param name="e">standard</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub chkAsk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAsk.Click

        Dim DEBUG_MEM As String = String.Empty

        Try
            ' This is updated only by a click, so DoNotAskAgain stays False if the user never
            ' touches the check box.
            mbDoNotAskAgain = chkAsk.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), DEBUG_MEM)
            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace & ControlChars.NewLine &
                     ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & DEBUG_MEM, True)
        End Try

    End Sub
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Read only so caller can decide whether or not to
    ''' ask again about the CD-key.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public ReadOnly Property DoNotAskAgain() As Boolean
        Get

            DoNotAskAgain = mbDoNotAskAgain

        End Get
    End Property
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Translate the form.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub TranslateForm()

        ' Keep the & in the translated texts so Alt+N and Alt+Y still work. Yes and No also set
        ' the form's DialogResult, which the caller reads.
        cmdNo.Text = TL("&No")
        cmdYes.Text = TL("&Yes")

        Me.Text = TL("New Library Found")

        lblCDkeys.Text = Me.msLblCDKeysText
        chkAsk.Text = Me.msChkAskTest

    End Sub

End Class
