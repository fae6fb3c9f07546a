''' <summary>
''' What the script IDE's forms and wrappers share: the language library the editors read, the
''' debug switch and the check that keeps a script parameter the user has already set.
''' </summary>
Public Module modVBA

    ''' <summary>The script language library, relative to the program folder.</summary>
    Friend ReadOnly msLanguageDll() As String = {"\Dlls\VTLanguage110.dll"}

    Friend Const C_STR_EMPTY As String = ""

    ''' <summary>On: the IDE also lists the scripts of lists and strategies.</summary>
    Public gbDebug As Boolean

    ''' <summary>Why CParserUtils.GetPlotLineNames found a script's plot lines wrong.</summary>
    Friend Enum enumErrorFlag
        None
        InvalidInStop
        DuplicatdLineName
        MissingLineName
    End Enum

    ''' <summary>
    ''' True when oPlottable already has parameter nParamID under the name sName; a script's Param
    ''' call then leaves the value alone.
    ''' </summary>
    Friend Function IsParameterInitialized(ByVal nParamID As Integer, ByVal sName As String, ByVal oPlottable As CPlottableBase) As Boolean
        Return nParamID < oPlottable.NumParameters AndAlso String.Equals(oPlottable.ParameterName(nParamID), sName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Starts the error log this library writes to (044 calls it at its start).</summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        ZenveLor.modOTError.InitError(sPath, sLogFileName)
    End Sub

End Module
