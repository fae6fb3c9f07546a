''' <summary>
''' Names and constants shared across this project.
''' </summary>
Friend Module modMain

    ''' <summary>
    ''' Relative file name, so the folder it resolves to depends on the process's working directory.
    ''' </summary>
    Public Const LOGFILE As String = "ot.log"

    ' ***** Constants & enums common to individual projects *****
    Friend Const PROJECT_NAME As String = "Pattern Systems 3 Library"
    Friend Const PROJECT_NAME_SHORT As String = "PatternSystemsThree"
    ''' <summary>
    ''' Same text as the Namespace these files declare.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "VTPatternSystemsThree110"
    ' ***** Library Base Key *****
    Friend Const PROJECT_ASSEMBLY_KEY As String = "U:\VB60\Dlls\PatternSystemsThree.snk"


End Module
