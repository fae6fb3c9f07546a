Imports System.Data.SqlClient

Public Class CLogError
    
    ' SQL Connection String: the appSettings key LogErrorDSN, else the log database on this machine
    Private Shared ReadOnly msDSN As String = CAppConfig.GetString("appSettings", "LogErrorDSN", "Data Source=127.0.0.1;Initial Catalog=WebCust;User ID=app_user;Password=<password>;Persist Security Info=True;Connect Timeout=15;Application Name=GeometryScans;")

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    ProcessLogFileData
    ' DESCRIPTION:  Parses out the information from the log file and then inserts the 
    '               data into a database table
    ' --------------------------------------------------------------------------------- 
    Public Function ProcessLogFileData(sLogData As String) As Boolean

        Dim sNativeInfo As String = String.Empty

        ' The inner Catch handles any exception from parsing or saving. Only an exception that
        ' escapes it reaches the outer native-exception filter. After either Catch the function
        ' returns False.
        Try
            Try
                ' Parsed info
                Dim nBuildNumber As Long
                Dim nCustNum As Long
                Dim nErrorNumber As Long
                Dim sErrorDescription As String
                Dim nRoutineNumber As Long
                Dim sName As String
                Dim sSystem As String
                Dim sVersion As String
                Dim sRoutineName As String
                Dim sModule As String
                Dim sRelease As String

                ' Date log was created
                Dim dLogDate As Date

                ' A log under 5 characters is replaced by placeholder text, so a row is still
                ' stored. The parsers find no fields in it, so the numbers become 0 and the texts
                ' empty.
                If Len(sLogData) < 5 Then
                    sLogData = "A blank log file has been submitted!"
                End If

                ' Load the parsed log info
                LoadData(sLogData, nBuildNumber, nCustNum, nErrorNumber, sErrorDescription, nRoutineNumber, sName, sSystem, sVersion, sRoutineName, sModule, sRelease)

                ' Then look for the Bug Solved info
                Dim sMessageToDisplay As String
                Dim sEmail As String
                ' SaveBugSolved must run before SaveData. It returns True only when no matching
                ' OTBugsSolved row exists, and SaveData then inserts a new bug row with NumLogs 1.
                Dim bSaveSolved As Boolean = SaveBugSolved(sVersion, nBuildNumber, sModule, sRoutineName, nErrorNumber.ToString, sErrorDescription, sMessageToDisplay, sEmail)

                ' Save the error info
                SaveData(sLogData, nBuildNumber, nCustNum, nErrorNumber, sErrorDescription, nRoutineNumber, sName, sSystem, sVersion, sRoutineName, sModule, sRelease, bSaveSolved, dLogDate)

                ' True only when parsing, the bug lookup and both saves finished without an
                ' exception.
                Return True

                ' -----------------------------------------------------------------------------
                ' HANDLE ANY EXCEPTIONS HERE
                ' -----------------------------------------------------------------------------
            Catch ex As Exception
                CEventLog.LogAppError("Log exception: {0}", enuEventCategory.enuOther, 0, ex.ToString())
            End Try
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    LoadData
    ' DESCRIPTION:  Loads data from the log file data. 
    ' PARAMTERS:    sLogData - The log data to parse. It couldn't hurt to make sure the
    '                          log data is a string the length is > 5 or something like that
    '               nBuildNumber, nCustNum, ... ' The parsed pieces of data passed back
    ' --------------------------------------------------------------------------------- 
    Private Function LoadData(sLogData As String, ByRef nBuildNumber As Long, _
                              ByRef nCustNum As Long, ByRef nErrorNumber As Long, _
                              ByRef sErrorDescription As String, ByRef nRoutineNumber As Long, _
                              ByRef sName As String, ByRef sSystem As String, ByRef sVersion As String, _
                              ByRef sRoutineName As String, ByRef sModule As String, ByRef sRelease As String) As Boolean

        ' An empty left marker matches at position 1, so this takes everything before the first
        ' "Log File" (case-insensitive) as the product.
        sVersion = ExtractData("", "Log File", sLogData)

        ' Get the build number
        Dim sBuildNumber As String = ExtractData("Version:", vbCrLf, sLogData)
        ' The build number is the text in the first parentheses after "Version:". For example,
        ' "Version: 3.0 (1234)" gives "3.0 (1234)" and then "1234".
        sBuildNumber = ExtractData("(", ")", sBuildNumber)

        ' Validate the information
        nBuildNumber = ValidateLong(sBuildNumber)
        ' The customer number is the text between "Cust#" and the next ")". A missing or
        ' non-numeric value becomes 0.
        nCustNum = ValidateLong(ExtractData("Cust#", ")", sLogData))
        nErrorNumber = ValidateLong(GetErrorNum(sLogData))
        sErrorDescription = GetErrorDescription(sLogData)
        nRoutineNumber = ValidateLong(GetRoutineNum(sLogData))
        sName = ExtractData("Computer Name:", vbCrLf, sLogData)
        sSystem = ExtractData("System:", vbCrLf, sLogData)

        ' Version must be parsed differently...
        If sVersion = "OT" Or sVersion = "VT" Then
            Dim pieces As String = ExtractData("Version:", "(", sLogData)
            If sVersion = "VT" Then
                pieces = "2002"
            Else
                ' The vbCrLf prefix makes the left marker match at position 1, so the text from
                ' the start up to ".0" is taken.
                pieces = ExtractData(vbCrLf, ".0", vbCrLf & pieces)
                ' Versions without ".0" are retried with ".5". For example, "1.5B" gives "1", so
                ' the product is "OT1".
                If Len(pieces) = 0 Then
                    'version 1.5B, trap this
                    pieces = ExtractData("Version:", "(", sLogData)
                    pieces = ExtractData(vbCrLf, ".5", vbCrLf & pieces)
                End If
            End If

            sVersion &= pieces
        End If

        ' The release is the text after "Version:" up to the first dot. For example, "3.0 (1234)"
        ' gives "3".
        sRelease = ExtractData("Version:", ".", sLogData)
        sRoutineName = GetRoutineName(sLogData)
        sModule = GetModule(sLogData)

        ' Process it to get the DLL/OCX/etc.
        If (UCase(Right(sModule, 4)) = ".DLL") Or (UCase(Right(sModule, 4)) = ".OCX") Or (UCase(Right(sModule, 4)) = ".EXE") Then
            sModule = GetFileName(sModule)
        End If

        Return True

    End Function

    ' DESCRIPTION:  Saves any stuff related to the BugsSolved
    Private Function SaveBugSolved(sVersion As String, nBuildNumber As Long, _
                                      sModule As String, sRoutineName As String, _
                                      sErrorNumber As String, _
                                      sErrorDescription As String, ByRef sMessageToDisplay As String, ByRef sEmail As String) As Boolean
        ' Create a connection to the SQL database
        Dim SQLConn As New SqlConnection(msDSN)
        Dim bDBSave As Boolean ' Save to the database
        Dim nSuccess As Integer
        Dim nIndex As Integer
        ' Create an adapter for the database
        Dim da As New SqlDataAdapter()
        ' da.Update relies on this builder to generate the UPDATE from the select. That needs the
        ' select to return a primary key or unique column of OTBugsSolved.
        Dim builder As New SqlCommandBuilder(da)
        Dim ds As New DataSet
        Dim sSQLStatement As String

        ' -----------------------------------------------------------------------------
        ' SEE IF THE USER HAS ENTERED THIS BUG IN, IF SO - UPDATE THE NUM_LOGS BY ONE
        ' -----------------------------------------------------------------------------
        sSQLStatement = "Select [Product], [BuildNumber], [Module], [Routine], " & _
                        "[ErrorNumber], [NumLogs], [DisplayMessage], [MessageToDisplay], " & _
                        "[FixedInBuild], [NotifyEmail] From OTBugsSolved Where " & _
                        "[Product] = @Product AND (" & _
                        "[BuildNumber] >= @BuildNumber Or ([FixedInBuild] > " & _
                        "@BuildNumber OR [FixedInBuild] Is Null)) AND [Module] = " & _
                        "@Module AND [Routine] = @Routine" & _
                        " AND [ErrorNumber] = @ErrorNumber Order By " & _
                        "[BuildNumber] Asc"

        ' Open the connection
        SQLConn.Open()
        Try

        ' Set the adapter to the command object
        da.SelectCommand = New SqlCommand(sSQLStatement, SQLConn)
        ' ExtractData returns Nothing when a marker is missing. If maps that to an empty string so
        ' every parameter carries a value.
        da.SelectCommand.Parameters.AddWithValue("@Product", If(sVersion, ""))
        da.SelectCommand.Parameters.AddWithValue("@BuildNumber", nBuildNumber)
        da.SelectCommand.Parameters.AddWithValue("@Module", If(sModule, ""))
        da.SelectCommand.Parameters.AddWithValue("@Routine", If(sRoutineName, ""))
        ' The error number is compared as text, for example "91".
        da.SelectCommand.Parameters.AddWithValue("@ErrorNumber", sErrorNumber)
        ' Fill the dataset
        da.Fill(ds, "OTBugsSolved")

        ' If we found the record, update it
        If ds.Tables("OTBugsSolved").Rows.Count > 0 Then

            ' If the log build number < the stored build number update the bugs solved value
            nIndex = ds.Tables("OTBugsSolved").Columns("BuildNumber").Ordinal
            ' Row 0 has the lowest stored BuildNumber because of the Order By. It is lowered to
            ' the log's build, so it keeps the earliest build seen.
            If nBuildNumber < CInt(ds.Tables("OTBugsSolved").Rows(0).Item(nIndex)) Then
                ds.Tables("OTBugsSolved").Rows(0).Item(nIndex) = nBuildNumber
            End If

            ' We got a record indicating we've seen an error with this number in this version
            ' so increment the number of logs with this error for this version by 1
            ' Get the display mode first

            nSuccess = CInt(ds.Tables("OTBugsSolved").Rows(0).Item(ds.Tables("OTBugsSolved").Columns("DisplayMessage").Ordinal))
            sMessageToDisplay = CStr(ds.Tables("OTBugsSolved").Rows(0).Item(ds.Tables("OTBugsSolved").Columns("MessageToDisplay").Ordinal))
            sEmail = CStr(ds.Tables("OTBugsSolved").Rows(0).Item(ds.Tables("OTBugsSolved").Columns("NotifyEmail").Ordinal))

            ' Increment the NumLogs by one
            nIndex = ds.Tables("OTBugsSolved").Columns("NumLogs").Ordinal
            ' NumLogs is incremented in the DataSet, and the change reaches the database only
            ' through da.Update below.
            ds.Tables("OTBugsSolved").Rows(0).Item(nIndex) = CInt(ds.Tables("OTBugsSolved").Rows(0).Item(nIndex)) + 1

            ' Update the dataset back to the db
            da.Update(ds, "OTBugsSolved")

        Else
            ' We did not find the record, record a NEW bug
            bDBSave = True
        End If

        Finally
            ' Close the db
            SQLConn.Close()
        End Try

        ' Update the display flag
        If nSuccess = 0 Then
            sMessageToDisplay = "False"
        Else
            sMessageToDisplay = "True; " & sMessageToDisplay
        End If

        ' True means no existing row matched, and the caller must record a new bug.
        Return bDBSave

    End Function
    
    ' DESCRIPTION:  Saves any stuff related to the logs
    Private Sub SaveData(sLogData As String, nBuildNumber As Long, _
                                            nCustNum As Long, nErrorNumber As Long, _
                                            sErrorDescription As String, nRoutineNumber As Long, _
                                            sName As String, sSystem As String, sVersion As String, _
                                            sRoutineName As String, sModule As String, _
                                            sRelease As String, _
                                            bSaveSolved As Boolean, ByRef dLogDate As Date)

        Dim SQLConn As New SqlConnection(msDSN)
        Dim sCommandText As String
        Dim SQLCmd As SqlCommand

        ' Open the connection
        SQLConn.Open()
        Try

        ' Get the current time
        dLogDate = Now

        ' Insert the log record
        sCommandText = "Insert Into OTLogs ([Date], [Name], [CustNum], [System], [Product], " & _
                       "[Release], [BuildNumber], [RoutineNr], [Module], [Routine], " & _
                       "[ErrorNumber], [ErrorDescription], [LogFile]) Values (" & _
                       "@Date, @Name, @CustNum, @System, @Product, @Release, @BuildNumber, " & _
                       "@RoutineNr, @Module, @Routine, @ErrorNumber, @ErrorDescription, " & _
                       "'')"

        SQLCmd = New SqlCommand(sCommandText, SQLConn)
        ' The date goes in as its CStr text in the current culture. InsertLogData formats it the
        ' same way to find this row again.
        SQLCmd.Parameters.AddWithValue("@Date", CStr(dLogDate))
        SQLCmd.Parameters.AddWithValue("@Name", If(sName, ""))
        SQLCmd.Parameters.AddWithValue("@CustNum", nCustNum)
        SQLCmd.Parameters.AddWithValue("@System", If(sSystem, ""))
        SQLCmd.Parameters.AddWithValue("@Product", If(sVersion, ""))
        SQLCmd.Parameters.AddWithValue("@Release", If(sRelease, ""))
        SQLCmd.Parameters.AddWithValue("@BuildNumber", CStr(nBuildNumber))
        SQLCmd.Parameters.AddWithValue("@RoutineNr", CStr(nRoutineNumber))
        SQLCmd.Parameters.AddWithValue("@Module", If(sModule, ""))
        SQLCmd.Parameters.AddWithValue("@Routine", If(sRoutineName, ""))
        SQLCmd.Parameters.AddWithValue("@ErrorNumber", CStr(nErrorNumber))
        SQLCmd.Parameters.AddWithValue("@ErrorDescription", If(sErrorDescription, ""))
        SQLCmd.ExecuteNonQuery()

        ' This must follow the insert above. The row is found again by the date text and customer
        ' number, so both must be sent as the same CStr text used in the insert.
        InsertLogData(dLogDate, nCustNum, sLogData)

        ' Save bugs solved
        If bSaveSolved = True Then
            ' NumLogs starts at 1 because this log is the first one seen for the bug.
            sCommandText = "Insert Into OTBugsSolved ([Product], [BuildNumber], " & _
                           "[Module], [Routine], [ErrorNumber], [ErrorDescription], [NumLogs]) Values (" & _
                           "@Product, @BuildNumber, @Module, @Routine, @ErrorNumber, @ErrorDescription, '1')"

            SQLCmd = New SqlCommand(sCommandText, SQLConn)
            SQLCmd.Parameters.AddWithValue("@Product", If(sVersion, ""))
            SQLCmd.Parameters.AddWithValue("@BuildNumber", CStr(nBuildNumber))
            SQLCmd.Parameters.AddWithValue("@Module", If(sModule, ""))
            SQLCmd.Parameters.AddWithValue("@Routine", If(sRoutineName, ""))
            SQLCmd.Parameters.AddWithValue("@ErrorNumber", CStr(nErrorNumber))
            SQLCmd.Parameters.AddWithValue("@ErrorDescription", If(sErrorDescription, ""))
            SQLCmd.ExecuteNonQuery()
        End If

        Finally
            ' Close the connection
            SQLConn.Close()
        End Try

    End Sub

    Private Sub InsertLogData(dDate As Date, nCustNum As Long, sLogData As String)

        ' Insert the log file image, which you can't do from a string
        Dim oParam As SqlParameter
        Dim SQLCmd As SqlCommand
        Dim SQLConn As New SqlConnection(msDSN)

        SQLCmd = New SqlCommand

        ' Create a parameter for the actual data
        oParam = New SqlParameter("@LogFile", sLogData)

        ' Set the log data on the record for this date and customer
        SQLCmd.CommandText = "UPDATE OTLogs SET [LogFile]=@LogFile WHERE [Date] = @Date And [CustNum] = @CustNum"
        SQLCmd.Parameters.Add(oParam)
        SQLCmd.Parameters.AddWithValue("@Date", CStr(dDate))
        SQLCmd.Parameters.AddWithValue("@CustNum", CStr(nCustNum))

        ' Open the connection
        SQLCmd.Connection = SQLConn
        SQLConn.Open()
        Try
            ' Insert the image
            SQLCmd.ExecuteNonQuery()
        Finally
            ' Close the db
            SQLConn.Close()
        End Try

    End Sub
    

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    ExtractData
    ' DESCRIPTION:  Extracts the data from the log file data. Looks for the left search
    '               string from the 1st position in the log data file (case insensitive),
    '               then offsets by the length of the left search string and starts looking
    '               for the right search string from there and goes to the beginning 
    '               of the right search string.
    ' PARAMTERS:    sLeftSearch - The string to look for on the left side
    '               sRightSearch - The string to look for on the right side
    '               sLogData - The log data to parse.
    ' --------------------------------------------------------------------------------- 
    Private Function ExtractData(sLeftSearch As String, sRightSearch As String, sLogData As String) As String

        Dim nLeftPos As Integer
        Dim nRightPos As Integer
        Dim nLeftSearchLen As Integer

        ' Store some info to make the code cleaner
        nLeftSearchLen = Len(sLeftSearch)

        ' Find the location of the left search text
        nLeftPos = InStr(1, sLogData, sLeftSearch, CompareMethod.Text)
        ' On a missing left or right marker the function returns Nothing, not an empty string.
        If nLeftPos = 0 Then Exit Function

        ' Add the length of the left search string so we will be right after the 
        ' last character of the left search string
        nLeftPos += nLeftSearchLen

        ' Find the location of the 1st occurrence of the right search string
        nRightPos = InStr(nLeftPos, sLogData, sRightSearch, CompareMethod.Text)
        If nRightPos = 0 Then Exit Function

        ' I've requested the data from the left position to the character before the
        ' right search string position minus the left search position 
        ExtractData = Mid(sLogData, nLeftPos, nRightPos - nLeftPos)

        ' Trim off any unwanted characters
        ExtractData = RTrim(ExtractData)
        ExtractData = LTrim(ExtractData)

        ' Replace any VB/Win32 CR/LF characters with nothing
        ExtractData = StripString(ExtractData)

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    GetErrorNum
    ' DESCRIPTION:  Gets the error number from the log file data.
    ' PARAMTERS:    sLogData - The log data to parse.
    ' --------------------------------------------------------------------------------- 
    Private Function GetErrorNum(sLogData As String) As String

        Dim bFound As Boolean
        Dim nLen As Integer
        Dim I As Integer
        Dim sRval As String
        Dim sLine1 As String
        Dim sLine2 As String


        nLen = Len(sLogData)

        ' Find the first line containing an error
        While (Not bFound) And (nLen <> 0)

            ' Get the first line
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            ' sLine1 keeps its trailing CR, because Mid takes characters up to and including
            ' position I.
            sLine1 = Mid(sLogData, 1, I)

            ' Remove the first line from the log data
            sLogData = Mid(sLogData, I + 2, nLen - I)

            ' Get the 2nd line in the log
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine2 = Mid(sLogData, 1, I)

            ' Does it start with the word OCCURRED?
            If (InStr(1, UCase(sLine2), "OCCURRED", CompareMethod.Text) = 1) Or
                (InStr(1, UCase(sLine2), "OCCURED", CompareMethod.Text) = 1) Then
                ' The error number is the text between "Error" and ":" on the first line. For
                ' example, "Error 91: Object not set" gives "91".
                sRval = ExtractData("Error", ":", sLine1)
                bFound = True
            End If

            nLen = Len(sLogData)
        End While

        GetErrorNum = sRval

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    GetErrorDescription
    ' DESCRIPTION:  Gets the error description from the log file data.
    ' PARAMTERS:    sLogData - The log data to parse.
    ' --------------------------------------------------------------------------------- 
    Private Function GetErrorDescription(sLogData As String) As String

        Dim bFound As Boolean
        Dim nLen As Integer
        Dim I As Integer
        Dim sRval As String
        Dim sLine1 As String
        Dim sLine2 As String

        ' Get the 2nd line in the log - If it starts with the word OCCURRED, then
        ' the text of the first line (after the colon) is the error description
        nLen = Len(sLogData)

        ' Find the first line containing an error
        While (Not bFound) And (nLen <> 0)

            ' Get the first line
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine1 = Mid(sLogData, 1, I)

            ' Remove the first line from the log data
            sLogData = Mid(sLogData, I + 2, nLen - I)

            ' Get the 2nd line in the log
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine2 = Mid(sLogData, 1, I)
            ' Does it start with the word OCCURRED?
            If (InStr(1, UCase(sLine2), "OCCURRED", CompareMethod.Text) = 1) Or
                (InStr(1, UCase(sLine2), "OCCURED", CompareMethod.Text) = 1) Then
                ' vbCrLf is appended so the end marker always exists. The description is the text
                ' after the first ": ", so the example above gives "Object not set".
                sRval = ExtractData(": ", vbCrLf, sLine1 & vbCrLf)
                bFound = True
            End If

            nLen = Len(sLogData)
        End While

        GetErrorDescription = sRval

    End Function


    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    GetRoutineNum
    ' DESCRIPTION:  Gets the routine number from the log file data.
    ' PARAMTERS:    sLogData - The log data to parse.
    ' --------------------------------------------------------------------------------- 
    Private Function GetRoutineNum(sLogData As String) As String

        Dim bFound As Boolean
        Dim nLen As Integer
        Dim I As Integer
        Dim sRval As String
        Dim sLine1 As String
        Dim sLine2 As String

        ' Get the 2nd line in the log - If it starts with the word OCCURRED, then
        ' the text of that line after "routine" (up to the dash) is the routine number
        nLen = Len(sLogData)

        ' Find the first line containing an error
        While (Not bFound) And (nLen <> 0)

            ' Get the first line
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine1 = Mid(sLogData, 1, I)

            ' Remove the first line from the log data
            sLogData = Mid(sLogData, I + 2, nLen - I)

            ' Get the 2nd line in the log
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine2 = Mid(sLogData, 1, I)

            ' Does it start with the word OCCURRED?
            If (InStr(1, UCase(sLine2), "OCCURRED", CompareMethod.Text) = 1) Or
                (InStr(1, UCase(sLine2), "OCCURED", CompareMethod.Text) = 1) Then
                ' The routine number is the text between "routine" and "-" on the OCCURRED line.
                ' For example, "Occurred in routine 12 - modMain .DoWork" gives "12".
                sRval = ExtractData("routine", "-", sLine2)
                bFound = True
            End If

            nLen = Len(sLogData)
        End While

        GetRoutineNum = sRval

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    GetRoutineName
    ' --------------------------------------------------------------------------------- 
    Private Function GetRoutineName(sLogData As String) As String

        Dim bFound As Boolean
        Dim nLen As Integer
        Dim I As Integer
        Dim sRval As String
        Dim sLine1 As String
        Dim sLine2 As String

        ' Get the 2nd line in the log - If it starts with the word OCCURRED, then
        ' the routine name is taken from that line
        nLen = Len(sLogData)

        ' Find the first line containing an error
        While (Not bFound) And (nLen <> 0)

            ' Get the first line
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine1 = Mid(sLogData, 1, I)

            ' Remove the first line from the log data
            sLogData = Mid(sLogData, I + 2, nLen - I)

            ' Get the 2nd line in the log
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine2 = Mid(sLogData, 1, I)

            ' Does it start with the word OCCURRED?
            If (InStr(1, UCase(sLine2), "OCCURRED", CompareMethod.Text) = 1) Or
                (InStr(1, UCase(sLine2), "OCCURED", CompareMethod.Text) = 1) Then
                sRval = ExtractData("routine", vbCrLf, sLine2 & vbCrLf)

                ' The name is the part after " ." when present, so the example above gives
                ' "DoWork". Otherwise the whole text after "routine" is kept.
                If Len(ExtractData(" .", vbCrLf, sRval & vbCrLf)) > 0 Then sRval = ExtractData(" .", vbCrLf, sRval & vbCrLf)
                bFound = True
            End If

            nLen = Len(sLogData)
        End While

        GetRoutineName = sRval

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    GetModule
    ' --------------------------------------------------------------------------------- 
    Private Function GetModule(sLogData As String) As String

        Dim bFound As Boolean
        Dim nLen As Integer
        Dim I As Integer
        Dim sRval As String
        Dim sLine1 As String
        Dim sLine2 As String

        ' Get the 2nd line in the log - If it starts with the word OCCURRED, then
        ' the module is taken from that line
        nLen = Len(sLogData)

        ' Find the first line containing an error
        While (Not bFound) And (nLen <> 0)

            ' Get the first line
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine1 = Mid(sLogData, 1, I)

            ' Remove the first line from the log data
            sLogData = Mid(sLogData, I + 2, nLen - I)

            ' Get the 2nd line in the log
            I = InStr(1, sLogData, vbCrLf, CompareMethod.Text)
            sLine2 = Mid(sLogData, 1, I)

            ' Does it start with the word OCCURRED?
            If (InStr(1, UCase(sLine2), "OCCURRED", CompareMethod.Text) = 1) Or
                (InStr(1, UCase(sLine2), "OCCURED", CompareMethod.Text) = 1) Then
                sRval = ExtractData("routine", vbCrLf, sLine2 & vbCrLf)

                ' The module is the text between "-" and " .", so the example above gives
                ' "modMain". Without " ." the whole text after "routine" is kept.
                If Len(ExtractData("-", " .", sRval)) > 0 Then sRval = ExtractData("-", " .", sRval)
                bFound = True
            End If

            nLen = Len(sLogData)
        End While

        GetModule = sRval

    End Function


    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    GetFileName
    ' DESCRIPTION:  Looks for the right-most back slash character in the string. If it
    '               finds it, the data to the right is assumed to be the file name
    ' --------------------------------------------------------------------------------- 
    Private Function GetFileName(sLogData As String) As String

        Dim bFound As Boolean
        Dim nLen As Integer
        Dim I As Integer
        Dim sRval As String

        nLen = Len(sLogData)
        I = nLen
        ' The scan runs from the right, so the last backslash wins. For example, "C:\App\x.dll"
        ' gives "x.dll". With no backslash the result is Nothing.
        While (Not bFound) And (I <> 0)

            ' If the character at I is a \ - the right side of the string is
            ' the filename of the string
            If Mid(sLogData, I, 1) = "\" Then
                sRval = Mid(sLogData, I + 1, nLen - I)
                bFound = True
            End If

            I = I - 1
        End While

        GetFileName = sRval

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    StripString
    ' DESCRIPTION:  Removes control characters from the data
    ' --------------------------------------------------------------------------------- 
    Private Function StripString(sData As String) As String

        Dim nIndex As Integer
        ' Replace any linefeed characters with ": " and the other control characters with nothing
        For nIndex = 0 To 16
            If nIndex = 10 Then
                sData = Replace(sData, Chr(nIndex), ": ", 1, -1, CompareMethod.Text)
            Else
                sData = Replace(sData, Chr(nIndex), "", 1, -1, CompareMethod.Text)
            End If
        Next nIndex
        StripString = sData

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    ValidateDate
    ' DESCRIPTION:  If the string passed in is a date object, it returns this string as
    '               a date object. If not, it returns the date 1/1/1998
    ' --------------------------------------------------------------------------------- 
    Private Function ValidateDate(sData As String) As Date

        If IsDate(sData) Then
            ValidateDate = CDate(sData)
        Else
            ValidateDate = CDate("1/1/1998")
        End If

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    ValidateLong
    ' DESCRIPTION:  If the string passed in is a number, returns this string as
    '               a long object. If not a number, returns zero
    ' --------------------------------------------------------------------------------- 
    Private Function ValidateLong(sData As String) As Long

        ' CLng rounds fractional text, so "12.6" gives 13. A numeric string outside the Long range
        ' passes IsNumeric and makes CLng throw, which ProcessLogFileData's inner Catch handles.
        ' Nothing and empty text give 0.
        If IsNumeric(sData) Then
            ValidateLong = CLng(sData)
        Else
            ValidateLong = 0
        End If

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    SQLFixup
    ' DESCRIPTION:  Replaces the characters ' | & - in sStr with SQL Char() expressions
    ' --------------------------------------------------------------------------------- 
    Private Function SQLFixup(sStr As String) As String

        ' bAll is False, so each search resumes after the inserted text. This matters because the
        ' replacement for "'" itself contains "'". The result only fits inside a single-quoted
        ' T-SQL literal; for example, "a'b" becomes "a' + Char(39)  + 'b".
        ReplaceChar(sStr, "'", "' + Char(39)  + '", CompareMethod.Text, False)
        ReplaceChar(sStr, "|", "' + Char(124) + '", CompareMethod.Text, False)
        ReplaceChar(sStr, "&", "' + Char(38)  + '", CompareMethod.Text, False)
        ReplaceChar(sStr, "-", "' + Char(45)  + '", CompareMethod.Text, False)
        Return sStr

    End Function

    ' ---------------------------------------------------------------------------------
    ' PROCEDURE:    ReplaceChar
    ' DESCRIPTION:  Replaces all instances on sChar with sReplace in sStr. Looks for
    '               occurrences of sChar with case sensitivity set by nCompareMode. If
    '               bAll is true, the search starts again from the beginning after each
    '               replacement (at most 200 times). If bAll is false, the search goes on
    '               right after each replacement
    ' --------------------------------------------------------------------------------- 
    Private Sub ReplaceChar(ByRef sStr As String, sChar As String, sReplace As String, nCompareMode As CompareMethod, bAll As Boolean)

        Dim sLeft As String
        Dim sTemp As String
        Dim nPos As Integer
        Dim nCount As Integer

        ' Find the first occurrence

        nCount = 0
        nPos = InStr(1, sStr, sChar, nCompareMode)

        ' Look for another occurrence

        While (nPos > 0) And (nCount < 200)
            sLeft = Left(sStr, nPos - 1)
            sTemp = sLeft & sReplace
            sTemp = sTemp & Mid(sStr, nPos + Len(sChar))
            sStr = sTemp

            ' If we replace all, start from the beginning of the string
            ' each time

            If bAll Then
                nPos = InStr(1, sStr, sChar, nCompareMode)
                nCount += 1
                ' Otherwise start searching from the first position right of
                ' the replace string
            Else
                ' The search resumes after the inserted text, so text inside sReplace is never
                ' replaced again.
                nPos = InStr(nPos + Len(sReplace), sStr, sChar, nCompareMode)
            End If
        End While

    End Sub

End Class
