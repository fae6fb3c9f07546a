' Builds the source text of VB wrapper functions that expose an indicator through an SDKData call.
' It produces one wrapper, or a Long and a Short pair when the indicator's SeparateArrays flag is
' set. Callers take the shared instance from GetInstance, call Init with the indicator and ProgID,
' run GenerateWrapper, then read GetWrapper. Each wrapper has four parts: an attribute line built
' into msProperty, a function header, a body that fills a parameter array and calls SDKData, and
' End Function. All of it is appended to msCode. Building the body also stores the indicator's
' parameter info in _modIndicators.ParamsInfo under the ProgID, and the generated code reads it
' back by that key.
Imports ZenveLor
Imports VTLanguage110


Partial Public Class CCreateWrapper

    ''' <summary>
    ''' Start of the attribute placed above each generated function; GenerateEditorProperty appends
    ''' the name, ProgID, fixed arguments and the closing bracket.
    ''' </summary>
    Private Const EDITORPROP As String = "<Editor.COTLanguageFunctions(), Editor.CProperty("

    ' Private members
    Private moIndicator As CIndicatorBase
    Private msProperty As String
    ''' <summary>
    ''' Wrapped around each string literal written into the generated attribute and SDKData call.
    ''' </summary>
    Private msQuote As String
    Private msProgID As String
    ''' <summary>
    ''' Accumulated generated code. Init clears it and GenerateWrapper only appends, so a second
    ''' GenerateWrapper without Init adds the wrappers again.
    ''' </summary>
    Private msCode As String

#Region "Constructor"
    Private Shared moWrapper As CCreateWrapper

    Shared Function GetInstance() As CCreateWrapper
        Const sPROC As String = "GetInstance"

        Dim sNativeError As String = String.Empty

        Try
            ' Created on the first call; later calls return the same object, so state set by Init
            ' is shared by every caller.
            If moWrapper Is Nothing Then moWrapper = New CCreateWrapper()
            GetInstance = moWrapper
        Catch ex As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError)
        End Try
    End Function
#End Region

    ' Public Methods
    Sub Init(ByVal oIndicatorBase As CIndicatorBase, ByVal sProgId As String)
        Const sPROC As String = "Init"

        Dim sNativeError As String = String.Empty

        Try
            moIndicator = oIndicatorBase
            msProgID = sProgId
            ' This is the only place msCode is reset, so Init must precede each GenerateWrapper
            ' run.
            msCode = String.Empty
        Catch ex As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError)
        End Try
    End Sub
    Sub GenerateWrapper()
        Const sPROC As String = "GenerateWrapper"

        Dim sNativeError As String = String.Empty

        Try
            ' GenerateEditorProperty must run before each GenerateFunction, because
            ' GenerateFunction copies the current msProperty as its first line.
            If moIndicator.SeparateArrays = False Then
                ' only one wrapper
                GenerateEditorProperty(enuType.enuBoth)
                msCode = msCode & GenerateFunction(enuType.enuBoth)
            Else
                ' one wrapper each for Long and Short
                GenerateEditorProperty(enuType.enuLong)
                msCode = msCode & GenerateFunction(enuType.enuLong)
                ' Overwriting msProperty for the Short wrapper works because the Long function
                ' text has already been appended to msCode.
                GenerateEditorProperty(enuType.enuShort)
                msCode = msCode & GenerateFunction(enuType.enuShort)
            End If
        Catch ex As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError)
        End Try
    End Sub

    ' Public Properties
    ReadOnly Property GetWrapper() As String
        Get
            Const sPROC As String = "get_GetWrapper"

            Dim sNativeError As String = String.Empty

            Try
                GetWrapper = msCode
            Catch ex As Exception When modOTError.FilterNativeException( _
                    System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
                modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbNewLine & vbNewLine & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError)
            End Try
        End Get
    End Property

    ' Private Methods
    Private Sub GenerateEditorProperty(ByVal nType As enuType)
        ' generate attributes
        msProperty = EDITORPROP
        msProperty = msProperty & msQuote
        ' The attribute name comes from ShortName, while the function header uses Name.
        msProperty = msProperty & CIDE.ScriptNameFix(moIndicator.ShortName)

        If (nType = enuType.enuLong) Then
            msProperty = msProperty & "_Long"
        ElseIf (nType = enuType.enuShort) Then
            msProperty = msProperty & "_Short"
        ElseIf (nType = enuType.enuBoth) Then
            ' nothing to add
        End If

        ' For ProgID P and a Long wrapper named X, the arguments so far are X_Long, P, SDK and
        ' three empty strings, each quoted and separated by commas, ahead of the enum argument.
        msProperty = msProperty & msQuote & ", " & msQuote & msProgID & msQuote & ", " & msQuote & "SDK" & msQuote & ", " & msQuote & msQuote & ", " & msQuote & msQuote & ", " & msQuote & msQuote & ", "
        If (nType = enuType.enuBoth) Then
            ' The trailing " _" is a line continuation, so the attribute joins the header that
            ' GenerateFunction writes on the next line.
            msProperty = msProperty & "Editor.CProperty.enuLongsShorts.enuBoth)> _"
        ElseIf (nType = enuType.enuLong) Then
            msProperty = msProperty & "Editor.CProperty.enuLongsShorts.enuLong)> _"
        ElseIf (nType = enuType.enuShort) Then
            msProperty = msProperty & "Editor.CProperty.enuLongsShorts.enuShort)> _"
        End If

    End Sub
    Private Function GenerateFunctionHeader(ByVal nType As enuType) As String
        Dim nCounter As Integer
        Dim sName As String

        Dim sParamName As String = ""
        Select Case nType
            Case enuType.enuLong
                sParamName = "_Long"
            Case enuType.enuShort
                sParamName = "_Short"
            Case enuType.enuBoth
        End Select

        ' Example: a Long wrapper for indicator Avg with parameters Period (period type) and Src
        ' (string type) yields "Public Function SDK_Avg_Long(ByVal Period As Single, ByVal Src As
        ' String) As Single()", with names passed through ScriptNameFix.
        sName = "Public Function SDK_" & CIDE.ScriptNameFix(moIndicator.Name) & sParamName & "("
        If moIndicator.NumParameters > 0 Then
            For nCounter = 0 To moIndicator.NumParameters - 1
                sName = sName & "ByVal " & CIDE.ScriptNameFix(moIndicator.ParameterName(nCounter)) & " As " & GetParamType(moIndicator.ParameterType(nCounter)) & ", "
            Next
            ' Drops the final ", " after the last parameter; with zero parameters the loop is
            ' skipped and the header becomes "()".
            sName = Left(sName, sName.Length - 2)
        End If

        GenerateFunctionHeader = sName & ") As Single()"

    End Function
    Public Shared Function GetParamType(ByVal nType As enuParamType) As String
        Const sPROC As String = "GetParamType"

        Dim sNativeError As String = String.Empty

        Try
            Select Case nType
                ' Integer, Float, Boolean and Period become Single, and InitParams writes these to
                ' nValue; String and Enum go to sValue. Any other type returns an empty string,
                ' leaving "As " with no type in the header.
                Case enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeBoolean, enuParamType.enuParamTypePeriod
                    GetParamType = "Single"
                Case enuParamType.enuParamTypeString, enuParamType.enuParamTypeEnum
                    GetParamType = "String"
                Case Else
                    GetParamType = ""
            End Select
        Catch ex As Exception When modOTError.FilterNativeException( _
                System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, _
                ex.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError)
        End Try

    End Function
    Private Function GenerateFunctionBody(ByVal bLong As Boolean) As String
        Dim sFuncBody As String
        Const sPARAMS As String = "_SDKatParamInfo"

        sFuncBody = InitParams(sPARAMS)
        ' bLong is written as True or False, and both the Short and Both wrappers pass False. The
        ' indicator's raw Name is quoted here, while the header uses the ScriptNameFix form.
        sFuncBody = sFuncBody & "Return SDKData(" & msQuote & moIndicator.Name & msQuote & ", " & bLong & ", " & sPARAMS & ")"

        GenerateFunctionBody = sFuncBody
    End Function
    Private Function InitParams(ByVal sName As String) As String
        Dim sCode As String
        Dim uInfo() As _modIndicators.ParameterInfo
        Dim nCount As Integer
        Const sPARAMSINFO As String = "ParamsInfo"

        uInfo = CollectParamInfo()
        ' Side effect: rewrites the ProgID's ParamsInfo entry each time a body is built, so a
        ' Long/Short pair writes it twice.
        _modIndicators.ParamsInfo(msProgID) = uInfo

        Dim nNumParams As Integer
        nNumParams = moIndicator.NumParameters

        sCode = "Dim " & sName & "() As ParameterInfo" & vbNewLine
        ' With 3 parameters this emits "ReDim _SDKatParamInfo(3-1)", and the next line then
        ' assigns the stored array.
        sCode = sCode & "ReDim " & sName & "(" & nNumParams & "-1)" & vbNewLine
        sCode = sCode & sName & " = " & sPARAMSINFO & "(" & msQuote & msProgID & msQuote & ")" & vbNewLine

        ' uInfo is indexed up to NumParameters-1, so CollectParamInfo must return at least that
        ' many entries.
        For nCount = 0 To nNumParams - 1
            If uInfo(nCount).nType = _
                    enuParamType.enuParamTypeString OrElse _
                    uInfo(nCount).nType = _
                    enuParamType.enuParamTypeEnum Then
                sCode = sCode & sName & "(" & nCount & ").sValue = " & CIDE.ScriptNameFix(moIndicator.ParameterName(nCount)) & vbNewLine
            Else
                sCode = sCode & sName & "(" & nCount & ").nValue = " & CIDE.ScriptNameFix(moIndicator.ParameterName(nCount)) & vbNewLine
            End If
        Next

        InitParams = sCode
    End Function
    Private Function FinishUp() As String
        FinishUp = "End Function"
    End Function

    ' Private Generators
    Private Function GenerateFunction(ByVal nType As enuType) As String
        Dim bLong As Boolean
        bLong = False
        ' enuShort and enuBoth both leave bLong False.
        If nType = enuType.enuLong Then bLong = True

        Dim sFunc As String
        sFunc = msProperty & vbNewLine
        sFunc = sFunc & GenerateFunctionHeader(nType) & vbNewLine
        ' Only the first body line gets the tab; the later lines from InitParams have no indent.
        sFunc = sFunc & vbTab & GenerateFunctionBody(bLong) & vbNewLine
        sFunc = sFunc & FinishUp() & vbNewLine

        GenerateFunction = sFunc
    End Function

    Enum enuType
        enuLong
        enuShort
        enuBoth
    End Enum
End Class
