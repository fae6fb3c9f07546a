''' <summary>
''' Defines an abstract seasonality source and a serializable, COM-visible holder for two sorted
''' lists. CSeasonalityBase leaves Commodity, Data and NumRecs to subclasses, and only Commodity is
''' bound to IOTSeasonalityData. CSFData keeps one parameter list and one report list. Each list is
''' written and read through a matching Set/Get pair, and every accessor runs inside the same
''' native-exception filter and logging handler.
''' </summary>
Public MustInherit Class CSeasonalityBase
    Implements IOTSeasonalityData
    Public MustOverride ReadOnly Property Commodity() As String Implements IOTSeasonalityData.Commodity
    Public MustOverride ReadOnly Property Data() As Single()
    Public MustOverride ReadOnly Property NumRecs() As Integer
End Class

''' <summary>
''' The two ComClass GUIDs fix the class and interface identity that COM clients bind to, so
''' changing them breaks registered callers. Because the class is Serializable, both SortedList
''' fields and everything stored in them are serialized with it.
''' </summary>
<Serializable()> _
<Microsoft.VisualBasic.ComClass("5749C10D-56D2-4E5D-8125-1389C55E9B98", "12999311-8A8D-4C2B-8EA0-CB928C0DC7B5")> _
Public Class CSFData
    '*****************************************************************************************
    '// Parameters
    Private mcolParam As System.Collections.SortedList

    '*****************************************************************************************
    '// Report Data
    Private mcolReportData As System.Collections.SortedList

    '*****************************************************************************************
    '*****************************************************************************************
    '// _CSFData

    Public Function GetParameterData() As System.Collections.SortedList
        Dim strDump As String = String.Empty

        ' If FilterNativeException accepts the exception, it is logged and the function ends
        ' without a Return, so the caller gets Nothing instead of the list.
        Try
            Return mcolParam
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strDump)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + strDump, False)
        End Try
    End Function
    Public Sub SetParameterData(ByVal colParam As System.Collections.SortedList)
        Dim strDump As String = String.Empty

        Try
            ' Stores the caller's reference, not a copy, so later edits the caller makes to that
            ' SortedList show up in GetParameterData; SetReportData works the same way.
            mcolParam = colParam
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strDump)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + strDump, False)
        End Try
    End Sub
    Public Function GetReportData() As System.Collections.SortedList

        Dim strDump As String = String.Empty

        Try
            Return mcolReportData
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strDump)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + strDump, False)
        End Try
    End Function
    Public Sub SetReportData(ByVal colParam As System.Collections.SortedList)
        Dim strDump As String = String.Empty

        Try
            mcolReportData = colParam
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strDump)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + strDump, False)
        End Try
    End Sub
End Class
