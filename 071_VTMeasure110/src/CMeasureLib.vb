' Exposes library-wide setup to COM: InitError starts logging in modOTError and then reads a ghost
' command-line argument into modGUIDs.BARS_BACK, which the measurement classes pass on.
' ErrorOccurred reports modOTError's error state, and TestErrorHandling raises a test error
' through the logging path.
Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("E55EB2B1-ECED-4812-B41D-967F74FA9DA3", "1DC3A072-2453-4C82-8802-AC772F4DDFFC")> _
Public Class CMeasureLib

#Region "Support Procedures"
    Public Sub InitError(ByVal sAppPath As String, ByVal sLogFileName As String)

        Dim sNativeInfo As String = String.Empty

        Try
            ' Logging starts first because any exception from Set_BARSBACK, such as a CInt
            ' overflow, ends up in this method's Catch, which writes through LogError.
            Call modOTError.InitError(sAppPath, sLogFileName)

            Call Set_BARSBACK()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

   Private Sub Set_BARSBACK()
      Dim oArguments As VelnoMex.CCommandLineArguments
      Dim sArg As String
      Dim sErrMsg As String

      sArg = ""
      oArguments = New VelnoMex.CCommandLineArguments()

      'Add valid Arguments
      oArguments.AddArgument("ghost", True)
      oArguments.AddArgument("NoHistBar", False)

      'Parse any arguments
      If oArguments.Parse(False, sErrMsg) Then


         ' A failed Parse or a missing or blank ghost value leaves BARS_BACK unchanged. A value of
         ' 3 sets it to 3, while CInt rounds 2.5 to 2.
         If oArguments.Match("ghost", sArg) AndAlso (sArg.Trim.Length > 0) Then

            If IsNumeric(sArg) Then
               ' IsNumeric also accepts numbers too large for Integer, and then CInt throws out of
               ' this method.
               modGUIDs.BARS_BACK = CInt(sArg)
               MsgBox("Ghost calculation set to " & CStr(modGUIDs.BARS_BACK) & " bar(s) back.")

            Else
               MsgBox("Invalid command line argument /ghost. Needs to be numeric: '" & sArg & "'.")
            End If

         End If
      End If
   End Sub


    Public Function ErrorOccurred() As Boolean
        'Returns true if an error has occured
        Dim sNativeInfo As String = String.Empty

        Try
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        'This procedure tests native error handling through OT
        Dim sNativeInfo As String = String.Empty

        Try
            Try
                ' IIf returns Object, so CInt converts it: -1 if bErrorHasBeenSolved, else -2. The
                ' inner Catch takes everything, so the outer handler sees only exceptions thrown
                ' by the inner LogError.
                Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CTransformsLib.TestErrorHandling", "Testing error handling")
            Catch e As Exception
                Call modOTError.LogError(e, Err.Number, Err.Description, True)
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
#End Region

End Class
