' Runs a dialog that edits a neural-network scoring block: inputs in ctlAIEditor1, the target in
' ctlAITarget1, and the long and short network settings in ctlNNSettings1. Initialize must run
' first, because it stores the database path, unique ID and the two network objects the handlers
' use, and it checks the database for trained networks to decide which buttons show. OK validates
' the input, asks for confirmation when edits would invalidate existing trained networks, then
' deletes their stored results and compacts the database. The caller then reads GetValues and
' NNReset.
Option Strict Off
Option Explicit On

Imports VTNeuralNetworkSolver110
Imports VelnoMex
Imports VelnoMex.modMath
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modFileIO
Imports ZenveLor.modINIAccess
Imports ZenveLor.modControlUtils
Imports ZenveLor.modSetupUtils
Imports ZenveLor.modDevExpressUtils
Imports VelnoMex.modString
Imports VelnoMex.modStatistics
Imports VelnoMex.modINIFiles

Friend Class frmBlockScoring
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Used as the Data Source of every connection here and passed to DeleteResults, DBCompact and
    ''' CopyTable.
    ''' </summary>
    Private msPath As String 'Holds the path to the Environment.db
    ''' <summary>
    ''' Prefix of every network table name (for example the "_Grid-L" and "_Grid-S" suffixes) and
    ''' the key passed to DeleteResults and CheckNetworkExistance.
    ''' </summary>
    Private msUniqueID As String
    Private msVBABaseName As String

    ''' <summary>
    ''' Set by AddNewInput, combined with the Dirty flags of the target and settings controls in OK,
    ''' and cleared at the end of Initialize.
    ''' </summary>
    Private mbDirty As Boolean

    ''' <summary>
    ''' These are the same objects handed to Initialize and ctlNNSettings1, so changing Inputs or
    ''' calling ResetNetwork here affects the caller's networks.
    ''' </summary>
    Private moLongNN As VTNeuralNetworkSolver110.CNeuralNetwork
    Private moShortNN As VTNeuralNetworkSolver110.CNeuralNetwork
    ''' <summary>
    ''' Filled by reference from CheckNetworkExistance and tell whether trained long or short
    ''' networks are stored. OK uses them to decide whether to ask before deleting.
    ''' </summary>
    Private mbLong As Boolean
    Private mbShort As Boolean
    ''' <summary>
    ''' Becomes True after results are deleted by OK or Reset. Nothing in this form sets it back to
    ''' False, and NNReset exposes it.
    ''' </summary>
    Private mbNNReset As Boolean
    Private mbShowLong As Boolean 'Toggle tabs for CSTD or ATM style setup (default is CSTD)
    Private mbInitialized As Boolean
    Private mbExtraTargets As Boolean

    ''' <summary>
    ''' When set, the form runs as the stand-alone AI Generator: OK is captioned Close, Cancel is
    ''' hidden, Reset is disabled and Retrain is forced on. It is also passed to all three child
    ''' controls.
    ''' </summary>
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter

    ''' <summary>
    ''' Declared WithEvents so that tdbAIEditor_AddNewInput can handle its AddNewInput event.
    ''' </summary>
    Friend WithEvents ctlAIEditor1 As New VTVotingEngine110.ctlAIEditor
    Friend ctlAITarget1 As New ctlAITarget
    Friend ctlNNSettings1 As New VTNeuralNetworkSolver110.ctlNNSettings

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The icon is loaded from the Bitmaps folder under the application path.
        Me.Icon = New Icon(modAppUtils.AppPath() & "\Bitmaps\VelmeVik.ico")
    End Sub

    ''' <summary>
    ''' The button captions depend on mdelAddParam, so they show stand-alone mode only if this runs
    ''' after Initialize has set it.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("NN Score")

        If mdelAddParam Is Nothing Then
            cmdOK.Text = TL("&OK")
            cmdCancel.Text = TL("&Cancel")
        Else
            cmdOK.Text = TL("&Close")
            cmdCancel.Visible = False
        End If
        cmdReset.Text = TL("Reset NN")
        chkRetrain.Text = TL("Train NN")

        ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
        ToolTip1.SetToolTip(cmdReset, TL("Delete the trained networks."))
        ToolTip1.SetToolTip(chkRetrain, TL("Enable this network for training."))

    End Sub

    Protected Overrides Sub InitializeNSComponents()

        ctlAIEditor1.SetControlSize(lblctlAIEditor)
        ctlAITarget1.SetControlSize(lblctlAITarget)
        ' The cast reaches the base control's SetControlSize. Each child control is sized from its
        ' matching placeholder label.
        DirectCast(ctlNNSettings1, ZenveLor.ctlBase).SetControlSize(lblctlNNSettings)

    End Sub

    Private Sub frmBlockScoring_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Closed

        Dim sNativeInfo As String = String.Empty
        ' The filter catches only exceptions that FilterNativeException accepts; it also fills
        ' sNativeInfo for the log. Other exceptions propagate out of the handler.
        Try

            'Remove references
            If Len(msPath) > 0 And Len(msUniqueID) > 0 Then
                Dim oIni = New CIni(msPath, msUniqueID) 'Clean up
                oIni.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            'May get an error if we have never started up the AI Generator (if we cancel early)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Dim sNativeInfo As String = String.Empty
        Try

            Dim oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;" & _
                                   "Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & _
                                   "Persist Security Info=False;Data Source=" & msPath)
            Dim mbModified As Boolean
            Dim avInputs As Collection
            Dim mnInputs As Integer

            ' A read-only block closes with Cancel without validating or deleting anything.
            If mbBlockReadOnly Then
                DialogResult = Windows.Forms.DialogResult.Cancel
                Exit Sub
            End If

            ctlAIEditor1.GetValues(avInputs)
            ' An empty input list keeps the dialog open after the message, so no values are
            ' accepted.
            mnInputs = avInputs.Count
            If mnInputs = 0 Then
                MsgBox(TL("No inputs were specified!"), MsgBoxStyle.Exclamation, TL("NN Score"))
                Exit Sub
            End If

            If ValidateInput() Then
                ' Edits made in any of the three editors count as changes.
                mbDirty = mbDirty Or ctlAITarget1.Dirty Or ctlNNSettings1.Dirty

                ' Example: if a long network exists (mbLong True) and an input was added (mbDirty
                ' True), the user is asked; choosing Cancel leaves mbModified False and the dialog
                ' stays open. With no stored networks, or no edits, the dialog proceeds without
                ' asking.
                If (mbLong Or mbShort) And mbDirty Then
                    mbModified = MsgBox(TL("The changes you have made require that you delete the trained networks.  Are you sure?"), MsgBoxStyle.OkCancel, TL("NN Score")) = MsgBoxResult.Ok
                Else
                    mbModified = True
                End If

                If mbModified Then

                    ' Stored results are deleted only for real edits. Accepting unchanged settings
                    ' keeps the trained networks.
                    If mbDirty Then
                        CNeuralNetwork.DeleteResults(msPath, msUniqueID, False)
                        modDBUtils.DBCompact(msPath)
                        mbNNReset = True
                        ' Retrain is checked only if networks had existed, so GetValues returns
                        ' bRetrain True after their results are discarded.
                        If mbLong Or mbShort Then
                            chkRetrain.Checked = True
                        End If
                    End If

                    DialogResult = Windows.Forms.DialogResult.OK
                    Close()
                End If

            End If


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeInfo As String = String.Empty
        Try

            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    Private Sub cmdReset_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdReset.Click

        Dim sNativeInfo As String = String.Empty
        Try
            ' Used only to call CheckNetworkExistance below.
            Dim oNN As New VTNeuralNetworkSolver110.CNeuralNetwork
            Dim sMsg As String

            sMsg = TL("Do you want to delete the trained network(s)?")
            If MsgBox(sMsg, MsgBoxStyle.YesNo, TL("Reset")) = MsgBoxResult.Yes Then
                'Delete trained networks
                CNeuralNetwork.DeleteResults(msPath, msUniqueID, False)
                modDBUtils.DBCompact(msPath)
                ' Both in-memory networks are reset so they match the deleted database results.
                moLongNN.ResetNetwork()
                moShortNN.ResetNetwork()
                mbNNReset = True

                'Determine if the networks exist to verify contents of cmd buttons
                Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;" & _
                                   "Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & _
                                   "Persist Security Info=False;Data Source=" & msPath)
                oConn.Open()
                Dim bLongCertainty As Boolean
                Dim bShortCertainty As Boolean
                Dim bLongMCS As Boolean
                Dim bShortMCS As Boolean
                ' Re-queries the database, overwriting mbLong and mbShort with the state after the
                ' deletion.
                oNN.CheckNetworkExistance(oConn, msUniqueID, mbLong, mbShort, bLongCertainty, bShortCertainty, bLongMCS, bShortMCS)
                oConn.Close()
                oConn.Dispose()
                ' If no network remains, Reset is hidden and Retrain is checked, so the block will
                ' be trained again.
                cmdReset.Visible = mbLong Or mbShort
                chkRetrain.Checked = Not (mbLong Or mbShort)
            End If
            oNN = Nothing

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' Recounts the inputs for each side: CountInputs with True gives the long count and False the
    ''' short count. The counts are pushed into the network objects and the settings control, which
    ''' then saves its settings and recomputes the automatic ones for each side. Marking the form
    ''' dirty makes OK offer to delete the trained networks.
    ''' </summary>
    Private Sub tdbAIEditor_AddNewInput() Handles ctlAIEditor1.AddNewInput

        Dim sNativeInfo As String = String.Empty
        Try
            Dim avInputs As Collection

            ctlAIEditor1.GetValues(avInputs)
            moLongNN.Inputs = CountInputs(avInputs, True)
            moShortNN.Inputs = CountInputs(avInputs, False)
            ctlNNSettings1.ChangeInput(moLongNN.Inputs, moShortNN.Inputs)

            'Populate the grid that contains the input count with the correct contents
            ctlNNSettings1.SaveSettings(moLongNN.Inputs, moShortNN.Inputs)
            ctlNNSettings1.SetAutomaticSettings(moLongNN.Inputs, True)
            ctlNNSettings1.SetAutomaticSettings(moShortNN.Inputs, False)
            mbDirty = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    Private Sub cmdDuplicate_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdDuplicate.Click

        Dim sNativeInfo As String = String.Empty
        Try

            ' Copying long tables to short names only makes sense when the long network was
            ' trained for longs alone.
            If moLongNN.TrainFor <> VTNeuralNetworkSolver110.CNeuralNetwork.enuTrainFor.enuLong Then
                MsgBox(TL("Train the network for Longs only to use this feature!"), MsgBoxStyle.Exclamation, TL("NN Score Block"))
                Exit Sub
            End If

            Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;" & _
                               "Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & _
                               "Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()
            ' The inner Finally closes the connection even when a copy throws; the outer handler
            ' then logs the error.
            Try
                ' Copies the five long tables (the three weight tables, Grid and Certainty) to
                ' their short counterparts. Tables that are missing on the long side or already
                ' present on the short side are skipped.
                CopyTable(oConn, msUniqueID & "_Winputhidden-L", msUniqueID & "_Winputhidden-S")
                CopyTable(oConn, msUniqueID & "_Whiddenhidden-L", msUniqueID & "_Whiddenhidden-S")
                CopyTable(oConn, msUniqueID & "_Whiddenoutput-L", msUniqueID & "_Whiddenoutput-S")
                CopyTable(oConn, msUniqueID & "_Grid-L", msUniqueID & "_Grid-S")
                CopyTable(oConn, msUniqueID & "_Certainty-L", msUniqueID & "_Certainty-S")
            Finally
                oConn.Close()
                oConn.Dispose()
            End Try

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub

    ''' <summary>
    ''' Stores the path, ID, delegate and the two network objects first, because the child controls
    ''' and later handlers read them. It then initializes the three editors and queries the database
    ''' to set the button visibility.
    ''' </summary>
    Public Sub Initialize( _
        ByVal sPath As String, _
        ByVal sUniqueID As String, _
        ByVal colInputs As Collection, _
        ByVal oStopNBar As ZenveLor.CStopBase, _
        ByVal oStopNPP As ZenveLor.CStopBase, _
        ByVal nTargetType As VTNeuralNetworkSolver110.CNeuralNetwork.enuTargetType, _
        ByVal bRetrain As Boolean, _
        ByVal bShowLong As Boolean, _
        ByVal oLongNN As VTNeuralNetworkSolver110.CNeuralNetwork, _
        ByVal oShortNN As VTNeuralNetworkSolver110.CNeuralNetwork, _
        ByVal sVBABaseName As String, _
        ByVal bResearch As Boolean, _
        ByVal fParameter As Single, _
        ByVal sVBATargetLong As String, _
        ByVal sVBATargetShort As String, _
        ByVal bCollect As Boolean, _
        ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)

        Dim oNN As New CNeuralNetwork
        Dim bCertaintyLong As Boolean
        Dim bMCSLong As Boolean
        Dim bCertaintyShort As Boolean
        Dim bMCSShort As Boolean

        mdelAddParam = delAddParam
        msPath = sPath
        msUniqueID = sUniqueID
        mbNNReset = False
        mbShowLong = bShowLong
        msVBABaseName = sVBABaseName
        mbExtraTargets = bResearch

        moLongNN = oLongNN
        moShortNN = oShortNN

        ' The database file name without its extension, plus msVBABaseName suffixed with "Input"
        ' or "Target", is passed to the input and target editors.
        ctlAIEditor1.Initialize(colInputs, IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, VelnoMex.modAITypes.enuAIType.enuNeuralNetwork, False, False, True, False, mdelAddParam)
        ctlAITarget1.Initialize(IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Target", oStopNBar, oStopNPP, nTargetType, False, bResearch, fParameter, sVBATargetLong, sVBATargetShort, mdelAddParam)
        ctlNNSettings1.Initialize(oLongNN, oShortNN, bShowLong, True, bResearch, mdelAddParam)

        'Containers
        Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;" & _
                                   "Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;" & _
                                   "Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()
        ' Fills mbLong and mbShort, plus local flags for certainty and MCS tables. Only the
        ' certainty flags are used below.
        oNN.CheckNetworkExistance(oConn, msUniqueID, mbLong, mbShort, bCertaintyLong, bCertaintyShort, bMCSLong, bMCSShort)
        oConn.Close()
        oConn.Dispose()

        'Determine if we should be able to reset if we have just opened the design editor
        cmdReset.Visible = mbLong Or mbShort Or bCertaintyLong Or bCertaintyShort
        chkRetrain.Checked = bRetrain

        'Show collect option only for research
        If bResearch Then chkCollect.Checked = bCollect

        'Allow the duplication of only a long trained network
        cmdDuplicate.Visible = (bResearch) And mbLong
        chkCollect.Visible = bResearch

        'Support for stand alone AI Generator.
        If Not mdelAddParam Is Nothing Then
            cmdReset.Enabled = False
            ' Retrain is forced on here regardless of bRetrain.
            chkRetrain.Checked = True
            chkRetrain.Enabled = False
        End If

        ' Cleared last, so the form starts unchanged. Later edits are detected through AddNewInput
        ' or the child controls' Dirty flags.
        mbDirty = False
        mbInitialized = True

        oNN = Nothing

    End Sub

    Private Sub CopyTable(ByVal oConn As CADOConnection, ByVal sTableLong As String, ByVal sTableShort As String)
        ' Both checks are always evaluated. The copy happens only if the source exists and the
        ' target does not, so an existing short table is never overwritten.
        If oConn.TableExists(sTableLong) And Not oConn.TableExists(sTableShort) Then
            oConn.CopyTable(msPath, sTableLong, sTableShort)
        End If
    End Sub

    ''' <summary>
    ''' Reads the current state of all editors and checkboxes. It does not check DialogResult, so
    ''' the caller decides whether to use the values.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As Collection, _
        ByRef oStopNBar As ZenveLor.CStopBase, _
        ByRef oStopNPP As ZenveLor.CStopBase, _
        ByRef nTargetType As VTNeuralNetworkSolver110.CNeuralNetwork.enuTargetType, _
        ByRef bRetrain As Boolean, _
        ByRef bShowLong As Boolean, _
        ByRef oLongNN As VTNeuralNetworkSolver110.CNeuralNetwork, _
        ByRef oShortNN As VTNeuralNetworkSolver110.CNeuralNetwork, _
        ByRef fParameter As Single, _
        ByRef sVBATargetLong As String, _
        ByRef sVBATargetShort As String, _
        ByRef bCollect As Boolean)

        ctlAIEditor1.GetValues(colInputs)

        Dim nTmp As Integer
        ' The target type comes back through an Integer and is assigned to the enum below, which
        ' Option Strict Off allows.
        ctlAITarget1.GetValues(oStopNBar, oStopNPP, nTmp, fParameter, sVBATargetLong, sVBATargetShort)

        ctlNNSettings1.GetValues(oLongNN, oShortNN, bShowLong)

        nTargetType = nTmp
        ' Reflects any forced state from Initialize, OK or Reset, not only what the user clicked.
        bRetrain = chkRetrain.Checked
        bCollect = chkCollect.Checked

    End Sub

    ''' <summary>
    ''' Checks the target editor first and then the network settings, stopping at the first failure.
    ''' The input count is checked separately in OK.
    ''' </summary>
    Private Function ValidateInput() As Boolean

        If Not ctlAITarget1.ValidateInput() Then Return False
        If Not ctlNNSettings1.ValidateInput(True) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Tells the caller that stored network results were deleted while this form was open.
    ''' </summary>
    Friend ReadOnly Property NNReset() As Boolean
        Get
            NNReset = mbNNReset
        End Get
    End Property

End Class
