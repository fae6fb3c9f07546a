#Region "Imports"
Imports VelnoMex

#End Region

''' <summary>
''' Class used to contain arguments for built-in functions.
''' </summary>
Friend Structure ArgumentsSet

#Region "Properties"
    ''' <summary>
    ''' As a Structure, an instance is copied on assignment, so setting a field on a copy leaves the
    ''' original unchanged.
    ''' </summary>
    Public sArgumentName As String
    Public sArgumentType As String
    Public sParameterName As String
    Public sOriArgument As String
    Public bIsBar As Boolean
    Public bIsArray As Boolean
#End Region

#Region "New Method"
    ''' <summary>
    ''' Leaves sParameterName and sOriArgument as Nothing rather than C_STR_EMPTY, and both flags
    ''' False; the type defaults to "Single".
    ''' </summary>
    Public Sub New(ByVal sName As String)
        sArgumentName = sName
        sArgumentType = "Single"
    End Sub
    ''' <summary>
    ''' Initialize a new instance of the <see cref="VTVBA110.ArgumentsSet">ArgumentsSet</see> class.
    ''' </summary>
    ''' <param name="sName">Argument's name</param>
    ''' <param name="sType">Argument's Type</param>
    ''' <param name="bBar">Treat the argument as a bar or not</param>
    Public Sub New(ByVal sName As String, ByVal sType As String, ByVal bBar As Boolean)
        sArgumentName = sName
        sArgumentType = sType
        bIsBar = bBar
        sParameterName = (C_STR_EMPTY)
        sOriArgument = (C_STR_EMPTY)
    End Sub

    ''' <summary>
    ''' Initialize a new instance of the <see cref="VTVBA110.ArgumentsSet">ArgumentsSet</see> class.
    ''' </summary>
    ''' <param name="sName">Argument's name</param>
    ''' <param name="sType">Argument's Type</param>
    ''' <param name="bBar">Treat the argument as a bar or not</param>
    '''  <param name="bArray">Treat the argument as a array or not</param>
    Public Sub New(ByVal sName As String, ByVal sType As String, ByVal bBar As Boolean, ByVal bArray As Boolean)
        sArgumentName = sName
        sArgumentType = sType
        bIsBar = bBar
        ' Only this constructor sets bIsArray; the others leave it False.
        bIsArray = bArray
        sParameterName = (C_STR_EMPTY)
        sOriArgument = (C_STR_EMPTY)
    End Sub
#End Region

End Structure
