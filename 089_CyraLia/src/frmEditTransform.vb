' Edits the global goTransform: its transformation name, the four measurements behind height,
' radius, body colour and roof colour, the timeframe with its compression, and whether the maximum
' is calculated. The constructor builds the controls and then calls Initialize, so the fields show
' goTransform as it was when the form was created. Nothing changes until OK. OK validates first,
' then writes every field back into goTransform, then saves both the transformation file and the
' user preferences. Cancel leaves goTransform untouched.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor
Imports VTProcess110.modMain

''' <summary>
''' The transform (the main menu's Edit > Transform): the transformation of goTransform, its name
''' (Transformations\name.ini), the measurements that give each symbol its height, radius, body and
''' roof colour (none: a constant value), whether their maximum is calculated, and the timeframe it
''' measures. OK keeps them: the transformation's file (SaveTransform) and the user's preferences
''' (SaveUserPreferences).
''' </summary>
Public Class frmEditTransform
    Inherits ZenveLor.frmBase

    Friend WithEvents cmbName As New ComboBox
    Friend WithEvents cmbPeriodicity As New ComboBox
    Friend WithEvents txtCompression As New TextBox
    Friend WithEvents chkCalculateMaximum As New CheckBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button
    ''' <summary>
    ''' The order is fixed: index 0 height, 1 radius, 2 body colour, 3 roof colour. It matches the
    ''' array built in Initialize and the assignments in cmdOK_Click.
    ''' </summary>
    Private ReadOnly maoMeasures() As ComboBox = {New ComboBox With {.Name = "cmbHeight"}, New ComboBox With {.Name = "cmbRadius"}, New ComboBox With {.Name = "cmbBodyColor"}, New ComboBox With {.Name = "cmbRoofColor"}}
    ''' <summary>
    ''' Six captions, one per row: the transformation name, the four measurements, then the
    ''' timeframe.
    ''' </summary>
    Private ReadOnly malLabels() As Label = {New Label, New Label, New Label, New Label, New Label, New Label}

    Public Sub New()
        MyBase.New()
        Name = "frmEditTransform"
        ClientSize = New Size(420, 300)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        cmbName.Name = "cmbName"
        cmbPeriodicity.Name = "cmbPeriodicity"
        cmbPeriodicity.DropDownStyle = ComboBoxStyle.DropDownList
        txtCompression.Name = "txtCompression"
        chkCalculateMaximum.Name = "chkCalculateMaximum"
        cmdOK.Name = "cmdOK"
        cmdCancel.Name = "cmdCancel"
        For nIndex As Integer = 0 To malLabels.Length - 1
            ' Rows are 32 pixels apart. Label 5 lands at y=172, beside the timeframe controls at
            ' y=168, and labels 1 to 4 sit beside the measurement combos placed below.
            malLabels(nIndex).SetBounds(8, 12 + 32 * nIndex, 120, 20)
        Next
        cmbName.SetBounds(132, 8, 280, 22)
        For nIndex As Integer = 0 To maoMeasures.Length - 1
            maoMeasures(nIndex).DropDownStyle = ComboBoxStyle.DropDownList
            maoMeasures(nIndex).SetBounds(132, 40 + 32 * nIndex, 280, 22)
        Next
        cmbPeriodicity.SetBounds(132, 168, 140, 22)
        txtCompression.SetBounds(280, 168, 60, 22)
        chkCalculateMaximum.SetBounds(132, 200, 280, 22)
        cmdOK.SetBounds(234, 266, 86, 26)
        cmdCancel.SetBounds(326, 266, 86, 26)
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(malLabels)
        Controls.AddRange(maoMeasures)
        Controls.AddRange(New Control() {cmbName, cmbPeriodicity, txtCompression, chkCalculateMaximum, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
        ' Runs after TranslateForm; this is the only place the form reads goTransform.
        Initialize()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Transform")
        Dim asLabels() As String = {"Transformation:", "Height:", "Radius:", "Body color:", "Roof color:", "Timeframe:"}
        For nIndex As Integer = 0 To malLabels.Length - 1
            malLabels(nIndex).Text = TL(asLabels(nIndex))
        Next
        chkCalculateMaximum.Text = TL("Calculate the maximum")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>The transformations kept (Transformations\*.ini), the measurements, and goTransform's settings shown.</summary>
    Private Sub Initialize()
        Dim sFolder As String = VelnoMex.modAppUtils.AppPath & "\Transformations"
        If IO.Directory.Exists(sFolder) Then
            ' Only file names without the .ini extension are offered. cmbName stays editable, so a
            ' new name can be typed.
            For Each sFile As String In IO.Directory.GetFiles(sFolder, "*.ini")
                cmbName.Items.Add(IO.Path.GetFileNameWithoutExtension(sFile))
            Next
        End If
        ' Setting Text rather than SelectedItem lets a name that has no file yet still be shown.
        cmbName.Text = goTransform.TransformationName
        Dim aoMeasures() As CMeasurementBase = {goTransform.TransformationHeight, goTransform.TransformationRadius, goTransform.TransformationBodyColor, goTransform.TransformationRoofColor}
        For nIndex As Integer = 0 To maoMeasures.Length - 1
            ' The empty first item stands for no measurement.
            maoMeasures(nIndex).Items.Add(String.Empty)
            maoMeasures(nIndex).Items.AddRange(goTransform.GetAllProgIDs())
            ' A measurement made by its class name alone (a transformation's default) is its ProgID's.
            Dim sProgID As String = If(aoMeasures(nIndex) Is Nothing, String.Empty, aoMeasures(nIndex).ProgID)
            ' An item matches if it equals the whole ProgID ignoring case, or if it ends in a dot
            ' followed by the ProgID, so Volume selects Lib.Volume. The length check keeps an
            ' empty ProgID from matching items that end in a dot. When nothing matches, the combo
            ' is left without a selection.
            maoMeasures(nIndex).SelectedItem = maoMeasures(nIndex).Items.Cast(Of String)().FirstOrDefault(Function(s) String.Compare(s, sProgID, True) = 0 OrElse (Len(sProgID) > 0 AndAlso s.EndsWith("." & sProgID, StringComparison.OrdinalIgnoreCase)))
        Next
        For Each nPeriodicity As enuPeriodicity In frmTimeframes.manPeriodicities
            cmbPeriodicity.Items.Add(frmTimeframes.PeriodicityName(nPeriodicity))
        Next
        ' A periodicity absent from the list gives IndexOf -1, which falls back to the first
        ' entry.
        cmbPeriodicity.SelectedIndex = Math.Max(0, Array.IndexOf(frmTimeframes.manPeriodicities, goTransform.Periodicity))
        txtCompression.Text = CStr(goTransform.Compression)
        chkCalculateMaximum.Checked = goTransform.CalculateMaxValue
    End Sub

    ''' <summary>A name and a whole compression above zero keep the settings; the form closes with OK.</summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim nCompression As Short
        ' All checks run before goTransform is touched, so a rejected entry leaves it as it was;
        ' Short.TryParse also refuses decimals and values over 32767.
        If Len(Trim(cmbName.Text)) = 0 OrElse Not Short.TryParse(txtCompression.Text, nCompression) OrElse nCompression < 1 Then
            MsgBox(TL("Please enter the transformation's name and a compression of 1 or more."), MsgBoxStyle.Exclamation, Text)
            Exit Sub
        End If
        goTransform.TransformationName = Trim(cmbName.Text)
        ' Each measurement is created anew from the selected item's text, following the index
        ' order set in maoMeasures.
        goTransform.TransformationHeight = goTransform.CreateMeasurement(CStr(maoMeasures(0).SelectedItem))
        goTransform.TransformationRadius = goTransform.CreateMeasurement(CStr(maoMeasures(1).SelectedItem))
        goTransform.TransformationBodyColor = goTransform.CreateMeasurement(CStr(maoMeasures(2).SelectedItem))
        goTransform.TransformationRoofColor = goTransform.CreateMeasurement(CStr(maoMeasures(3).SelectedItem))
        goTransform.CalculateMaxValue = chkCalculateMaximum.Checked
        ' SelectedIndex was set in Initialize, and a drop-down-list combo cannot be cleared by
        ' typing.
        goTransform.PeriodicityCompression(frmTimeframes.manPeriodicities(cmbPeriodicity.SelectedIndex), nCompression)
        ' The folder is created if missing before the transformation is saved; CreateDirectory
        ' does nothing when the folder already exists.
        IO.Directory.CreateDirectory(VelnoMex.modAppUtils.AppPath & "\Transformations")
        goTransform.SaveTransform()
        goTransform.SaveUserPreferences()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
