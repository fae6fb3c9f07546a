' Turns a trade plan's VBA conditions into scripts kept under a key made from the strategy name
' and block ID, compiles them, and answers the script engine's notifications for this block.
' CompilePlan clears that key's script directory, saves one script for each VBA order or virtual
' condition, compiles the trade-plan project, and reports compiler messages as an error string.
' CalculateFulcrumPosition runs two float scripts to fill long and short position arrays. When
' indicator scripts change or another project's delegates are updated, the notification overrides
' reload the SDK collections and re-prepare VBA stops for the template's long and short plans.
' Each override sends native exceptions through a filter that logs them.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization
Imports ZenveLor
Imports VelnoMex
Imports VTIndi110
Imports VTVBA110

Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements ISerializable

    ''' <summary>
    ''' States a signal can be in, with the four long states (1 to 4) mirrored by the four short
    ''' states (5 to 8).
    ''' </summary>
    Private Enum enuSignalState
        None = 0
        InLong = 1
        PendingLong = 2
        PendingExitLong = 3
        ReEntryLong = 4
        InShort = 5
        PendingShort = 6
        PendingExitShort = 7
        ReEntryShort = 8
    End Enum

    ''' <summary>
    ''' Returns True when the plan is Nothing, has no steps, has no VBA conditions, or compiles with
    ''' no message. It returns False and fills sErrorMsg only when the compiler reports something.
    ''' </summary>
    Private Function CompilePlan(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oTradePlan As ITradePlan, ByRef sErrorMsg As String) As Boolean
        Dim bGotAVBACondition As Boolean
        Dim sFunctionName As String
        Dim i As Integer
        Dim j As Integer
        Dim oCondition As ITradeCondition
        Dim tError() As CIDE.VBAErrorMsg
        Dim sMsg As String
        Dim oStep As ITradeStep
        Dim sVBAKey As String

        ' Clears scripts left by an earlier compile of this block, so the project holds only this
        ' plan's conditions.
        DeleteAllVBAFiles(sStrategyName, sBlockID)

        sVBAKey = VBAKey(sStrategyName, sBlockID)

        If Not oTradePlan Is Nothing Then
            If oTradePlan.Steps.Count > 0 Then
                For j = 0 To oTradePlan.Steps.Count - 1
                    oStep = oTradePlan.Steps.Item(j)
                    For i = 0 To oStep.Conditions.Count - 1
                        oCondition = oStep.Conditions.Item(i)
                        ' Only order and virtual conditions whose virtual type is VBA become
                        ' scripts. With key "_S_B", step 1 and condition 2 are saved under
                        ' ScriptNameFix("_S_B_1_2").
                        If oCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder Or _
                           oCondition.ConditionType = ITradeCondition.enuConditionType.enuVirtual Then
                            If oCondition.VirtualType = ITradeCondition.enuVirtualType.enuVBA Then
                                sFunctionName = GetFunctionName(sVBAKey, j, i)
                                SaveScript(sVBAKey, sFunctionName, oCondition.VBARule)
                                bGotAVBACondition = True
                            End If
                        End If
                    Next i
                Next j
            End If
        End If

        ' The compiler runs only if at least one script was saved.
        If bGotAVBACondition Then
            CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileTradePlans, sVBAKey, False, False, False, False, Date.MinValue, sMsg)
            ' A Nothing or whitespace-only message counts as success.
            If Not sMsg Is Nothing Then
                If sMsg.Trim.Length > 0 Then
                    tError = CIDE.GetFailedFileVBAErrorMsg(sMsg)
                    ' The failing scripts are deleted before returning. This path returns early
                    ' and skips the directory clean-up below.
                    CIDE.DeleteFailedScripts(tError, enumVBAScriptType.enuTradePlans, sVBAKey)
                    sErrorMsg = CIDE.ConvertErrorMsgIntoString(tError, False, True, "Trade Plans")
                    Return False
                End If
            End If
        End If

        ' After a successful compile the script sources for this key are removed again.
        DeleteAllVBAFiles(sStrategyName, sBlockID)

        Return True

    End Function


    ''' <summary>
    ''' Deletes every file in this strategy and block's trade-plan script directory. A missing
    ''' directory is skipped, not treated as an error.
    ''' </summary>
    Private Sub DeleteAllVBAFiles(ByVal sStrategyName As String, ByVal sBlockID As String)

        Dim sKey As String
        Dim sPath As String
        Dim DI As IO.DirectoryInfo

        sKey = VBAKey(sStrategyName, sBlockID)
        sPath = AppPath() & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuTradePlans, sKey)

        DI = New IO.DirectoryInfo(sPath)

        If DI.Exists Then
            CIDE.DeleteAllVBAFiles(sPath, "*", True)
        End If

    End Sub


    ''' <summary>
    ''' The empty key points at the trade-plan script root, so this recursively removes the scripts
    ''' of every strategy and block.
    ''' </summary>
    Private Sub CleanVBADirectory()

        Dim sPath As String
        Dim DI As IO.DirectoryInfo

        sPath = AppPath() & "\VBA" & CIDE.GetScriptDirectory(enumVBAScriptType.enuTradePlans, "")

        DI = New IO.DirectoryInfo(sPath)

        If DI.Exists Then
            DI.Delete(True)
        End If

    End Sub


