' Dialog for choosing a voting system or one of its measurements, editing that system's parameters
' in a grid, and setting a tolerance and a symbol. The caller runs one of the Initialize
' overloads, shows the form, and after OK reads the result through GetValues. Both Initialize
' overloads build the parameter table before filling the system list. Selecting the first list
' entry fires DisplayParameters, which refills mdtParameters from a freshly created system object.
' When ranges are allowed, a Value cell may hold lower:upper:step, and GetValues expands every
' such range into one system object per combination of values.
Imports System.Runtime.InteropServices
Imports C1.Win.C1TrueDBGrid

Friend Class frmAISystemSelection
	Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Backing table for the grid, with one row per system parameter and String columns Parameter
    ''' and Value. GetValues reads its rows by position, so row i must match parameter i.
    ''' </summary>
    Private mdtParameters As DataTable
    Private msSymbol As String
    ''' <summary>
    ''' When True, Value cells accept lower:upper:step ranges, both in grid validation and in
    ''' GetValues.
    ''' </summary>
    Private mbAllowRange As Boolean

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

		' The icon is loaded at construction from the Bitmaps folder under the application path.
		Me.Icon = New Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

	End Sub

    ''' <summary>
    ''' Called by the base form to apply localized captions and tooltips; each text goes through TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        lblSystem.Text = ZenveLor.modLocalize.TL("System:")
        lblTolerance.Text = ZenveLor.modLocalize.TL("Tolerance:")
        cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
        cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")

        ToolTip1.SetToolTip(cmdOK, ZenveLor.modLocalize.TL("Accept the changes."))
        ToolTip1.SetToolTip(cmdCancel, ZenveLor.modLocalize.TL("Cancel any changes made."))
        ToolTip1.SetToolTip(Me.cmbSystems, ZenveLor.modLocalize.TL("Select a system."))
        ToolTip1.SetToolTip(Me.txtTolerance, ZenveLor.modLocalize.TL("Set a tolerance for the system."))
        ToolTip1.SetToolTip(Me.tdbParameters, ZenveLor.modLocalize.TL("Edit system parameters."))
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sTrace As String = String.Empty
        ' All handlers share one pattern: the exception filter records native exception details
        ' into sTrace, and LogError then logs them together with the managed stack trace.
        Try
            ' If validation fails, the dialog stays open and DialogResult is left unchanged.
            If ValidateInput() Then
                DialogResult = DialogResult.OK
                Close()
            End If
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, True)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sTrace As String = String.Empty
        Try
            Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, True)
        End Try
    End Sub

    Private Sub cmbSystems_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSystems.SelectedValueChanged
        Dim sTrace As String = String.Empty
        Try
            ' The combo text is either a system name or a System.Measurement entry, and it drives
            ' a reload of the grid with that system's default parameter values.
            DisplayParameters(cmbSystems.Text)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, True)
        End Try
    End Sub

    Private Sub tdbParameters_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbParameters.BeforeColUpdate
        Dim sTrace As String = String.Empty
        Dim sSplit As String()
        Dim bError As Boolean
        Try

            Dim i As Integer
            Dim sColumn As String = e.Column.DataColumn.DataField
            ' The edited text is read from the column rather than from the event arguments. On
            ' failure the old value is written back instead of cancelling the edit.
            Dim sNewValue As String = tdbParameters.Columns(e.ColIndex).Text

            If mbAllowRange Then
                ' In range mode, values with a colon after the first character are checked as
                ' ranges; other text must be a plain number.
                If sNewValue.IndexOf(":"c) > 0 Then
                    sSplit = sNewValue.Split(":"c)
                    ' A range needs exactly three parts, as in "1:5:0.5"; "1:5" or "1:5:1:2" is
                    ' rejected.
                    If sSplit.Length <> 3 Then
                        bError = True
                    End If
                    If Not bError Then
                        For i = 0 To sSplit.Length - 1
                            If Not IsNumeric(sSplit(i).Trim) Then
                                bError = True
                                Exit For
                            End If
                        Next i
                    End If
                ElseIf Not IsNumeric(sNewValue.Trim) Then
                    bError = True
                End If
            Else
                ' The Value column is String-typed, so this check is against String; the value
                ' must also be numeric.
                bError = Not VelnoMex.CGrid.ValidateGridData(e, mdtParameters.Columns(sColumn).DataType, sNewValue)
                If Not bError AndAlso Not IsNumeric(sNewValue.Trim) Then
                    bError = True
                End If
            End If
            If bError Then
                ' Writing the previous text back keeps the cell at its last accepted value.
                tdbParameters.Columns(e.ColIndex).Text = CStr(e.OldValue)
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, True)
        End Try
    End Sub

    Private Sub cmdSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSymbol.Click
        Dim sTrace As String = String.Empty
        Try
            ' The symbol dialog opens with the current symbol, and msSymbol changes only when the
            ' user confirms with OK.
            Dim frmSymbol As New VTVBA110.frmSymbolsInput(msSymbol)

            If frmSymbol.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                msSymbol = frmSymbol.Symbol
            End If

            frmSymbol.Close()
            frmSymbol.Dispose()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up a blank dialog, in which the first system in the list is selected and shows its
    ''' default parameters.
    ''' </summary>
    Public Sub Initialize(ByVal bAllowRange As Boolean)

        InitializeDataTable()

        InitializeSystems()

        mbAllowRange = bAllowRange

    End Sub

    ''' <summary>
    ''' Prefills the dialog from an existing system: the combo gets sSystem, then the grid is
    ''' rebuilt from oSystem's own parameter names and values.
    ''' </summary>
    Public Sub Initialize(ByVal sSystem As String, ByVal oSystem As ZenveLor.CSystemBase, ByVal nTolerance As Integer, ByVal sSymbol As String, ByVal bAllowRange As Boolean)
        Dim oView As DataView
        Dim drowView As DataRowView
        Dim i As Integer

        InitializeDataTable()

        InitializeSystems()

        cmbSystems.Text = sSystem

        ' Clearing drops any default rows that DisplayParameters loaded when the combo selection
        ' changed, so only oSystem's values remain.
        mdtParameters.Clear()

        'Initialize the grid
        oView = New DataView(mdtParameters)
        ' A new view is bound over the same table, so rows added through it with AddNew and
        ' EndEdit land in mdtParameters.
        tdbParameters.SetDataBinding(oView, "", True)

        For i = 0 To oSystem.NumParameters - 1
            drowView = oView.AddNew()
            drowView("Parameter") = oSystem.ParameterName(i)
            drowView("Value") = oSystem.ParameterValue(i)
            drowView.EndEdit()
        Next i

        txtTolerance.Text = CStr(nTolerance)
        msSymbol = sSymbol
        mbAllowRange = bAllowRange

    End Sub

    Private Sub InitializeSystems()

        Dim i As Integer
        Dim j As Integer
        Dim oSystem As ZenveLor.CSystemBase
        Dim sKey As String
        Dim sProgID As String

        'Initialize the controls
        cmbSystems.Items.Clear()

        ' gcolAllSystems maps each system name to a ProgID. Each system is instantiated once to
        ' list its measurements, so a system "Sys" with measurements A and B adds "Sys", "Sys.A"
        ' and "Sys.B".
        For i = 0 To gcolAllSystems.Count - 1
            sKey = CStr(gcolAllSystems.GetKey(i))
            sProgID = CStr(gcolAllSystems.Item(sKey))
            oSystem = CVotingEngineLib.CreateSystemObject(sProgID)
            cmbSystems.Items.Add(sKey)
            For j = 0 To oSystem.NumMeasurements - 1
                cmbSystems.Items.Add(sKey & "." & oSystem.MeasurementName(j))
            Next j
        Next i

        If cmbSystems.Items.Count > 0 Then
            ' Setting the index raises SelectedValueChanged, which loads the parameters for this
            ' first entry.
            cmbSystems.SelectedIndex = 0
        End If

    End Sub

    Private Sub InitializeDataTable()
        Dim adcKeyColumn(0) As DataColumn

        ' Locking the Parameter column leaves only Value editable in the grid.
        tdbParameters.Splits(0).DisplayColumns("Parameter").Locked = True

        ' A new table is created on every call; DisplayParameters or Initialize later binds the
        ' grid to it.
        mdtParameters = New DataTable("Parameters")
        mdtParameters.Columns.Add("Parameter", Type.GetType("System.String"))
        mdtParameters.Columns.Add("Value", Type.GetType("System.String"))

    End Sub

    ''' <summary>
    ''' Returns the chosen system name, tolerance and symbol, and builds aoSystems. For a
    ''' non-proprietary system, one object receives the grid values, and if any value is a range it
    ''' is expanded into the full cross product. For a proprietary system, aoSystems is not
    ''' assigned.
    ''' </summary>
    Public Sub GetValues(ByRef sSystem As String, ByRef aoSystems() As ZenveLor.CSystemBase, ByRef nTolerance As Integer, ByRef sSymbol As String)
        Dim oView As DataView
        Dim adVals() As Single
        Dim adValsLower() As Single
        Dim adValsUpper() As Single
        Dim adValsStep() As Single
        Dim abIncludesRange() As Boolean
        Dim aoFinal() As ZenveLor.CSystemBase
        Dim i As Integer
        Dim osWorkingSystem As ZenveLor.CSystemBase
        Dim nWorkingSystem As Integer
        Dim nParam As Integer
        Dim nInner As Integer
        Dim dVal As Single
        Dim decVal As Decimal
        Dim sVal As String
        Dim bOuterLoop As Boolean
        Dim asSplit() As String

        oView = New DataView(mdtParameters)

        sSystem = cmbSystems.Text
        ' CInt relies on ValidateInput having already accepted the tolerance text.
        nTolerance = CInt(txtTolerance.Text)

        If msSymbol Is Nothing Then
            sSymbol = ""
        Else
            sSymbol = msSymbol
        End If

        'Combine all possible systems
        'If a system has range parameter then
        Dim osBase As ZenveLor.CSystemBase = CVotingEngineLib.CreateSystemObject(GetProgID(sSystem))

        If Not osBase.Proprietary Then
            ReDim adValsLower(osBase.NumParameters - 1)
            ReDim adValsUpper(osBase.NumParameters - 1)
            ReDim adValsStep(osBase.NumParameters - 1)
            ReDim adVals(osBase.NumParameters - 1)
            ReDim abIncludesRange(osBase.NumParameters - 1)
            For i = 0 To osBase.NumParameters - 1
                sVal = mdtParameters.Rows(i)("Value").ToString
                ' Each range parameter starts at its lower bound in osBase, and adVals keeps that
                ' starting value for the expansion below.
                If mbAllowRange AndAlso sVal.IndexOf(":"c) > 0 Then
                    asSplit = sVal.Split(":"c)
                    If asSplit.Length > 2 Then
                        bOuterLoop = True
                        abIncludesRange(i) = True
                        adValsLower(i) = CSng(asSplit(0))
                        adValsUpper(i) = CSng(asSplit(1))
                        adValsStep(i) = CSng(asSplit(2))
                        adVals(i) = adValsLower(i)
                    Else
                        abIncludesRange(i) = False
                        adVals(i) = CSng(sVal)
                    End If
                Else
                    abIncludesRange(i) = False
                    adVals(i) = CSng(mdtParameters.Rows(i)("Value"))
                End If
                osBase.ParameterValue(i) = adVals(i)
            Next i

            ' Expansion handles one range parameter per pass. Each pass takes the first parameter
            ' still flagged, copies every current system once per value from lower to upper,
            ' clears the flag and repeats. For example, "1:2:1" and "0.5:1:0.5" give 2 systems
            ' after the first pass and 4 after the second.
            If bOuterLoop Then
                ReDim aoSystems(0)
                aoSystems(0) = osBase
                Do
                    For i = 0 To aoSystems(0).NumParameters - 1
                        nInner = 0
                        If abIncludesRange(i) Then
                            'Add all inner values

                            For nWorkingSystem = 0 To aoSystems.Length - 1
                                dVal = adVals(i) 'Use the current value this inner loop looks at; as a starting point for each working system.
                                ' Stepping is done in Decimal so that repeated adds of a step like
                                ' 0.1 reach the upper bound exactly instead of drifting in Single.
                                ' The upper bound is included, so "0:1:0.5" yields 0, 0.5 and 1.
                                decVal = CDec(adVals(i))
                                'Insert the current value into all working systems.
                                Do
                                    ' Each copy is a fresh system object. It takes this
                                    ' parameter's stepped value and every other parameter from the
                                    ' working system it copies.
                                    osWorkingSystem = CVotingEngineLib.CreateSystemObject(GetProgID(sSystem))
                                    For nParam = 0 To aoSystems(nWorkingSystem).NumParameters - 1
                                        If i = nParam Then
                                            osWorkingSystem.ParameterValue(nParam) = dVal
                                        Else
                                            osWorkingSystem.ParameterValue(nParam) = aoSystems(nWorkingSystem).ParameterValue(nParam)
                                        End If
                                    Next nParam

                                    ReDim Preserve aoFinal(nInner)
                                    aoFinal(nInner) = osWorkingSystem
                                    nInner += 1
                                    ' Once more than 100 copies are built in one pass, the method
                                    ' returns at once and aoSystems keeps what it held before this
                                    ' pass. A zero or negative step never passes the upper bound,
                                    ' so such a range ends here.
                                    If nInner > 100 Then
                                        Exit Sub
                                    End If

                                    decVal += CDec(adValsStep(i))
                                    dVal = CSng(decVal)
                                Loop While decVal <= CDec(adValsUpper(i))

                            Next nWorkingSystem

                            abIncludesRange(i) = False
                            Exit For
                        End If
                    Next i

                    bOuterLoop = False
                    For i = 0 To osBase.NumParameters - 1
                        bOuterLoop = bOuterLoop Or abIncludesRange(i)
                    Next i

                    ' aoFinal becomes the working set for the next pass.
                    aoSystems = aoFinal

                Loop While bOuterLoop
            Else
                ' Without ranges, the result is the single base object carrying the grid values.
                ReDim Preserve aoSystems(0)
                aoSystems(0) = osBase
            End If
        End If

    End Sub

    Private Function ValidateInput() As Boolean

        ' CInt rounds, so "-0.4" passes as 0 and "2.5" becomes 2. An empty box is rejected,
        ' since IsNumeric("") is False.
        If (Not IsNumeric(Trim(txtTolerance.Text))) OrElse CInt(txtTolerance.Text) < 0 Then
            MsgBox(ZenveLor.modLocalize.TL("The tolerance value needs to be a non-negative numeric value!"), MsgBoxStyle.Exclamation)
            Exit Function
        End If

        ' Reached only when the tolerance passes; otherwise the default False keeps the dialog
        ' open.
        ValidateInput = True

    End Function

    Private Sub DisplayParameters(ByVal sName As String)

        Dim oView As DataView
        Dim drowView As DataRowView
        Dim nIndex As Integer
        Dim oBase As ZenveLor.CSystemBase
        Dim sProgID As String

        oView = New DataView(mdtParameters)

        ' An empty name leaves both the grid and the table untouched.
        If Len(sName) = 0 Then
            Exit Sub
        End If

        tdbParameters.SetDataBinding(oView, "", True)

        sProgID = GetProgID(sName)
        oBase = CVotingEngineLib.CreateSystemObject(sProgID)

        mdtParameters.Clear()

        ' A proprietary system shows an empty grid, because its parameters are not listed.
        If oBase.Proprietary Then
            Exit Sub
        End If

        For nIndex = 0 To oBase.NumParameters - 1
            drowView = oView.AddNew()
            drowView("Parameter") = oBase.ParameterName(nIndex)
            drowView("Value") = oBase.ParameterValue(nIndex)
            drowView.EndEdit()
        Next nIndex

    End Sub

    ''' <summary>
    ''' Resolves a combo entry to a ProgID. A system name is looked up directly; otherwise each
    ''' system is tried through IsMeasurement, and the value it leaves in sProgID is used as the
    ''' key. Returns Nothing when nothing matches.
    ''' </summary>
    Private Function GetProgID(ByVal sName As String) As String
        Dim i As Integer
        Dim sProgID As String = Nothing
        Dim sKey As String

        'Is sName a System?
        If gcolAllSystems.Contains(sName) Then
            'Yes; Get the progid of the system
            Return CStr(gcolAllSystems.Item(sName))
        End If

        'no; sName is the name of a measurement; find out the system file name
        For i = 0 To gcolAllSystems.Count - 1
            sKey = CStr(gcolAllSystems.GetKey(i))
            If IsMeasurement(sKey, sName, sProgID, Nothing) Then
                'Found it
                Return CStr(gcolAllSystems.Item(sProgID))
            End If
        Next i

        'Not found
        Return Nothing

    End Function


End Class
