' Runs a dialog that creates a new TradeScope by copying an existing .otd file in the
' application's TradeScope folder under a new name. Initialize fills the base list from that
' folder, and CreateTradeScope needs a selected base, so Initialize must run before the user
' confirms. The OK button and the Enter key both go through CreateTradeScope. It checks the name,
' copies the file, and sets DialogResult to OK only on success. GetValue then returns the trimmed
' name.
Imports ZenveLor
Imports VelnoMex.modAppUtils
Imports VelnoMex.modDBUtils
Imports System.IO
Friend Class frmTradeScopeNew
#Region "Form code"
    Public Sub New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath() & "\Bitmaps\VelmeVik.ico")
		
	End Sub
#End Region
	
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("New TradeScope")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

        lblBaseStrategy.Text = TL("Base the TradeScope on:")
        lblStrategyName.Text = TL("TradeScope Name:")
    End Sub
	
	Public Sub Initialize()
		
		
		' This caps typed names at 30 characters, but text set from code is not limited by it.
		txtTradeScopeName.MaxLength = 30
		
		InitializeComboBox()
		
	End Sub
	
	Public Sub GetValue(ByRef sName As String)
		' The text is trimmed the same way as in CreateTradeScope, so the caller gets the name the
		' file was created under.
		sName = Trim(txtTradeScopeName.Text)
	End Sub
	
	Private Sub InitializeComboBox()
		
		Dim sPath As String
		Dim myFiles() As String
		Dim i As Integer
		
		cmbTradeScopeBase.Items.Clear()
		
		sPath = AppPath() & "\TradeScope\"
		
		' Only .otd files directly in the folder are listed, and the call throws if the folder is
		' missing.
		myFiles = IO.Directory.GetFiles(sPath, "*.otd")
		
		For i = 0 To myFiles.Length - 1
			cmbTradeScopeBase.Items.Add(IO.Path.GetFileNameWithoutExtension(myFiles(i)))
		Next 
		
		' A default is picked only when nothing is selected yet. With an empty folder no item is
		' selected, and CreateTradeScope then refuses to continue.
		If cmbTradeScopeBase.Items.Count > 0 And cmbTradeScopeBase.SelectedIndex = -1 Then
			cmbTradeScopeBase.SelectedIndex = 0
		End If
		
	End Sub
	
	''' <summary>
	''' When the user clicks on cancel, we quit this dialog box without 
	''' doing anything.
	''' </summary>
	''' <param name="eventSender"></param>
	''' <param name="eventArgs"></param>
	''' <remarks></remarks>
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Dim sNativeInfo As String = String.Empty
		Try
			
			Me.Close()
			
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	''' <summary>
	''' Create a new TradeScope
	''' </summary>
	''' <param name="eventSender"></param>
	''' <param name="eventArgs"></param>
	''' <remarks></remarks>
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		Dim sNativeInfo As String = String.Empty
		Try
			
			CreateTradeScope()
			
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	''' <summary>
	''' Create a new TradeScope
	''' </summary>
	''' <param name="eventSender"></param>
	''' <param name="eventArgs"></param>
	''' <remarks></remarks>
	Private Sub txtTradeScopeName_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles txtTradeScopeName.KeyDown
		Dim sNativeInfo As String = String.Empty
		Try
			
			' Enter is treated like OK, and marking the key handled stops further processing of
			' it.
			If eventArgs.KeyValue = System.Windows.Forms.Keys.Enter Then
				
				CreateTradeScope()
				
				eventArgs.Handled = True
			End If
			
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub CreateTradeScope()
		Dim tempTradeScope As CTradeScope
		Dim newName As String
		Dim newNameClean As String
		Dim Destination As String
		
		newName = Trim(txtTradeScopeName.Text)
		
		' A name of only spaces trims to length 0 and is rejected here.
		If Len(newName) = 0 Then
			MsgBox("Enter a name for the new TradeScope.")
			Exit Sub
		End If
		
		newNameClean = SafeTableName(newName)
		' Any difference after SafeTableName means the name held a character it changes, so the
		' name is rejected rather than silently altered.
		If newNameClean <> newName Then
			MsgBox(TL("'%1' is an invalid name! TradeScopes cannot include the characters '""[]|`.!;", newName), MsgBoxStyle.Exclamation, TL("Invalid filename"))
			Exit Sub
		End If
		
		Destination = AppPath() & "\TradeScope\" & newNameClean & ".otd"
		
		' This check runs before the copy because File.Copy without overwrite would throw on an
		' existing destination.
		If FileExists(Destination) Then
			MsgBox(TL("The TradeScope '%1' already exists!", newNameClean), MsgBoxStyle.Exclamation, TL("Duplicate TradeScope name"))
			Exit Sub
		End If
		
		' The comparison ignores case, so "none" and "NONE" are rejected too.
		If String.Compare(newNameClean, "None", True) = 0 Then
			MsgBox(TL("'%1' is a reserved TradeScope name!", newNameClean), MsgBoxStyle.Exclamation, TL("Invalid TradeScope name"))
			Exit Sub
		End If
		
		If cmbTradeScopeBase.SelectedItem Is Nothing Then
			MsgBox(TL("Choose a TradeScope to base the new one on."), MsgBoxStyle.Exclamation, TL("New TradeScope"))
			Exit Sub
		End If
		
		' The source path is rebuilt from the list text plus ".otd", which matches how
		' InitializeComboBox stripped the extension.
		File.Copy(AppPath() & "\TradeScope\" & cmbTradeScopeBase.SelectedItem.ToString() & ".otd", Destination)
		
		' The copied TradeScope is opened by its clean name, and DeleteData is called on it before
		' the dialog reports success.
		tempTradeScope = New CTradeScope(newNameClean, "", False)
		tempTradeScope.DeleteData()
		
		' Only this path sets OK, so every early exit leaves the dialog open with no file created.
		Me.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub
End Class
