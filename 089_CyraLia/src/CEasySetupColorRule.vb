' Holds one colour rule: a priority, a formula string, a symbol, a colour index, a function name
' and an optional boolean function instance. Load reads priority, formula, symbol and colour from
' a node's attributes, and Save writes the same four back as a Rule element. FunctionName and
' FunctionInstance are set only through their properties and are never persisted. CompareTo gives
' rules an order, so a collection of them can be sorted. Dispose releases the function instance
' the rule holds.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports ZenveLor.modOTError
Imports VelnoMex.modXmlUtils
Imports VTVBA110
Imports System.Drawing

Public Class CEasySetupColorRule
    Implements IDisposable
    Implements IComparable

    '--- Global Data ------------------------------------------------------------
    Private mnPriority As Integer
    Private msFormula As String
    Private msSymbol As String
    Private mnColorIndex As Integer
    Private msFunctionName As String
    ''' <summary>
    ''' Dispose releases whatever instance is held here at that moment, so an object assigned
    ''' through FunctionInstance is disposed together with the rule.
    ''' </summary>
    Private moFunctionInstance As CVBAFuncBool

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dim sRoutine As String = String.Empty
        Try

            If moFunctionInstance IsNot Nothing Then
                moFunctionInstance.Dispose()
                ' Clearing the reference after disposal makes a second Dispose call do nothing.
                moFunctionInstance = Nothing
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
            ' Only exceptions the filter accepts are caught and logged here; any others propagate
            ' to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
        End Try
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sRoutine As String = String.Empty
        'Does other.value 'compareTo' this.value?

        Dim eOther As CEasySetupColorRule
        Dim lVal As Integer

        Try

            ' TypeOf is False for Nothing as well, so a Nothing argument also returns -1, whatever
            ' this rule holds.
            If Not TypeOf obj Is CEasySetupColorRule Then
                'Places incompatible elements at end of collection
                CompareTo = -1
            Else
                eOther = obj

                'Sort according to Priority
                lVal = mnPriority.CompareTo(eOther.Priority)
                If lVal <> 0 Then

                    CompareTo = lVal
                    Exit Function
                End If

                'Then sort according to Formula (e.g. "$ModLength > 1 and $MarkerNums__STH = "S"")
                lVal = Me.Formula.CompareTo(eOther.Formula)
                If lVal <> 0 Then

                    CompareTo = lVal
                    Exit Function
                End If

                'Then sort according to Symbol
                lVal = Me.Symbol.CompareTo(eOther.Symbol)
                If lVal <> 0 Then

                    CompareTo = lVal
                    Exit Function
                End If

                'Then sort according to ColorIndex
                lVal = Me.ColorIndex.CompareTo(eOther.ColorIndex)
                If lVal <> 0 Then

                    CompareTo = lVal
                    Exit Function
                End If

                ' All four keys are equal. FunctionName and FunctionInstance take no part, so two
                ' rules that differ only in those compare as 0.
                CompareTo = 0
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
            ' If an exception is caught, the function returns its default value of 0, which makes
            ' the two rules look equal.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
        End Try

    End Function

    ''' <summary>
    ''' Lower values come first when rules are sorted through CompareTo.
    ''' </summary>
    Public Property Priority() As Integer
        Get

            Dim sRoutine As String = String.Empty
            Try

                Priority = mnPriority

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
            End Try
        End Get
        Set(ByVal Value As Integer)

            mnPriority = Value

        End Set
    End Property
    Public Property Formula() As String
        Get

            Dim sRoutine As String = String.Empty
            Try

                Formula = msFormula

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
            End Try
        End Get
        Set(ByVal Value As String)

            msFormula = Value

        End Set
    End Property
    Public Property Symbol() As String
        Get

            Dim sRoutine As String = String.Empty
            Try

                Symbol = msSymbol
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
            End Try
        End Get
        Set(ByVal Value As String)

            msSymbol = Value

        End Set
    End Property

    Public Property FunctionName() As String
        Get
            Dim sRoutine As String = String.Empty
            Try

                FunctionName = msFunctionName

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
            End Try
        End Get
        Set(ByVal Value As String)

            msFunctionName = Value

        End Set
    End Property
    ''' <summary>
    ''' The setter replaces the reference without disposing the previous instance. Only the instance
    ''' held when Dispose runs is released.
    ''' </summary>
    Public Property FunctionInstance() As CVBAFuncBool
        Get
            Dim sRoutine As String = String.Empty
            Try

                FunctionInstance = moFunctionInstance

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
            End Try
        End Get
        Set(ByVal Value As CVBAFuncBool)

            moFunctionInstance = Value

        End Set
    End Property
    Public Property ColorIndex() As Integer
        Get
            Dim sRoutine As String = String.Empty
            Try

                ColorIndex = mnColorIndex

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
            End Try
        End Get
        Set(ByVal Value As Integer)

            mnColorIndex = Value

        End Set
    End Property

    ''' <summary>
    ''' Overwrites four fields from the node's attributes and leaves FunctionName and
    ''' FunctionInstance unchanged.
    ''' </summary>
    Public Sub Load(ByVal xmlNode As XmlNode)
        Dim sRoutine As String = String.Empty
        Try

            ' Under Option Strict Off, the value returned here is converted implicitly to Integer.
            ' A value that cannot be converted throws, and that exception is logged only if the
            ' filter accepts it.
            mnPriority = GetXMLValue(xmlNode, "@Priority")
            msFormula = GetXMLValue(xmlNode, "@Formula")
            msSymbol = GetXMLValue(xmlNode, "@Symbol")
            ' The attribute is named Color but fills the colour index field. Save writes the same
            ' name, so the value survives a save and load.
            mnColorIndex = GetXMLValue(xmlNode, "@Color")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
        End Try
    End Sub
    Public Sub Save(ByVal xmlWriter As XmlTextWriter)
        Dim sRoutine As String = String.Empty
        Try
            With xmlWriter
                ' Writes one self-contained Rule element at the writer's current position. Any
                ' enclosing element is opened and closed by the caller.
                .WriteStartElement("Rule")

                ' Numbers are written with ToString so that Load can convert them back from
                ' attribute text.
                .WriteAttributeString("Priority", mnPriority.ToString())
                .WriteAttributeString("Formula", msFormula)
                .WriteAttributeString("Symbol", msSymbol)
                .WriteAttributeString("Color", mnColorIndex.ToString())

                .WriteEndElement()
            End With
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sRoutine)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sRoutine, False)
        End Try

    End Sub

    Private Function StringToColor(ByVal sColor As String) As Color
        If IsNumeric(sColor) Then
            ' A numeric string is parsed as a packed 32-bit ARGB value. For example, "-65536" is
            ' 0xFFFF0000, which is opaque red.
            StringToColor = Color.FromArgb(Int32.Parse(sColor))

        Else
            ' Any other string is looked up as a known colour name. A name that is not known gives
            ' a colour whose ARGB components are all zero.
            StringToColor = Color.FromName(sColor)
        End If
    End Function

    Private Function ColorToString(ByVal nColor As Color) As String

        ' Color.ToString yields text such as "Color [Red]" for named colours, or "Color [A=255,
        ' R=255, G=0, B=0]" for others.
        ColorToString = nColor.ToString()

    End Function

End Class
