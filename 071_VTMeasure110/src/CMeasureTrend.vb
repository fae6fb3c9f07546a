' Defines the Trend measure on top of CMeasureNetPercent, supplying its description, one Periods
' parameter defaulting to 10 and a display name. The bar count is held in a local field, and each
' change is forwarded to the base class's Parameter setter.
Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass(CMeasureTrend.ClassId, CMeasureTrend.InterfaceId)> Public Class CMeasureTrend
	Inherits CMeasureNetPercent

    Public Sub New()
        InitializeDescription("Trend", "Trend", "The percent change of the close over the periods, scaled to the bar period.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {10})
        ' Going through the overridden setter fills both the local field and the base class's
        ' parameter; the field stays 0 until this line runs.
        Parameter(0) = 10
    End Sub
#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
    Public Const ClassId As String = "396BBDE3-85C5-4A07-9B05-D93AA0F5E154"
    Public Const InterfaceId As String = "9C6E50FF-BAF2-4638-8D6E-8B5C598A7DF2"
#End Region

    '***********************************************************************
    'local variable(s) to hold property value(s)
    Private mnNumBars As Integer
    '***********************************************************************


    '******************************************************
    '** ABSTRACT PROPERTIES
    '******************************************************
    Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DisplayName = (modLocalize.TL("Trend"))
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '******************************************************
    '** FUNCTIONAL PROPERTIES
    '******************************************************
    Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case nParameter
                    Case 0
                        ' Only index 0 is answered; other indices return 0.
                        Parameter = mnNumBars
                        Exit Property
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            Select Case nParameter
                Case 0
                    ' CInt rounds halves to even, so 10.5 becomes 10. The rounded count is then
                    ' passed to MyBase.Parameter(0) so the base class holds the same value, and
                    ' other indices are ignored.
                    mnNumBars = CInt(fValue)
                    MyBase.Parameter(0) = mnNumBars
                Case Else

            End Select
        End Set
    End Property
End Class
