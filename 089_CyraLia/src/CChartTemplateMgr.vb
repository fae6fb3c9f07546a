' Loads and keeps the chart templates from the ChartTemplates folder under the application path.
' Initialize scans that folder into a CDirectoryTree of .vtd files and creates one CChartTemplate
' per distinct file name, stored in mcolTemplates by name; templates a chart owns are registered
' apart in mcolCustomTemplates by ID. Every GetTemplate overload funnels into the nine-argument
' one, which can create a missing template, hands back the shared stored object, or resolves the
' reserved "(strategy)" name through the signal watch. AddTemplate, Duplicate and Delete keep the
' sorted list and the tree in step, the menu builders walk that tree, and VBA script notifications
' are forwarded to every stored template. Initialize must run before lookups, menus or strategy
' calls, since it sets the tree and signal watch they use.
Imports ZenveLor
Imports VTVBA110
Imports VelnoMex

''' <summary>
''' Exposed to COM under the ClassId and InterfaceId GUIDs below. Some members reach the manager
''' through the global goChartTemplateMgr rather than Me: the shared GetChartTemplate and the
''' fallback in GetStrategyTemplate.
''' </summary>
<Microsoft.VisualBasic.ComClass(CChartTemplateMgr.ClassId, CChartTemplateMgr.InterfaceId)> _
Public Class CChartTemplateMgr
    Implements ZenveLor.IChartTemplateManager
    Implements ZenveLor.IOTVBAScriptNotify
    Implements System.IDisposable

#Region " COM GUIDs "
    Public Const ClassId As String = "18A2303D-E1EE-4422-9B1C-C9DC0A78A39F"
    Public Const InterfaceId As String = "1B410752-ABB4-42D5-AA85-04CD8BA4CC08"
#End Region

    ''' <summary>
    ''' Because enuDefault takes Chart's value 0, Data continues from it as 1, so the values run
    ''' Chart 0, Data 1, ShapeFillAndBorder 2, FillColors 3, LineSize 4, GridLines 5, PriceScale 6,
    ''' RiskRating 7 and enuTrades 8.
    ''' </summary>
    Public Enum enuTemplateCategory
        Chart
        enuDefault = Chart
        Data
        ShapeFillAndBorder
        FillColors
        LineSize
        GridLines
        PriceScale
        RiskRating
        enuTrades
    End Enum

    ''' <summary>
    ''' EditOne is 0, EditAll 1, AskMeLater 2 and UpdateAll 3. The three EditChart aliases share
    ''' those values, so EditChartAsk equals AskMeLater and compares equal to it.
    ''' </summary>
    Public Enum enuEditChart
        EditOne
        EditAll
        AskMeLater
        UpdateAll
        EditChartAsk = AskMeLater
        EditChartCreateCustomTemplate = EditOne
        EditChartUpdateTemplate = UpdateAll
    End Enum

    ''' <summary>
    ''' Disposes every named template, then every custom template, leaving both lists empty and the
    ''' signal watch cleared, so GetStrategyTemplate cannot be used afterwards.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dim sError As String
        Dim colCustomTemplates As SortedList
        Dim oTemplate As CChartTemplate
        Dim e As System.Exception

        sError = String.Empty
        Try

            For Each oTemplate In mcolTemplates.Values
                oTemplate.Dispose()
            Next
            mcolTemplates = New SortedList

            ' The custom list is detached before it is enumerated. If a template's Dispose reaches
            ' RemoveCustomTemplate, the removal hits the new empty list instead of changing the
            ' collection the loop is walking.
            colCustomTemplates = mcolCustomTemplates
            mcolCustomTemplates = New SortedList
            For Each oTemplate In colCustomTemplates.Values
                oTemplate.Dispose()
            Next

            moSignalWatch = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            ' Reached only when FilterNativeException accepts the exception and fills sError with
            ' native details; otherwise it propagates to the caller. After logging, functions here
            ' fall out of the Try and return their type's default (Nothing, False or 0), the same
            ' pattern used by every handler below.
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds both lists from scratch, so calling it again drops the previously loaded template
    ''' objects without disposing them. It also stores the signal watch that strategy lookups need.
    ''' </summary>
    Public Sub Initialize(ByVal oSignalWatch As ZenveLor.IOTSignalWatch)
        Dim sError As String
        Dim sPath As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            ' The progress text is cleared again only at the end of the Try, so it stays set if
            ' loading fails.
            goProcess.ProcessMajor = "Loading ColorCharts"

            mcolTemplates = New SortedList
            mcolCustomTemplates = New SortedList

            moSignalWatch = oSignalWatch

            sPath = VelnoMex.modAppUtils.AppPath & "\ChartTemplates\"
            ' The root node is named after the folder itself (ChartTemplates), and Load(".vtd")
            ' fills the tree from that folder using the .vtd extension.
            moTemplateTree = New CDirectoryTree(Nothing, sPath, New System.IO.DirectoryInfo(sPath).Name, True)
            moTemplateTree.Load(".vtd")

            ' Templates are built with False for their delegate flag, then one UpdateDelegates
            ' call for the ColorCharts project follows once all of them exist.
            Call CreateTemplateObjects(moTemplateTree, False)

            goIDE.UpdateDelegates(enuVBACompileProject.enuCompileColorCharts)

            goProcess.ProcessMajor = ""


        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reserved name compared case-insensitively in GetTemplate; a request for "(Strategy)" routes
    ''' to GetStrategyTemplate unless a stored template has that exact key.
    ''' </summary>
    Friend STRATEGY_TEMPLATE As String = "(strategy)"
    ''' <summary>
    ''' Named templates keyed by CChartTemplate.Name. SortedList keeps keys ordered, which sets the
    ''' order of GetTemplateNames and of the notification fan-out.
    ''' </summary>
    Private mcolTemplates As New SortedList
    ''' <summary>
    ''' Custom templates keyed by their ID; filled only through AddCustomTemplate.
    ''' </summary>
    Private mcolCustomTemplates As New SortedList
    ''' <summary>
    ''' Name of the default template, not the object; DefaultTemplateObj looks it up on each call.
    ''' </summary>
    Private msDefaultTemplate As String = ""
    ''' <summary>
    ''' Manager-wide strategy flag. GetTemplate sets it True for the strategy name and False for a
    ''' named lookup without bStrategyTemplate; GetChartTemplate reloads it from the ini.
    ''' </summary>
    Private mbStrategyTemplate As Boolean
    ''' <summary>
    ''' Only stored and returned here; nothing in this class branches on it.
    ''' </summary>
    Private mnEditChartBehaviour As enuEditChart
    ''' <summary>
    ''' Set by the VBA notifier through VBAScriptNotifyUniqueID.
    ''' </summary>
    Private mnVBAScriptUniqueID As Integer = 0
    ''' <summary>
    ''' Null until Initialize and after Dispose; GetStrategyTemplate calls it without a check.
    ''' </summary>
    Private moSignalWatch As ZenveLor.IOTSignalWatch
    ''' <summary>
    ''' Root of the ChartTemplates folder tree; each file node carries its CChartTemplate via
    ''' SetData.
    ''' </summary>
    Private moTemplateTree As CDirectoryTree

    ''' <summary>
    ''' Returns Nothing before Initialize has run.
    ''' </summary>
    Public ReadOnly Property TemplateTree() As CDirectoryTree
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return moTemplateTree

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds the whole menu from the template tree, ticking the entry whose name matches
    ''' sCurrentTemplate.
    ''' </summary>
    Public Sub InitContextMenu(ByVal oContextMenu As System.Windows.Forms.ContextMenu, ByVal sCurrentTemplate As String, ByVal delMenuEventHandler As System.EventHandler)
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            Call CreateTemplateContextMenu(oContextMenu, moTemplateTree, sCurrentTemplate, delMenuEventHandler)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the context menu, then adds one entry per tree item in tree order. For example, with
    ''' a root holding Stocks\Daily, Stocks\Weekly and Intraday and a current template of "daily",
    ''' the menu shows a Stocks submenu with Daily ticked and Weekly, followed by Intraday.
    ''' </summary>
    Private Sub CreateTemplateContextMenu(ByVal oContextMenu As System.Windows.Forms.ContextMenu, ByVal oTemplateTree As CDirectoryTree, ByVal sCurrentTemplate As String, ByVal delMenuEventHandler As System.EventHandler)
        Dim nCount As Integer
        Dim oMenuItem As MenuItem

        oContextMenu.MenuItems.Clear()
        For nCount = 0 To oTemplateTree.NumItems - 1
            If oTemplateTree.Item(nCount).IsDirectory Then
                ' NumItems is used as a Boolean, so any non-zero count is true; empty folders get
                ' no submenu.
                If oTemplateTree.Item(nCount).NumItems Then
                    ' Folder entries get no click handler; only template leaves raise
                    ' delMenuEventHandler.
                    oMenuItem = oContextMenu.MenuItems.Add(oTemplateTree.Item(nCount).Name)
                    ' oMenuItem is a MenuItem, so this recursion resolves to the overload below,
                    ' which appends without clearing.
                    Call CreateTemplateContextMenu(oMenuItem, oTemplateTree.Item(nCount), sCurrentTemplate, delMenuEventHandler)
                End If
            Else
                oMenuItem = oContextMenu.MenuItems.Add(oTemplateTree.Item(nCount).Name, delMenuEventHandler)
                ' Text comparison ignores case, so "Daily" is ticked for a current template of
                ' "daily".
                oMenuItem.Checked = (StrComp(oTemplateTree.Item(nCount).Name, sCurrentTemplate, CompareMethod.Text) = 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same walk as the ContextMenu overload, but it appends to a submenu and does not clear it
    ''' first; it also recurses into itself for nested folders.
    ''' </summary>
    Private Sub CreateTemplateContextMenu(ByVal oMenu As System.Windows.Forms.MenuItem, ByVal oTemplateTree As CDirectoryTree, ByVal sCurrentTemplate As String, ByVal delMenuEventHandler As System.EventHandler)
        Dim nCount As Integer
        Dim oMenuItem As MenuItem

        For nCount = 0 To oTemplateTree.NumItems - 1
            If oTemplateTree.Item(nCount).IsDirectory Then
                If oTemplateTree.Item(nCount).NumItems Then
                    oMenuItem = oMenu.MenuItems.Add(oTemplateTree.Item(nCount).Name)
                    Call CreateTemplateContextMenu(oMenuItem, oTemplateTree.Item(nCount), sCurrentTemplate, delMenuEventHandler)
                End If
            Else
                oMenuItem = oMenu.MenuItems.Add(oTemplateTree.Item(nCount).Name, delMenuEventHandler)
                oMenuItem.Checked = (StrComp(oTemplateTree.Item(nCount).Name, sCurrentTemplate, CompareMethod.Text) = 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns only the stored name; the template need not be loaded.
    ''' </summary>
    Public Function GetDefaultTemplate() As String Implements ZenveLor.IChartTemplateManager.GetDefaultTemplate
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            Return msDefaultTemplate

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills asNames with all named template keys in the list's sorted order and returns how many
    ''' there are; custom templates are not included.
    ''' </summary>
    Public Function GetTemplateNames(ByRef asNames As String()) As Integer Implements ZenveLor.IChartTemplateManager.GetTemplateNames

        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty

        Try

            ' With no templates the bound is -1, which gives a zero-length array and a return of
            ' 0.
            ReDim asNames(mcolTemplates.Count - 1)
            mcolTemplates.Keys.CopyTo(asNames, 0)

            Return mcolTemplates.Count

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' COM/interface entry point; forwards to the two-argument GetTemplate with no strategy
    ''' context.
    ''' </summary>
    Public Function GetTemplateEx(ByVal sName As String, ByVal bCreateIfMissing As Boolean) As ZenveLor.IChartTemplate Implements ZenveLor.IChartTemplateManager.GetTemplate
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty

        Try

            Return GetTemplate(sName, bCreateIfMissing)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Lookup without strategy intent: bStrategyTemplate is False, so a named hit resets the
    ''' manager's strategy flag.
    ''' </summary>
    Public Function GetTemplate(ByVal sName As String, ByVal bCreateIfMissing As Boolean) As CChartTemplate

        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty

        Try

            Return GetTemplate(sName, bCreateIfMissing, False, Nothing, Nothing, Nothing, CType(0, enuSymbolType), CType(0, enuPeriodicity), 0)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Passing bStrategyTemplate True keeps the manager's strategy flag on after a named hit; the
    ''' symbol context stays empty.
    ''' </summary>
    Public Function GetTemplate(ByVal sName As String, ByVal bCreateIfMissing As Boolean, ByVal bStrategyTemplate As Boolean) As CChartTemplate

        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty

        Try

            Return GetTemplate(sName, bCreateIfMissing, bStrategyTemplate, Nothing, Nothing, Nothing, CType(0, enuSymbolType), CType(0, enuPeriodicity), 0)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function


    ''' <summary>
    ''' Resolves a name in three steps: it can first create a missing file template, then return the
    ''' stored object, and otherwise treat the reserved strategy name as a request for the current
    ''' order's template. Any other unknown name returns Nothing.
    ''' </summary>
    Public Function GetTemplate(ByVal sName As String, ByVal bCreateIfMissing As Boolean, ByVal bStrategyTemplate As Boolean, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CChartTemplate
        Dim sPath As String
        Dim oTemplate As CChartTemplate
        Dim sError As String
        Dim e As System.Exception


        sError = String.Empty
        Try

            ' A created template always lands in the ChartTemplates root. Because creation runs
            ' before the strategy check, a call with bCreateIfMissing True and the "(strategy)"
            ' name creates and returns a file template of that name.
            If bCreateIfMissing And (Not (mcolTemplates.ContainsKey(sName))) Then
                sPath = VelnoMex.modAppUtils.AppPath & "\ChartTemplates\" & sName & ".vtd"

                oTemplate = New CChartTemplate
                Call oTemplate.Initialize(sPath, sName, "Ini", True)

                ' The folder passed is the root, so the new node sits at the top of the tree
                ' beside existing files.
                Call AddTemplate(System.IO.Path.GetDirectoryName(sPath), oTemplate)

            End If

            If mcolTemplates.ContainsKey(sName) Then
                ' Stored templates are shared instances, so the StrategyTemplate flag set next
                ' overrides whatever an earlier GetStrategyTemplate left on the same object.
                oTemplate = mcolTemplates.Item(sName)

                oTemplate.StrategyTemplate = False

                ' The manager flag is only cleared here, never set, so passing True leaves it
                ' unchanged.
                If bStrategyTemplate = False Then
                    mbStrategyTemplate = False
                End If

                Return oTemplate

            ElseIf String.Compare(sName, STRATEGY_TEMPLATE, True) = 0 Then
                mbStrategyTemplate = True

                Return GetStrategyTemplate(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

            Else
                Return Nothing

            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Asks the signal watch for the current order's details; the last argument comes back as the
    ''' template name to use. A loaded template of that name is returned with StrategyTemplate True;
    ''' otherwise the global manager's default template is used.
    ''' </summary>
    Public Function GetStrategyTemplate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CChartTemplate
        Dim oTemplate As CChartTemplate
        Dim sPath As String = ""
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            ' sPath starts empty, so if it is not filled, the lookup below misses and the default
            ' template is used.
            moSignalWatch.CurrentOrderDetails(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, Nothing, Nothing, Nothing, Nothing, Nothing, sPath)

            If mcolTemplates.ContainsKey(sPath) Then
                oTemplate = mcolTemplates.Item(sPath)
                oTemplate.StrategyTemplate = True

                Return oTemplate

            Else
                ' DefaultTemplateObj(True) looks up the default name without clearing the strategy
                ' flag; it returns Nothing when that name is not loaded, and the property set on
                ' the next line then throws.
                oTemplate = goChartTemplateMgr.DefaultTemplateObj(True)
                oTemplate.StrategyTemplate = True

                Return oTemplate

            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds a standalone template named "Custom" from sTable, the name ValidTemplateName
    ''' reserves. The result is not stored in either list; AddCustomTemplate registers it.
    ''' </summary>
    Public Function CreateCustomTemplate(ByVal sPath As String, ByVal sTable As String) As CChartTemplate
        Dim oTemplate As CChartTemplate

        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            oTemplate = New CChartTemplate
            Call oTemplate.Initialize(sPath, "Custom", sTable, True)
            Call oTemplate.SetToCustom()

            Return oTemplate

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Keys by template ID. SortedList.Add throws on a duplicate ID, and the throw is not caught
    ''' here.
    ''' </summary>
    Friend Sub AddCustomTemplate(ByVal oTemplate As CChartTemplate)

        If (Not (mcolCustomTemplates Is Nothing)) And (Not (oTemplate Is Nothing)) Then
            Call mcolCustomTemplates.Add(oTemplate.ID, oTemplate)
        End If
    End Sub

    ''' <summary>
    ''' A template whose ID is not registered is ignored.
    ''' </summary>
    Friend Sub RemoveCustomTemplate(ByVal oTemplate As CChartTemplate)

        If (Not (mcolCustomTemplates Is Nothing)) AndAlso (Not (oTemplate Is Nothing)) Then
            If mcolCustomTemplates.ContainsKey(oTemplate.ID) Then
                mcolCustomTemplates.Remove(oTemplate.ID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The setter stores any string without checking that such a template is loaded.
    ''' </summary>
    Public Property DefaultTemplate() As String
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return msDefaultTemplate

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
        Set(ByVal sDefaultTemplate As String)
            msDefaultTemplate = sDefaultTemplate
        End Set
    End Property

    ''' <summary>
    ''' Looks up the default name without creating it, so it returns Nothing when that template is
    ''' not in mcolTemplates; the lookup clears the manager's strategy flag.
    ''' </summary>
    Public ReadOnly Property DefaultTemplateObj() As CChartTemplate
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return GetTemplate(msDefaultTemplate, False)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same lookup, but passing True keeps the manager's strategy flag set.
    ''' </summary>
    Public ReadOnly Property DefaultTemplateObj(ByVal bStrategyTemplate As Boolean) As CChartTemplate
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return GetTemplate(msDefaultTemplate, False, bStrategyTemplate)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Manager-wide flag, separate from the StrategyTemplate flag on each CChartTemplate.
    ''' </summary>
    Public Property StrategyTemplate() As Boolean
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return mbStrategyTemplate

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
        Set(ByVal bStrategyTemplate As Boolean)
            mbStrategyTemplate = bStrategyTemplate
        End Set
    End Property

    ''' <summary>
    ''' Shows the manage-templates dialog modally for this manager and disposes it once the dialog
    ''' closes.
    ''' </summary>
    Public Sub Edit(ByVal sSettingsPath As String, ByVal nMode As enuMode)

        Dim oDialog As frmManageTemplates
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            oDialog = New frmManageTemplates
            oDialog.Initialize(Me, sSettingsPath, nMode)

            Call oDialog.ShowDialog()

            oDialog.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing template shows a translated warning and returns without opening the dialog.
    ''' </summary>
    Public Sub EditTemplate(ByVal oTemplate As CChartTemplate, ByVal sSettingsPath As String, ByVal nCategory As enuTemplateCategory, ByVal nMode As enuMode)
        Dim oForm As frmChartOptions
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            If oTemplate Is Nothing Then
                Call MsgBox(TL("No template specified. Select a template first!"), MsgBoxStyle.Exclamation, TL("Template is Nothing"))
                Exit Sub

            End If

            goMouse.Busy()

            oForm = New frmChartOptions
            Call oForm.Init(Me, oTemplate, sSettingsPath, nCategory, nMode)

            ' The busy cursor covers only the form's Init; it is released before the modal dialog
            ' opens.
            goMouse.Done()

            Call oForm.ShowDialog()

            Call oForm.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Saves a clone of oTemplate as sCopyToFile.vtd in the same folder as the source, or in the
    ''' root folder when the source has no path or is a chart's own (custom) template, kept in the
    ''' profile. For example, ...\ChartTemplates\Stocks\Daily.vtd copied as "Weekly" gives
    ''' ...\ChartTemplates\Stocks\Weekly.vtd.
    ''' </summary>
    Public Sub Duplicate(ByVal oTemplate As CChartTemplate, ByVal sCopyToFile As String)
        Dim oNewTemplate As CChartTemplate
        Dim sPath As String
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            ' The clone, not oTemplate, becomes the new stored template; the source stays
            ' registered under its own name.
            oNewTemplate = oTemplate.Clone

            If oTemplate.Path.Length > 0 AndAlso Not oTemplate.Custom Then
                sPath = System.IO.Path.GetDirectoryName(oTemplate.Path)
            Else
                sPath = VelnoMex.modAppUtils.AppPath & "\ChartTemplates"
            End If

            sPath = System.IO.Path.Combine(sPath, sCopyToFile & ".vtd")
            Call oNewTemplate.SaveAs(sPath, "Ini")
            ' The clone is keyed by its Name; if that key is already loaded, SortedList.Add throws
            ' after SaveAs has already written the file.
            Call AddTemplate(System.IO.Path.GetDirectoryName(sPath), oNewTemplate)

            ' The source template's scripts are saved under the new name before everything is
            ' recompiled, then the source is refreshed.
            Call oTemplate.SaveScripts(sCopyToFile)
            Call goIDE.CompileAll(False, False)

            Call oTemplate.Refresh()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unknown names return quietly. Otherwise the template leaves the list, then the tree, then
    ''' its file is deleted.
    ''' </summary>
    Public Sub Delete(ByVal sName As String)
        Dim oTemplate As CChartTemplate
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            If Not (mcolTemplates.Contains(sName)) Then
                Exit Sub

            End If

            oTemplate = mcolTemplates.Item(sName)
            ' Memory is updated before the file is deleted, so if File.Delete fails the template
            ' vanishes now but is reloaded by the next Initialize.
            mcolTemplates.Remove(sName)
            moTemplateTree.Remove(System.IO.Path.GetDirectoryName(oTemplate.Path), sName)

            Call System.IO.File.Delete(oTemplate.Path)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the list and tree in step: each added template gets a key in mcolTemplates and a node
    ''' under sPath that carries it.
    ''' </summary>
    Private Sub AddTemplate(ByVal sPath As String, ByVal oTemplate As CChartTemplate)
        Dim oItem As CDirectoryTree

        ' SortedList.Add throws on a duplicate name, before the tree is touched.
        mcolTemplates.Add(oTemplate.Name, oTemplate)
        oItem = moTemplateTree.Add(sPath, oTemplate.Name, False)
        oItem.SetData(oTemplate)
    End Sub

    ''' <summary>
    ''' Returns True when sName can become a new template file; otherwise it returns False with the
    ''' reason in sErrorMessage.
    ''' </summary>
    Public Function ValidTemplateName(ByVal sName As String, ByRef sErrorMessage As String) As Boolean
        Dim sError As String
        Dim sFile As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            ' "Custom" in any case is refused because CreateCustomTemplate uses that name.
            If String.Compare(sName, "Custom", True) = 0 Then
                sErrorMessage = "Custom is a reserved template name"
                Return False

            End If

            sFile = VelnoMex.modAppUtils.AppPath & "\ChartTemplates\" & sName & ".vtd"

            ' The check runs against a path in the ChartTemplates root, where GetTemplate also
            ' creates missing templates.
            Return VelnoMex.modAppUtils.ValidFileName(sName, sFile, sErrorMessage)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Only stores and returns the chosen behaviour.
    ''' </summary>
    Public Property EditChartBehaviour() As enuEditChart
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return mnEditChartBehaviour

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
        Set(ByVal nEditChartBehaviour As enuEditChart)
            mnEditChartBehaviour = nEditChartBehaviour
        End Set
    End Property

    ''' <summary>
    ''' Shared helper that returns the global manager's default template, with the strategy flag
    ''' reloaded from the ini file. It returns Nothing when no manager exists or no default name is
    ''' set.
    ''' </summary>
    Public Shared Function GetChartTemplate() As CChartTemplate
        Dim oTemplate As CChartTemplate
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            If Not (goChartTemplateMgr Is Nothing) Then
                If goGlobals IsNot Nothing Then
                    If goGlobals.goIni IsNot Nothing Then
                        ' Reads key StrategyTemplate in section ChartTemplate, defaulting to
                        ' False, and writes it to the manager flag before the default lookup uses
                        ' it.
                        goChartTemplateMgr.StrategyTemplate = goGlobals.goIni.LoadData("ChartTemplate", "StrategyTemplate", False)

                    End If
                End If

                If oTemplate Is Nothing Then
                    If Len(goChartTemplateMgr.DefaultTemplate) > 0 Then
                        ' If the default name is not loaded this returns Nothing and the next line
                        ' throws.
                        oTemplate = goChartTemplateMgr.DefaultTemplateObj(goChartTemplateMgr.StrategyTemplate)
                        oTemplate.StrategyTemplate = goChartTemplateMgr.StrategyTemplate

                    End If
                End If

            End If

            Return oTemplate

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first walk that creates one template per file node, attaches it to the node and stores
    ''' it by name.
    ''' </summary>
    Private Sub CreateTemplateObjects(ByVal oRoot As CDirectoryTree, ByVal bUpdateDelegates As Boolean)
        Dim nCount As Integer
        Dim oTemplate As CChartTemplate

        For nCount = 0 To oRoot.NumItems - 1
            If oRoot.Item(nCount).IsDirectory Then
                Call CreateTemplateObjects(oRoot.Item(nCount), bUpdateDelegates)
            Else
                ' The first file of a name wins: with Stocks\Daily.vtd and Futures\Daily.vtd, only
                ' the one met first in tree order gets a template object and node data.
                If Not (mcolTemplates.Contains(oRoot.Item(nCount).Name)) Then
                    oTemplate = New CChartTemplate(oRoot.Item(nCount).FullPath, oRoot.Item(nCount).Name, "Ini", bUpdateDelegates)
                    oRoot.Item(nCount).SetData(oTemplate)
                    mcolTemplates.Add(oTemplate.Name, oTemplate)

                End If
            End If
        Next
    End Sub

#Region " VBA Script Notify "
    ''' <summary>
    ''' Fixed name reported to the VBA script notifier.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyName() As String Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return "CChartTemplateMgr"

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Stored for the notifier; this class does not read it.
    ''' </summary>
    Public Property VBAScriptNotifyUniqueID() As Integer Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return mnVBAScriptUniqueID

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
        Set(ByVal nVBAScriptUniqueID As Integer)
            mnVBAScriptUniqueID = nVBAScriptUniqueID
        End Set
    End Property

    ''' <summary>
    ''' Always reports medium priority.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Dim sError As String
            Dim e As System.Exception

            sError = String.Empty
            Try

                Return enumNotifyPriority.enuMedium

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                e = ex
                Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Forwards the deletion to every named template, in key order, then to every custom template,
    ''' in ID order; each stored template is called through IOTVBAScriptNotify.
    ''' </summary>
    Public Overridable Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String) Implements ZenveLor.IOTVBAScriptNotify.VBAScriptDeleted
        Dim nCount As Integer
        Dim oUpdate As IOTVBAScriptNotify
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            For nCount = 0 To mcolTemplates.Count - 1
                oUpdate = mcolTemplates.GetByIndex(nCount)
                Call oUpdate.VBAScriptDeleted(nType, sProgID)
            Next
            For nCount = 0 To mcolCustomTemplates.Count - 1
                oUpdate = mcolCustomTemplates.GetByIndex(nCount)
                Call oUpdate.VBAScriptDeleted(nType, sProgID)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same fan-out as VBAScriptDeleted; the type and ProgID arrays are handed on unchanged.
    ''' </summary>
    Public Overridable Sub VBAScriptChanged(ByRef anType() As ZenveLor.enumVBAScriptType, ByRef asProgID() As String) Implements ZenveLor.IOTVBAScriptNotify.VBAScriptChanged
        Dim nCount As Integer
        Dim oUpdate As IOTVBAScriptNotify
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            For nCount = 0 To mcolTemplates.Count - 1
                oUpdate = mcolTemplates.GetByIndex(nCount)
                Call oUpdate.VBAScriptChanged(anType, asProgID)
            Next
            For nCount = 0 To mcolCustomTemplates.Count - 1
                oUpdate = mcolCustomTemplates.GetByIndex(nCount)
                Call oUpdate.VBAScriptChanged(anType, asProgID)
            Next

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Ends a change round on every template, named ones first, then custom ones.
    ''' </summary>
    Public Overridable Sub VBAScriptChangedFinalCall() Implements ZenveLor.IOTVBAScriptNotify.VBAScriptChangedFinalCall
        Dim nCount As Integer
        Dim oUpdate As IOTVBAScriptNotify
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

            For nCount = 0 To mcolTemplates.Count - 1
                oUpdate = mcolTemplates.GetByIndex(nCount)
                Call oUpdate.VBAScriptChangedFinalCall()
            Next
            For nCount = 0 To mcolCustomTemplates.Count - 1
                oUpdate = mcolCustomTemplates.GetByIndex(nCount)
                Call oUpdate.VBAScriptChangedFinalCall()
            Next

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Takes no action when delegates are updated.
    ''' </summary>
    Public Sub DelegatesUpdated(ByVal nType As enuVBACompileProject) Implements ZenveLor.IOTVBAScriptNotify.DelegatesUpdated
        Dim sError As String
        Dim e As System.Exception

        sError = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            e = ex
            Call modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sError, False)
        End Try
    End Sub
#End Region

End Class
