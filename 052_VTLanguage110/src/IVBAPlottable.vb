''' <summary>
''' Declarations a plottable study script uses to name itself, its input parameters and its plotted
''' lines.
''' </summary>
Public Interface IVBAPlottable
    ''' <summary>
    ''' Allows the user to include a descriptive name for a study/.  One exists that can be applied so this parameter should be minimized or removed
    ''' </summary>
    ''' <param name="sDescription">Any string of text that will not produce a compiling error.  Quotes cannot be used</param>
    ''' <remarks>topic:Optimization=Y</remarks>
    ''' <category>Basis</category>
    ''' <signature name="StudyDescription"> StudyDescription(ByVal sDescription As String)</signature>
    Sub Description(ByVal sDescription As String)

    ''' <summary>
    ''' The short name for a study.  Up to 4 characters are allowed.  This will be displayed as part of the indicator name to the left of the settings before the start angle bracket
    ''' </summary>
    ''' <param name="sShortName">The short name for a study.  Up to 4 characters are allowed.  This will be displayed as part of the indicator name to the left of the settings.  if no value is present then the first 4 characters of the first word in the long description keyword will be assigned</param>
    ''' <remarks>Any characters allowed.  Quotes cannot be used</remarks>
    ''' <category>Basis</category>
    ''' <signature name="StudyShortname"> StudyShortname(ByVal sShortname As String)</signature>
    Sub ShortName(ByVal sShortName As String)

    ''' <summary>
    ''' Create a user input field for the study with a range of values and an initial fixed value
    ''' </summary>
    ''' <param name="nParamID">Integer number used to identify this parameter (1 Based)</param>
    ''' <param name="sName">  Brief name to give the parameter.  This name will be displayed in the indicator settings dialog</param>
    ''' <param name="dblFixed">Numeric value to use for the parameter in the indicator if it is not optimized</param>
    ''' <remarks>Linebreak (&#010;) characters can be added to the end of a parameter name to affect line breaks in the settings dialog.  Quotes cannot be used around a parameter name</remarks>
    ''' <category>Basis</category>
    ''' <signature>Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double)</signature>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double)

    ''' <summary>
    ''' Single and Integer forms of the fixed-value Param above. nParamID and sName have the same
    ''' meaning.
    ''' </summary>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single)
    ''' <summary>
    ''' Integer form. The fixed value is taken as a whole number.
    ''' </summary>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer)

    ''' <summary>
    ''' Create a user input field for the study with a range of values and an initial fixed value
    ''' </summary>
    ''' <param name="nParamID">Integer number used to identify this parameter (1 Based)</param>
    ''' <param name="sName">  Brief name to give the parameter.  This name will be displayed in the indicator settings dialog</param>
    ''' <param name="dblFixed">Numeric value to use for the parameter in the indicator if it is not optimized</param>
    ''' <param name="dblDisplayMin"> Minimum value that can be shown in the display settings</param>
    ''' <param name="dblDisplayMax"> Maximum value that can be show in display settings</param>
    ''' <remarks>Linebreak (&#010;) characters can be added to the end of a parameter name to affect line breaks in the settings dialog.  Quotes cannot be used around a parameter name</remarks>
    ''' <category>Basis</category>
    ''' <signature>Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double)</signature>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double)

    ''' <summary>
    ''' Single form of the Param with display range. The display minimum and maximum bound what the
    ''' settings dialog shows.
    ''' </summary>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single)
    ''' <summary>
    ''' Integer form of the Param with display range. Fixed, minimum and maximum are whole numbers.
    ''' </summary>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer)

    ''' <summary>
    ''' Create a user input field for the study with a range of values and an initial fixed value
    ''' </summary>
    ''' <param name="nParamID">Integer number used to identify this parameter (1 Based)</param>
    ''' <param name="sName">  Brief name to give the parameter.  This name will be displayed in the indicator settings dialog</param>
    ''' <param name="dblFixed">Numeric value to use for the parameter in the indicator if it is not optimized</param>
    ''' <param name="dblDisplayMin"> Minimum value that can be shown in the display settings</param>
    ''' <param name="dblDisplayMax"> Maximum value that can be show in display settings</param>
    ''' <param name="bOptimize"> Indicates whether the parameter should be optimized (True) or not (False)</param>
    ''' <param name="dblMin">Minimum parameter values to try during the optimization process</param>
    ''' <param name="dblMax"> Maximum parameter value to try in the optimization process</param>
    ''' <param name="dblInc">Step values used in the optimization</param>
    ''' <remarks>Linebreak (&#010;) characters can be added to the end of a parameter name to affect line breaks in the settings dialog.  Quotes cannot be used around a parameter name</remarks>
    ''' <category>Basis</category>
    '''<signature>Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, ByVal bOptimize As Boolean, ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblInc As Double)</signature>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal dblFixed As Double, ByVal dblDisplayMin As Double, ByVal dblDisplayMax As Double, ByVal bOptimize As Boolean, ByVal dblMin As Double, ByVal dblMax As Double, ByVal dblInc As Double)
    ''' <summary>
    ''' Single form of the optimizable Param. fMin, fMax and fInc set the values tried when
    ''' bOptimize is True.
    ''' </summary>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal fFixed As Single, ByVal fDisplayMin As Single, ByVal fDisplayMax As Single, ByVal bOptimize As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByVal fInc As Single)
    ''' <summary>
    ''' Integer form of the optimizable Param. With nMin 1, nMax 10 and nInc 3, the values tried are
    ''' 1, 4, 7 and 10.
    ''' </summary>
    Sub Param(ByVal nParamID As Integer, ByVal sName As String, ByVal nFixed As Integer, ByVal nDisplayMin As Integer, ByVal nDisplayMax As Integer, ByVal bOptimize As Boolean, ByVal nMin As Integer, ByVal nMax As Integer, ByVal nInc As Integer)

    ''' <summary>
    ''' Initialize Names for lines in the indicator data array
    ''' </summary>
    ''' <param name="nNumLines">The number of lines in the plot <example>TrendPlot(...), and TriggerPlot(..) will result in 2 line entries being written</example></param>
    ''' <param name="asLineNames">Individual line names in the order that the lines are entered maybe designated.  This makes coding and entries easier for complex indicators with many lines.  If lines are already named then no value needs to be entered here</param>
    ''' <remarks>Topic:Optimization=Y</remarks>
    ''' <category>Basis</category>
    ''' <signature name="InitLineNames">InitLineNames(ByVal nNumLines As Integer, ParamArray ByVal asLineNames As String())</signature>
    Sub InitLineNames(ByVal nNumLines As Integer, ByVal ParamArray asLineNames() As String)

    ''' <summary>
    ''' Set the Number of Parameters used by the indicator.  This value should equal the number of Parameter Calls
    ''' </summary>
    ''' <param name="nNumParameters">Integer value to set the number of study Parameters.</param>
    ''' <category>Basis</category>
    ''' <signature name="NumParameters"> NumParameters(ByVal nNumParameters As Integer)</signature>
    Sub SetNumParameters(ByVal nNumParameters As Integer)

End Interface
