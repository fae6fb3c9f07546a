' Reads training samples from a Jet database at msPath into arrays, builds the WHERE clause those
' queries share, runs the network over a record range to fill plot-output arrays, and exposes the
' network's settings as properties. GetDataSetSize, GetDataSet and GetSortedData all query a table
' whose name is the unique ID plus the long or short table suffix, and append the result of
' AddWhereStatement. That clause depends on the shared flags mbGlobal, mbDynamic and mbCluster, so
' those flags must be set before any reader runs. Each reader opens its own connection; GetDataSet
' and GetSortedData close it in a Finally block. The public members catch an exception only when
' FilterNativeException accepts it, and pass its native info to LogError, while GetSortedData lets
' errors reach its caller.
Option Strict On
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

Imports VelnoMex
Imports ZenveLor

Partial Public Class CNeuralNetwork
        Implements ISerializable

    'To serialize

    Public Function GetDataSetSize(ByVal sUniqueID As String, ByRef bLong As Boolean, sSymbol As String, dStartDate As Date, dEndDate As Date) As Integer

        ' Stays 0 when the table is missing or GetDataTable returns Nothing, so both cases report
        ' an empty data set. If an exception is caught, the function result is never assigned and
        ' the caller also gets 0.
        Dim lNumSamples As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            Dim bOk As Boolean
            Dim rsM As System.Data.DataTable
            Dim db As CADOConnection
            ' Uses the Jet 4.0 OLE DB provider with Mode=Share Deny None, so the same file can be
            ' opened again by the other readers.
            db = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

            db.Open()

            Dim sSQL As String
            Dim sDataTable As String
            ' For example, ID "ABC" with bLong True gives "ABC" followed by LONG_DATA_TABLE;
            ' GetDataSet and GetSortedData build the same name, so all three readers see one table
            ' per direction.
            sDataTable = sUniqueID & CStr(IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE))
            ' Checking for the table first means a missing table gives a count of 0 rather than a
            ' query error.
            bOk = db.TableExists(sDataTable)

            If bOk Then
                ' Uses the same arguments for AddWhereStatement as GetDataSet (individual 0,
                ' data-table form), so this count matches the number of rows GetDataSet would
                ' return for the same symbol and dates.
                sSQL = "SELECT * FROM [" & sDataTable & "]" & Me.AddWhereStatement(sSymbol, dStartDate, dEndDate, 0, True)
                rsM = db.GetDataTable(sSQL, sDataTable)
                If rsM Is Nothing Then
                    lNumSamples = 0
                Else
                    ' The whole filtered table is loaded only to read its row count.
                    lNumSamples = rsM.Rows.Count
                    rsM.Dispose()
                    rsM = Nothing
                End If
            End If
            db.Close()
            db.Dispose()

            GetDataSetSize = lNumSamples
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns either an empty string or a clause that starts with a space, so callers can append
    ''' it directly after the table name. Example: with mbGlobal False, mbDynamic True and
    ''' bDataTable True it gives " WHERE Symbol = 'X' AND Date &gt;= #s# AND TargetDate &lt; #e#".
    ''' With mbGlobal True, mbDynamic False, mbCluster True and bDataTable False it gives " WHERE
    ''' Individual = 3". With mbGlobal True and both other flags False it gives "".
    ''' </summary>
    Public Function AddWhereStatement(ByVal sSymbol As String, dStartDate As Date, dEndDate As Date, nIndividual As Integer, ByVal bDataTable As Boolean) As String

        Dim sNativeInfo As String = String.Empty

        Try
            Dim sRet As String = ""

            ' The symbol passes through SQLFixup before it goes inside the quotes, because it is
            ' concatenated into the SQL text.
            If Not mbGlobal Then
                'Just focus on some symbol
                sRet &= " WHERE Symbol = '" & SQLFixup(sSymbol) & "'"
            End If

            ' The connector is WHERE only when no symbol clause was written, which happens exactly
            ' when mbGlobal is True.
            If mbDynamic Then
                'Just use data between sStartDate and sEndDate
                sRet &= CStr(IIf(mbGlobal, " WHERE ", " AND "))

                If bDataTable Then
                    ' The range is half-open and spans two columns: rows start on or after
                    ' dStartDate, and their TargetDate falls before dEndDate. Dates are written in
                    ' US format inside # marks, which is how Jet reads date literals.
                    sRet &= "Date >= #" & DateFormatToUS(dStartDate) & "# AND TargetDate < #" & DateFormatToUS(dEndDate) & "#"
                Else
                    ' The non-data-table form matches the single day dEndDate; dStartDate is
                    ' ignored.
                    sRet &= "Date = #" & DateFormatToUS(dEndDate) & "#"
                End If
            End If

            ' The Individual filter is only ever added in the non-data-table form, so the data-set
            ' readers, which all pass True, never filter by individual.
            If mbCluster And Not bDataTable Then
                'Creates one network for individual
                sRet &= CStr(IIf((Not mbDynamic) And mbGlobal, " WHERE ", " AND "))
                sRet &= "Individual = " & nIndividual
            End If

            ' If an exception is caught, the function returns Nothing instead of a string.
            Return sRet
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills five parallel arrays, one entry per row, and returns the row count. When the table is
    ''' missing or GetDataTable returns Nothing, the arrays are not resized and keep whatever the
    ''' caller passed in.
    ''' </summary>
    Public Function GetDataSet(sUniqueID As String, ByVal nNumInputs As Short, ByRef afData(,) As Single, ByRef afTarget() As Single, ByRef anRec() As Integer, ByRef adDates() As Date, ByRef asSymbol() As String, ByVal bLong As Boolean, ByVal sSymbol As String, dStartDate As Date, dEndDate As Date) As Integer

        Dim lNumSamples As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            Dim rsM As System.Data.DataTable
            Dim i As Integer
            Dim j As Integer
            Dim db As CADOConnection
            db = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            Dim sSQL As String
            Dim sDataTable As String

            sDataTable = sUniqueID & CStr(IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE))

            db.Open()
            ' The inner Try/Finally closes and disposes the connection even if a row conversion
            ' throws; the exception then reaches the outer Catch and its filter.
            Try
            If Not db.TableExists(sDataTable) Then
                lNumSamples = 0
            Else
                sSQL = "SELECT * FROM [" & sDataTable & "]" & Me.AddWhereStatement(sSymbol, dStartDate, dEndDate, 0, True)
                rsM = db.GetDataTable(sSQL, sDataTable)
                If Not rsM Is Nothing Then
                    lNumSamples = rsM.Rows.Count

                    ' The first dimension is the sample and the second is the input. With zero
                    ' rows, each upper bound is -1, which gives empty arrays.
                    ReDim afData(lNumSamples - 1, nNumInputs - 1)
                    ReDim afTarget(lNumSamples - 1)
                    ReDim anRec(lNumSamples - 1)
                    ReDim adDates(lNumSamples - 1)
                    ReDim asSymbol(lNumSamples - 1)
                    With rsM
                        For j = 0 To lNumSamples - 1
                            ' The table must have the columns Rec, Symbol, Date, Target and Input1
                            ' to InputN; each conversion throws on a column that is missing or not
                            ' convertible.
                            anRec(j) = CInt(.Rows(j)("Rec"))
                            asSymbol(j) = CStr(.Rows(j)("Symbol"))
                            adDates(j) = CDate(rsM.Rows(j).Item("Date"))
                            afTarget(j) = CSng(.Rows(j)("Target"))
                            ' Column names are 1-based while the array is 0-based: with nNumInputs
                            ' 3, Input1, Input2 and Input3 go into columns 0, 1 and 2.
                            For i = 1 To nNumInputs
                                afData(j, i - 1) = CSng(.Rows(j)("Input" & i))
                            Next i
                        Next j
                        .Dispose()
                    End With
                    rsM = Nothing
                End If
            End If

            Finally
            db.Close()
            db.Dispose()
            End Try

            ' If an exception is caught, this line is skipped and the function returns 0.
            GetDataSet = lNumSamples
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Has no Catch, so database and conversion errors reach the caller. Returns the number
    ''' of rows copied, or 0 when GetDataTable returns Nothing.
    ''' </summary>
    Private Function GetSortedData(sUniqueID As String, ByRef afData() As Single, ByRef afTarget() As Single, bLong As Boolean, sSymbol As String, dStartDate As Date, dEndDate As Date, nIndividual As Integer, nVariable As Integer) As Integer

        Dim rsM As System.Data.DataTable = Nothing
        Dim lNumSamples As Integer
        Dim db As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        Dim i As Integer
        Dim sStep As String
        Dim sSQL As String
        Dim sDataTable As String
        Dim sInput As String
        Dim sTarget As String
        Dim sWhere As String

        ' The progress caption is built once, using the 1-based input number and mnNumInputs, and
        ' is then reused for every Message event below.
        sStep = TL("Creating Grid for " & CStr(IIf(bLong, "Long", "Short")) & " Network (Input " & nVariable & " of " & mnNumInputs & ").")

        ' Only one input column and the target are read, so each call yields the pairs for a
        ' single variable.
        sInput = "Input" & nVariable
        sTarget = "Target"

        db.Open()
        Try

        sDataTable = sUniqueID & CStr(IIf(bLong, LONG_DATA_TABLE, SHORT_DATA_TABLE))

        ' The data-table form is requested, so nIndividual has no effect on the clause built here.
        sWhere = AddWhereStatement(sSymbol, dStartDate, dEndDate, nIndividual, True)

        sSQL = "SELECT " & sInput & ", " & sTarget & " FROM [" & sDataTable & "]" & sWhere

        'Do not sort by USE as it aparently makes gaps between clusters for comment
        sSQL &= CStr(IIf(sWhere.Length = 0, " WHERE ", " AND ")) & "USE = 1"

        ' Sorting ascending on the chosen input keeps afData in non-decreasing order, and keeps
        ' each afTarget entry paired with its input.
        sSQL &= " ORDER BY " & sInput & " " & "ASC"

        rsM = db.GetDataTable(sSQL, sDataTable)

        If Not rsM Is Nothing Then
            lNumSamples = rsM.Rows.Count

            ' Both arrays are resized to exactly the row count and replace whatever the caller
            ' passed in.
            ReDim afData(lNumSamples - 1)
            ReDim afTarget(lNumSamples - 1)

            For i = 0 To lNumSamples - 1
                afTarget(i) = CSng(rsM.Rows(i)(sTarget))
                afData(i) = CSng(rsM.Rows(i)(sInput))
                ' Reports progress every 250 rows: for 1000 rows it reports at i = 0, 250, 500 and
                ' 750, with 250 shown as "25.00". At i = 0, the "#.00" format gives ".00".
                If i Mod 250 = 0 Then
                    RaiseEvent Message(sStep, TL("%1%", Format(CDbl(i) / CDbl(lNumSamples) * 100, "#.00")))
                End If
            Next i
            ' The closing message formats GRID_POINTS with the same pattern as the percentages
            ' above.
            RaiseEvent Message(sStep, TL("%1%", Format(GRID_POINTS, "#.00")))
            rsM.Dispose()
            rsM = Nothing
        End If
        Finally
        db.Close()
        db.Dispose()
        End Try

        ' Returns the loop counter. After a full loop it equals the row count, and when
        ' GetDataTable returns Nothing it is still 0.
        GetSortedData = i
    End Function

    ''' <summary>
    ''' Walks records 0 to lEndRec. Each record whose signal matches the direction (1 for long, 2
    ''' for short) consumes the next row of the matching data set and runs it through the network;
    ''' every other record gets 0. For example, with signals {1, 0, 1} and bLong True, record 0 uses
    ''' row 0, record 1 gets 0, and record 2 uses row 1. anSignals and the chosen output array need
    ''' at least lEndRec + 1 entries, afInputs needs mnNumInputs, and the data set needs one row per
    ''' matching signal.
    ''' </summary>
    Public Sub CalculatePlotOutput(bLong As Boolean, lEndRec As Integer, ByRef anSignals() As Short,
                                  ByRef afInputs() As Single, ByRef afDataSetLong(,) As Single, ByRef afDataSetShort(,) As Single, ByRef afOutputIndiLong() As Single, ByRef afOutputIndiShort() As Single)

        Dim lDataIndex As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim j As Integer

            'Run each data sample
            lDataIndex = 0
            ' lDataIndex advances only on matching records, so the data-set rows must be stored in
            ' the same order as the matching signals.
            For i = 0 To lEndRec
                'Is it a signal of interest (A long of a long data table or a short of a short data table)
                If anSignals(i) = CShort(IIf(bLong, 1, 2)) Then
                    For j = 0 To mnNumInputs - 1
                        'Long data table or short data tables
                        afInputs(j) = CSng(If(bLong, afDataSetLong(lDataIndex, j), afDataSetShort(lDataIndex, j)))
                    Next j
                    If bLong Then
                        ' afInputs is shared across iterations and is fully overwritten before
                        ' each RunNetwork call, so no values carry over from the previous sample.
                        afOutputIndiLong(i) = CSng(Me.RunNetwork(afInputs))
                    Else
                        afOutputIndiShort(i) = CSng(Me.RunNetwork(afInputs))
                    End If
                    lDataIndex = lDataIndex + 1
                Else
                    ' Only the output array for the current direction is written; the array for
                    ' the other direction is left untouched by this call.
                    If bLong Then
                        afOutputIndiLong(i) = 0
                    End If
                    If Not bLong Then
                        afOutputIndiShort(i) = 0
                    End If
                End If
            Next i
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Every property below follows the same pattern: the getter reads its field inside the
    ''' filtered Try, and the setter stores the value directly with no range check. mnNumInputs set
    ''' here controls how many columns CalculatePlotOutput copies and the total shown in the
    ''' GetSortedData progress text.
    ''' </summary>
    Public Property Inputs() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Inputs = mnNumInputs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Short)
            mnNumInputs = Value
        End Set
    End Property
    ''' <summary>
    ''' Longs and Shorts store their counts as separate fields; nothing in this file updates them
    ''' from the data-set readers.
    ''' </summary>
    Public Property Longs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Longs = mlNumLongs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mlNumLongs = Value
        End Set
    End Property

    Public Property Shorts() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Shorts = mlNumShorts
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mlNumShorts = Value
        End Set
    End Property
    ''' <summary>
    ''' This value is only stored and returned here; none of the methods above change it.
    ''' </summary>
    Public Property SamplesOutOfRange() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                SamplesOutOfRange = mnSamplesOutOfRange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnSamplesOutOfRange = Value
        End Set
    End Property

    ''' <summary>
    ''' HiddenNeurons and HiddenNeuronsTwo are stored independently of ExtraLayer, and nothing here
    ''' ties the two together.
    ''' </summary>
    Public Property HiddenNeurons() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HiddenNeurons = mnNumHiddenNeurons
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Short)
            mnNumHiddenNeurons = Value
        End Set
    End Property
    Public Property HiddenNeuronsTwo() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HiddenNeuronsTwo = mnNumHiddenNeuronsTwo
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Short)
            mnNumHiddenNeuronsTwo = Value
        End Set
    End Property
    Public Property Epochs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Epochs = mnNumEpochs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNumEpochs = Value
        End Set
    End Property
    Public Property ExtraLayer() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ExtraLayer = mbExtraLayer
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbExtraLayer = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever enuTransferFunction value is assigned; the setter does not check that it is a
    ''' defined member.
    ''' </summary>
    Public Property TransferFunction() As enuTransferFunction
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransferFunction = mnTransferFunction
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As enuTransferFunction)
            mnTransferFunction = Value
        End Set
    End Property
    ''' <summary>
    ''' The methods above do not read mnMaxSamples, so the readers return every row that matches
    ''' their filter.
    ''' </summary>
    Public Property MaxSamples() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MaxSamples = mnMaxSamples
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnMaxSamples = Value
        End Set
    End Property
    Public Property LearningRate() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                LearningRate = mfLearningRate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfLearningRate = Value
        End Set
    End Property
    Public Property Adaptive() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Adaptive = mbAdaptive
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbAdaptive = Value
        End Set
    End Property
    Public Property Momentum() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Momentum = mfMomentum
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfMomentum = Value
        End Set
    End Property
    Public Property MaxError() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MaxError = mfMaxError
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfMaxError = Value
        End Set
    End Property
    ''' <summary>
    ''' The value is stored as given; the setter does not check its sign or range.
    ''' </summary>
    Public Property OutlierStDev() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                OutlierStDev = mfOutlierStDev
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfOutlierStDev = Value
        End Set
    End Property

    Public Property WarmUp() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                WarmUp = mnWarmUp
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnWarmUp = Value
        End Set
    End Property
    ''' <summary>
    ''' DataMining closes the list of settings and, like the others, has a getter that catches
    ''' filtered exceptions and a setter that stores without checking.
    ''' </summary>
    Public Property DataMining() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DataMining = mbDataMining
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbDataMining = Value
        End Set
    End Property

End Class
