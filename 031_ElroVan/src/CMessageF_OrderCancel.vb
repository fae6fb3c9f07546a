' Represents an order-cancel message in FIX-style tag=value form, with fields read back by tag
' number through GetField. The overrides report a fixed type "F", the name "F-OrderCancel" and
' four handling flags that are all True, and they build a duplicate key and display strings from
' tags 1, 11, 41 and 55. The shared CreateMsg builds the field string for a new cancel from plain
' arguments, ending each field with Chr(1). Every member uses the same Try block, whose Catch runs
' only when FilterNativeException accepts the exception. The error is then logged and the member
' returns Nothing or False, unless the value had already been assigned.
Imports System.Runtime.InteropServices
Imports VelnoMex.modUtility
Imports ZenveLor.modOTError

Partial Public Class CMessageF_OrderCancel
    Inherits CMessage

#Region " OVERRIDDEN METHODS "

    Public Overrides ReadOnly Property MsgType() As String
        Get
            Const csFUNC As String = "MsgType"
            Dim sNativeError As String = String.Empty

            Try
                MsgType = "F"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                ' The log text joins the managed stack trace with any native detail that the
                ' filter call left in sNativeError.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const csFUNC As String = "Name"
            Dim sNativeError As String = String.Empty

            Try
                Name = "F-OrderCancel"

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' This flag and the next three are constant True values, so the Try block guards only a
    ''' literal assignment.
    ''' </summary>
    Public Overrides ReadOnly Property StoreForResend() As Boolean
        Get
            Const csFUNC As String = "StoreForResend"
            Dim sNativeError As String = String.Empty

            Try
                StoreForResend = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ReProcessPossibleDupes() As Boolean
        Get
            Const csFUNC As String = "ReProcessPossibleDupes"
            Dim sNativeError As String = String.Empty

            Try
                ReProcessPossibleDupes = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

    ''' <summary>
    ''' The key joins the type and the four identifying values with dashes.
    ''' </summary>
    Public Overrides Function UniquePossibleDupeKey() As String
        Const csFUNC As String = "UniquePossibleDupeKey"
        Dim sNativeError As String = String.Empty

        Try
            ' For example, account A1, symbol IBM, order O2 and order-to-cancel O1 give
            ' "F-A1-IBM-O2-O1". Any empty field still leaves its dash, so the key keeps five
            ' parts.
            UniquePossibleDupeKey = MsgType & "-" & Account() & "-" & Symbol & "-" & OrderID & "-" & OrderIDToCancel

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try
    End Function

    Public Overrides ReadOnly Property LogInMainAccountFile() As Boolean
        Get
            Const csFUNC As String = "LogInMainAccountFile"
            Dim sNativeError As String = String.Empty

            Try
                LogInMainAccountFile = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property


    Public Overrides ReadOnly Property LogForOATS() As Boolean
        Get
            Const csFUNC As String = "LogForOATS"
            Dim sNativeError As String = String.Empty

            Try
                LogForOATS = True

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property


    Public Overrides Function ToString() As String
        Const csFUNC As String = "ToString"
        Dim sNativeError As String = String.Empty

        Try
            ' Reads tags 1, 55 and 41 directly rather than through the properties. The text is
            ' then passed to ToStringBase, which adds the common part.
            ToString = ToStringBase("Account: " & GetField("1") & "; Symbol: " & GetField("55") & "; OrigOrderID: " & GetField("41"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try
    End Function

    Public Overrides Function ToStringFixViewer(ByVal bVerbose As Boolean) As String
        Const csFUNC As String = "ToStringFixViewer"
        Dim sNativeError As String = String.Empty

        Try
            ' Shows only tag 41, the id of the order being cancelled, and gives the same result
            ' whatever bVerbose is.
            ToStringFixViewer = ToStringBase("OrderID to Cancel: " & GetField("41"))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try
    End Function


#End Region

#Region " PROPERTIES "

    ''' <summary>
    ''' Each property returns the raw text of one tag: Symbol is tag 55, OrderID is tag 11 (this
    ''' cancel's own id) and OrderIDToCancel is tag 41. These match the tags that CreateMsg writes.
    ''' </summary>
    Public ReadOnly Property Symbol() As String
        Get
            Const csFUNC As String = "Symbol"
            Dim sNativeError As String = String.Empty

            Try
                Symbol = GetField("55")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

    Public ReadOnly Property OrderID() As String
        Get
            Const csFUNC As String = "OrderID"
            Dim sNativeError As String = String.Empty

            Try
                OrderID = GetField("11")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

    Public ReadOnly Property OrderIDToCancel() As String
        Get
            Const csFUNC As String = "OrderIDToCancel"
            Dim sNativeError As String = String.Empty

            Try
                OrderIDToCancel = GetField("41")

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

            End Try
        End Get
    End Property

#End Region

#Region " PUBLIC METHODS "

    ''' <summary>
    ''' Builds only the tagged fields, in the order 11, 41, an optional 37, then 54, 38, 60, 55 and
    ''' 1. Each field ends with Chr(1).
    ''' </summary>
    Shared Public Function CreateMsg(ByVal sCustomerAccount As String, ByVal sOrderID As String, ByVal sOrderIDToCancel As String, _
                                     ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                     ByVal sSecurityType As String, ByVal sOrderDirection As String, _
                                     ByVal nQuantity As Integer, ByVal dUTCTransactionTime As Date) As String
        Const csFUNC As String = "CreateMsg"
        Dim sNativeError As String = String.Empty

        Try
            Dim sDirectionField As String
            ' The ToUpper call makes the match case-insensitive, so "sell" and "Sell" both give
            ' 54=2. A Nothing direction throws here and goes to the filtered Catch.
            Select Case sOrderDirection.ToUpper
                Case "BUY"
                    sDirectionField = "54=1"
                Case "SELL"
                    sDirectionField = "54=2"
                Case "SHORT"
                    sDirectionField = "54=5"
                Case "COVER"
                    '54=1 is correct as of 5/25/05.
                    sDirectionField = "54=1"
                ' An unrecognised direction still produces a field, with "?" as its value, instead
                ' of failing.
                Case Else
                    sDirectionField = "54=?"
            End Select

            ' For example, account A1, order O2, cancel O1, symbol IBM, direction "sell" and
            ' quantity 100 give "11=O2", "41=O1", "54=2", "38=100", a "60=" time field, "55=IBM"
            ' and "1=A1", each followed by Chr(1). A cancel id of "*" also inserts "37=*" right
            ' after tag 41. The time is formatted as given with millisecond precision and no
            ' time-zone conversion.
            CreateMsg = _
                "11=" & sOrderID & Chr(1) & _
                "41=" & sOrderIDToCancel & Chr(1) & _
                TIIf(sOrderIDToCancel = "*", "37=*" & Chr(1), "") & _
                sDirectionField & Chr(1) & _
                "38=" & nQuantity & Chr(1) & _
                "60=" & Format(dUTCTransactionTime, "yyyyMMdd-HH:mm:ss.fff") & Chr(1) & _
                "55=" & sSymbol & Chr(1) & _
                "1=" & sCustomerAccount & Chr(1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)

        End Try
    End Function

#End Region

End Class
