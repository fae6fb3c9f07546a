''' <summary>
''' Describes one field for display and interop, with name strings marshalled as BSTR, a field type,
''' a display style, width, a decimal range and point values. IsNumeric reports whether the field's
''' type is one of the three numeric types it checks.
''' </summary>
Public Structure TypeOmniField
    Public Enum enuFieldDisplayType
        enuNone = -1

        enuDefault = 0
        enuRange = 1
        enuCheck = 2
        enuRadio = 3
        enuCombo = 4
        enuList = 5
    End Enum

    ''' <summary>
    ''' Each string field is marshalled as a COM BSTR when the structure crosses into unmanaged
    ''' code.
    ''' </summary>
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Dim sName As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Dim sAbbreviation As String
    <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)> _
    Dim sDescription As String
    Dim nType As ZenveLor.enuFieldType
    Dim nDisplayType As enuFieldDisplayType
    Dim nWidth As Integer
    Dim decMin As Decimal
    Dim decMax As Decimal

    Dim nNumPoints As Integer
    Dim adPointValues() As Double

    ''' <summary>
    ''' True only for the Double, Single and Long field types; every other field type gives False.
    ''' </summary>
    ReadOnly Property IsNumeric() As Boolean
        Get
            Dim sEx As String = String.Empty
            Try
                Return ((Me.nType = ZenveLor.enuFieldType.enuFieldTypeDouble OrElse _
                         Me.nType = ZenveLor.enuFieldType.enuFieldTypeSingle OrElse _
                         Me.nType = ZenveLor.enuFieldType.enuFieldTypeLong))
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sEx)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEx, False)
            End Try
        End Get
    End Property
End Structure