#Region "VBA"

    ''' <summary>
    ''' Joins the VBA key with the zero-based step and condition indexes, separated by underscores.
    ''' </summary>
    Private Function GetFunctionName(ByVal sVBAKey As String, ByVal nStep As Integer, ByVal nCondition As Integer) As String

        Return CIDE.ScriptNameFix(sVBAKey & "_" & nStep & "_" & nCondition).Trim

    End Function

    Private Sub SaveScript(ByVal sVBAKey As String, ByVal sFunction As String, ByVal sScript As String)

        ' Line breaks become spaces so the rule is a single expression. "Return" is added unless
        ' the text already starts with it, compared case-insensitively, so "Close > Open" becomes
        ' "Return Close > Open".
        sScript = sScript.Replace(vbCrLf, " ").Trim
        If InStr(sScript, "Return", CompareMethod.Text) <> 1 Then
            sScript = "Return " & sScript
        End If

        CIDE.SaveScript(enumVBAScriptType.enuTradePlans, sVBAKey, sFunction, sScript, True)

    End Sub

    ''' <summary>
    ''' Strategy "S" and block "B" give "_S_B". CompilePlan and DeleteAllVBAFiles both derive the
    ''' directory and script names from this key.
    ''' </summary>
    Private Function VBAKey(ByVal sStrategyName As String, ByVal sBlockID As String) As String
        Return "_" & sStrategyName & "_" & sBlockID
    End Function

#End Region


#Region "Implementing Getting the Fulcrum Position of each Trade Plan"

    ''' <summary>
    ''' Runs the scripts named "&lt;strategy&gt;_&lt;uniqueID&gt;_PositionLong" and
    ''' "..._PositionShort" on the same data and indicator library, writing into the two arrays.
    ''' Each flag records whether its script returned data, and the result is True if either did.
    ''' Each script object is disposed before the next is created.
    ''' </summary>
    Friend Function CalculateFulcrumPosition(ByVal sStrategyName As String, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByRef afPositionLong() As Single, ByRef afPositionShort() As Single, ByRef bLongPosition As Boolean, ByRef bShortPosition As Boolean) As Boolean
        Dim sFuncName As String
        Dim oIndi As New CIndicatorLib
        Dim VBAScript As CVBAFuncFloat

        sFuncName = CIDE.ScriptNameFix(sStrategyName & "_" & sUniqueID & "_PositionLong")
        VBAScript = New CVBAFuncFloat(sFuncName)
        bLongPosition = VBAScript.GetFloatData(oDP, oIndi, afPositionLong)
        VBAScript.Dispose()

        sFuncName = CIDE.ScriptNameFix(sStrategyName & "_" & sUniqueID & "_PositionShort")
        VBAScript = New CVBAFuncFloat(sFuncName)
        bShortPosition = VBAScript.GetFloatData(oDP, oIndi, afPositionShort)
        VBAScript.Dispose()

        Return bLongPosition Or bShortPosition

    End Function

#End Region

#Region "VBAScriptNotify"

    ''' <summary>
    ''' Reports the block's name to the script engine. After a filtered exception is logged, the
    ''' getter falls through and returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Dim sNativeExceptionInformation As String = String.Empty

            Try
                Return Name()
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Fixed priority this block uses for script notifications.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As ZenveLor.enumNotifyPriority
        Get
            Dim sNativeExceptionInformation As String = String.Empty

            Try
                Return enumNotifyPriority.enuHighest2
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only deleted indicator scripts matter, and only once a strategy path is set.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String)
        Dim sNativeExceptionInformation As String = String.Empty

        Try
            If nType <> enumVBAScriptType.enuIndicator Then Exit Sub
            If msStrategyPath Is Nothing Then Exit Sub

            'now reload the indicator library because the project has been reloaded, 
            'so the pointers to the function no longer are valid. 
            moTradePlanMgr.UpdateSDKCollections()
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the changed types and stops at the first indicator entry, because a single indicator
    ''' change is enough to trigger a reload.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As ZenveLor.enumVBAScriptType, ByRef asProgID() As String)
        Dim sNativeExceptionInformation As String = String.Empty
        Dim i As Integer
        Dim bUpdateDelegates As Boolean

        Try
            If msStrategyPath Is Nothing Then
                Exit Sub
            End If

            For i = 0 To anType.Length - 1
                If CInt(anType.GetValue(i)) = CInt(enumVBAScriptType.enuIndicator) Then
                    bUpdateDelegates = True
                    Exit For
                End If

            Next

            ' Stops are prepared only after the collections are reloaded, so they bind to the new
            ' function pointers. Nothing happens while no template is loaded.
            If bUpdateDelegates Then
                'now reload the indicator library because the project has been reloaded, 
                'so the pointers to the function no longer are valid. 
                moTradePlanMgr.UpdateSDKCollections()

                If moTemplate IsNot Nothing Then
                    PrepareVBAStops(moTemplate.LongPlan)
                    PrepareVBAStops(moTemplate.ShortPlan)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
        End Try
    End Sub

    ''' <summary>
    ''' The try block is empty, so this final notification does nothing for this block.
    ''' </summary>
    Public Overrides Sub VBAScriptChangedFinalCall()
        Dim sNativeExceptionInformation As String = String.Empty

        Try
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
        End Try
    End Sub

    ''' <summary>
    ''' Updates to the alert, trade-plan and setup projects are ignored. Any other project type
    ''' re-prepares the VBA stops of both plans.
    ''' </summary>
    Public Overrides Sub DelegatesUpdated(ByVal nType As ZenveLor.enuVBACompileProject)
        Dim sNativeExceptionInformation As String = String.Empty

        Try
            If (nType = enuVBACompileProject.enuCompileAlerts) Then Exit Sub
            If (nType = enuVBACompileProject.enuCompileTradePlans) Then Exit Sub
            If (nType = enuVBACompileProject.enuCompileSetups) Then Exit Sub
            If (nType = enuVBACompileProject.enuCompileTradePlans) Then Exit Sub

            If moTemplate IsNot Nothing Then
                PrepareVBAStops(moTemplate.LongPlan)
                PrepareVBAStops(moTemplate.ShortPlan)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
        End Try
    End Sub

#End Region

#Region "Options Usage"

    ''' <summary>
    ''' True only when the template targets options. If a filtered exception is logged, the function
    ''' falls through and returns False.
    ''' </summary>
    Public Overrides Function UsesOptions() As Boolean
        Dim sNativeExceptionInformation As String = String.Empty

        Try
            Return moTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInformation) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInformation, False)
        End Try
    End Function

#End Region

End Class
