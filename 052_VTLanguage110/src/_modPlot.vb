#Region "Imports"

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Threading
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports Editor
#End Region

<CLSCompliant(False)> _
Partial Public Module _modPlot

    'Which kind of Object is this plot being routed to.
    Private Enum enuPlotType
        Plot
        PlotPrice
        PlotVol
        PlotTrend
        PlotPriceTrend
        PlotVolTrend
        PlotHist
    End Enum

    ''' <summary>
    ''' One named series, histogram or trend. Series fields and trend fields are used separately,
    ''' depending on nType.
    ''' </summary>
    Private Structure PlotStruct
        Dim sName As String
        Dim nType As enuPlotType    'Kind of plot object this instance has

        'Next ones are relevant for all but trends
        Dim nStartRec As Integer  'Record from which this plot was started
        Dim nEndRec As Integer  'Record on which this plot ended 
        Dim afValues As Single() 'Values of the plot line
        Dim lLineColor As Integer ' Line color of this plot
        Dim alLineColor As Integer() ' Multi Line colors of this plot
        Dim nLineStyle As enuLineStyle  'Line style of this plot
        Dim nLineWidth As Short  'width of line on that plot
        Dim afScaleMinValue As Single()   'Moving array of min values
        Dim afScaleMaxvalue As Single()   'Moving array of max values
        Dim nLineIndex As Integer  'Index in CPlottable object
        Dim bRealMinMax As Boolean  'Has Real Min and Max values been calculated for this PlotStruct

        'Next ones are relevant for trends only
        Dim afX1 As Single
        Dim afX2 As Single
        Dim afY1 As Single
        Dim afY2 As Single

        Dim fLevel As Single

        ''' <summary>
        ''' Copies the values so later changes to the caller's array do not alter the stored line.
        ''' afValues must not be Nothing.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal nType As enuPlotType, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal afValues As Single(), ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
            Me.sName = sName
            Me.nType = nType
            Me.nStartRec = nStart
            Me.nEndRec = nEnd
            ReDim Me.afValues(afValues.Length - 1)
            Array.Copy(afValues, Me.afValues, afValues.Length)
            Me.lLineColor = lLineColor
            Me.nLineStyle = nLineStyle
            Me.nLineWidth = nLineWidth
        End Sub

        ''' <summary>
        ''' Allocates a per-bar colour array the length of the values, so this line is drawn with
        ''' per-bar colours; lLineColor stays 0.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal nType As enuPlotType, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal afValues As Single(), ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
            Me.sName = sName
            Me.nType = nType
            Me.nStartRec = nStart
            Me.nEndRec = nEnd
            ReDim Me.afValues(afValues.Length - 1)
            Array.Copy(afValues, Me.afValues, afValues.Length)
            Me.nLineStyle = nLineStyle
            Me.nLineWidth = nLineWidth
            ReDim alLineColor(afValues.Length - 1)
        End Sub

        ''' <summary>
        ''' Trend entries get no afValues, so the per-series steps that check afValues skip them.
        ''' </summary>
        Public Sub New(ByVal sName As String, ByVal nType As enuPlotType, ByVal afX1 As Single, ByVal afY1 As Single, ByVal afX2 As Single, ByVal afY2 As Single, ByVal lLineColor As Integer, ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
            Me.sName = sName
            Me.nType = nType
            Me.afX1 = afX1
            Me.afX2 = afX2
            Me.afY1 = afY1
            Me.afY2 = afY2
            Me.lLineColor = lLineColor
            Me.nLineStyle = nLineStyle
            Me.nLineWidth = nLineWidth
        End Sub

    End Structure
    ''' <summary>
    ''' TypePlotData is a Structure, so Peek and Pop return copies. A field change only sticks when
    ''' the changed copy is pushed back, which is why every writer pops, edits and pushes under the
    ''' writer lock.
    ''' </summary>
    Private Structure TypePlotData

        Public oPlot As CSystemPlotBase 'Usually should be the plot, passed into this method.  However - in some special cases, for ex when this is
        'called from gridcells, this is not the case.  The purpose of this member is to support these cases in plot caching
        Dim oPlottable As CPlottableBase
        Dim bPlotted As Boolean
        Dim nLineCounter As Integer
        Dim atPlotStructs As PlotStruct()
        Dim atPlotPriceStructs As PlotStruct()
        Dim atPlotVolStructs As PlotStruct()
        Dim atPlotTrend As PlotStruct()
        Dim atPlotPriceTrend As PlotStruct()
        Dim atPlotVolTrend As PlotStruct()
        Dim atPlotHist As PlotStruct()
        Dim afMinScales As Single()   'Moving array of min values
        Dim afMaxScales As Single()   'Moving array of max values
        Dim afLabels As Single()  'Array of Labels to be used to create "synthetic" scale
    End Structure
    ''' <summary>
    ''' One lock guards both per-thread collections for all threads. Acquiring it throws
    ''' ApplicationException when the TIMEOUT expires.
    ''' </summary>
    Private moDataLock As New System.Threading.ReaderWriterLock
    ''' <summary>
    ''' Each managed thread owns one stack, so nested plots on the same thread get their own frames.
    ''' A thread with nothing pushed throws KeyNotFoundException on Pop or Peek.
    ''' </summary>
    Private mcolPlotData As New SortedList(Of Integer, Stack(Of TypePlotData))
    Private mcolPlotStack As New SortedList(Of Integer, Stack(Of Boolean))
    ''' <summary>
    ''' Equals Single.MinValue. It marks a missing value and is treated like NaN throughout.
    ''' </summary>
    Private Const FLRVALUE As Single = -3.4028235E+38F
    ''' <summary>
    ''' Milliseconds.
    ''' </summary>
    Private Const TIMEOUT As Integer = 10000 ' 10 seconds

#Region "CachedPlotHandling"
    'Starting caching the plot
    Friend Sub PushPlotObject(ByVal oPlot As CSystemPlotBase, ByVal oPlottable As CPlottableBase)
        Dim tPlotData As TypePlotData

        ' oPlot is the drawing target and may be Nothing; _PlotMultiple then draws nothing.
        tPlotData.oPlot = oPlot
        tPlotData.oPlottable = oPlottable
        tPlotData.bPlotted = False
        PushPlotData(tPlotData)
    End Sub
    'Stop caching the plot
    Friend Sub PopPlotObject()
        PopPlotData()
    End Sub
    'Create either new or add to existing PlotData object
    Private Sub PushPlotData(ByVal tPlotData As TypePlotData)
        ' The lock is acquired outside Try, so a timeout never reaches ReleaseWriterLock without
        ' the lock being held, which would throw.
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            ' Stacks are never removed; an emptied stack stays in the list.
            If Not mcolPlotData.ContainsKey(Thread.CurrentThread.ManagedThreadId) Then
                mcolPlotData.Add(Thread.CurrentThread.ManagedThreadId, New Stack(Of TypePlotData))
            End If
            mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub
    'Get the top most object of the stack.  Remove it from the stack, since this is the only place we get off of the stack
    Private Function PopPlotData() As TypePlotData
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            'Stack.Pop returns the top most item and removes it from the stack
            Return mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Function
    'Only the data, no popping from the stack
    Private Function PeekPlotData() As TypePlotData
        moDataLock.AcquireReaderLock(TIMEOUT)
        Try
            ' This returns a copy of the frame, so edits made to it are lost.
            Return mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Peek
        Finally
            moDataLock.ReleaseReaderLock()
        End Try
    End Function
    'This is called by all Plot methods, that accept line names. It might also be required by indicator library to make sure line numbers used for setting the line names are in sinc with plot
    'It stores current count and increments it by one.  Then returns stored count
    Private Function CreateNewLine() As Integer
        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
            CreateNewLine = tPlotData.nLineCounter
            tPlotData.nLineCounter += 1
            mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Function
    'This is called by plot methods to indicate, that this plot instance should be plotted
    Public Property _Plotted() As Boolean
        Get
            Dim sNativeError As String = String.Empty
            Try
                Return PeekPlotData.bPlotted
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

                'Display error message and write to error log
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.bPlotted = value
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        End Set
    End Property
    'Have Plot methods check if they should proceed with plotting
    Public Sub PushPlotFlag(ByVal bPlot As Boolean)
        Dim sNativeError As String = String.Empty
        Try
            ' The acquire sits inside the outer Try, so a timeout reaches the filter and the log.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                If Not mcolPlotStack.ContainsKey(Thread.CurrentThread.ManagedThreadId) Then
                    mcolPlotStack.Add(Thread.CurrentThread.ManagedThreadId, New Stack(Of Boolean))
                End If
                mcolPlotStack.Item(Thread.CurrentThread.ManagedThreadId).Push(bPlot)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    'Indictaor calculation methods are done with plot flag
    Public Sub PopPlotFlag()
        Dim sNativeError As String = String.Empty
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mcolPlotStack.Item(Thread.CurrentThread.ManagedThreadId).Pop()

            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    'Plot methods use this to check if they should proceed or not
    Public Function PeekPlotFlag() As Boolean
        Dim sNativeError As String = String.Empty
        Try
            moDataLock.AcquireReaderLock(TIMEOUT)
            Try
                PeekPlotFlag = mcolPlotStack.Item(Thread.CurrentThread.ManagedThreadId).Peek()

            Finally
                moDataLock.ReleaseReaderLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Function


#End Region
#Region "CollectingPlotStructures"

#Region "MethodsForStuffingPlotStructures"
    'For Methods that accept Name + Color + Width + Style + ArrayOfSingle
    <COTLanguageFunctions()> _
    Public Sub Plot(ByVal sName As String, ByVal afData As Single())
        Dim sNativeError As String = String.Empty
        Try
            ' The flag is checked before the frame is read.
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotStructs = .atPlotStructs
            End With

            ' GivenProperty.None marks that the caller gave neither colour nor width; the Blue, 1 and
            ' solid arguments fill the parameter list.
            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.None, False, enuPlotType.Plot, 0, 0, atPlotStructs)

            ' Pop the current frame again instead of pushing the copy read above. The handler sets
            ' _Plotted, which pops and pushes the frame itself, and pushing the stale copy would
            ' undo that. Only the struct array, which the handler may have reallocated ByRef, is
            ' written back.
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotStructs = atPlotStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub Plot(ByVal sName As String, ByVal afData As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotStructs = .atPlotStructs
            End With

            ' GivenProperty.Color marks that only the colour came from the caller.
            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, ColorName, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.Color, False, enuPlotType.Plot, 0, 0, atPlotStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotStructs = atPlotStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub Plot(ByVal sName As String, ByVal afData As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotStructs = .atPlotStructs
            End With

            ' GivenProperty.ColorWidth marks that the caller gave both colour and width.
            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.Plot, 0, 0, atPlotStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotStructs = atPlotStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    'For Methods that accept Bar + Name + Color + Width + single value
    <COTLanguageFunctions(False)> _
    Public Sub _Plot(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotStructs = .atPlotStructs
            End With

            ' bColorArray is False, so no per-bar colour array is started when no colour is given.
            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, False, CPlottableBase.GivenProperty.None, False, enuPlotType.Plot, 0, 0, atPlotStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotStructs = atPlotStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _Plot(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotStructs = .atPlotStructs
            End With

            ' bColorArray is True, so each bar keeps the colour passed with it.
            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, ColorName, 1, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.Color, False, enuPlotType.Plot, 0, 0, atPlotStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotStructs = atPlotStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _Plot(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotStructs = .atPlotStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.Plot, 0, 0, atPlotStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotStructs = atPlotStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    ''' <summary>
    ''' Stores one bar of a named line. The first call for a name creates the line, and later calls
    ''' only write bar nBar. Bars below 0 or at or above NumRec are dropped silently.
    ''' </summary>
    Private Sub HandlePlotInstanceWithbar(ByVal oPlottable As CPlottableBase, ByVal nBar As Integer, ByVal sName As String, ByVal fData As Single, ByVal fLevel As Single, ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal bColorArray As Boolean, ByVal nProperty As CPlottableBase.GivenProperty, ByVal bScale As Boolean, ByVal nType As enuPlotType, ByVal fMin As Single, ByVal fMax As Single, ByRef atLocal As PlotStruct())
        Dim bFound As Boolean
        Dim nIndex As Integer
        Dim lColor As Integer

        ' ToWin32 yields a Win32 COLORREF in 0x00BBGGRR order; for example Color.Blue becomes
        ' &HFF0000.
        lColor = System.Drawing.ColorTranslator.ToWin32(ColorName)

        If oPlottable Is Nothing Then Exit Sub
        'Mark this plot as plotted
        _Plotted = True

        bFound = IsInPlotStructsCollection(sName, atLocal, nIndex)

        'If this is a new line for this plot, create a new PlotStruct object, otherwise just add data to the existing one
        If Not bFound Then
            'Create new PlotStruct, initiate it with data + color + style and width and add it to the collection
            If Not CreatePlotInstanceWithBar(oPlottable, nBar, sName, fData, lColor, nWidth, nStyle, bColorArray, nProperty, nType, nIndex, atLocal) Then
                Exit Sub
            End If
            ' The histogram level is taken only when the line is created. Later bars with another
            ' base level do not change it.
            If nType = enuPlotType.PlotHist Then
                atLocal(nIndex).fLevel = fLevel
            End If
        Else
            'If this is an existing line - continue adding data
            If nIndex > -1 AndAlso (nBar >= 0) AndAlso (nBar < SymbolData.NumRec) Then ' It is used in loops - so more data is probably coming
                'Array is already redimensioned - just add values
                atLocal(nIndex).afValues(nBar) = fData
                If bColorArray Then
                    ' The per-bar colour array is created on first need with NumRec entries, and
                    ' bars never given a colour keep 0.
                    If atLocal(nIndex).alLineColor Is Nothing Then ReDim atLocal(nIndex).alLineColor(SymbolData.NumRec - 1)
                    atLocal(nIndex).alLineColor(nBar) = lColor
                    ' Pushes this bar's colour to the plottable without resetting its other
                    ' properties.
                    Call ResetInstanceOfPlotStruct(nBar, nProperty, oPlottable, atLocal(nIndex), False)
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Trend without its own scale bounds.
    ''' </summary>
    Private Sub HandleTrend(ByVal sName As String, ByVal afX1 As Single, ByVal afY1 As Single, ByVal afX2 As Single, ByVal afY2 As Single, ByVal colorName As System.Drawing.Color, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal nPlotType As enuPlotType, ByVal nType As CPlottableBase.GivenProperty)
        Call HandleTrend(sName, afX1, afY1, afX2, afY2, colorName, nWidth, nStyle, nPlotType, nType, False, 0, 0)
    End Sub

#End Region
#Region "MethodsForStuffingPriceAndVolPlotStructures"
    'For Methods that accept Name + Color + Width + Style + ArrayOfSingle
    <COTLanguageFunctions()> _
    Public Sub PlotPrice(ByVal sName As String, ByVal afData As Single())
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotPriceStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotPriceStructs = .atPlotPriceStructs
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.None, False, enuPlotType.PlotPrice, 0, 0, atPlotPriceStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotPriceStructs = atPlotPriceStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotPrice(ByVal sName As String, ByVal afData As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotPriceStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotPriceStructs = .atPlotPriceStructs
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, ColorName, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.Color, False, enuPlotType.PlotPrice, 0, 0, atPlotPriceStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotPriceStructs = atPlotPriceStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotPrice(ByVal sName As String, ByVal afData As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotPriceStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotPriceStructs = .atPlotPriceStructs
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.PlotPrice, 0, 0, atPlotPriceStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotPriceStructs = atPlotPriceStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotPrice(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotPriceStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotPriceStructs = .atPlotPriceStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, False, CPlottableBase.GivenProperty.None, False, enuPlotType.PlotPrice, 0, 0, atPlotPriceStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotPriceStructs = atPlotPriceStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotPrice(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotPriceStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotPriceStructs = .atPlotPriceStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, ColorName, 1, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.Color, False, enuPlotType.PlotPrice, 0, 0, atPlotPriceStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotPriceStructs = atPlotPriceStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotPrice(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotPriceStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotPriceStructs = .atPlotPriceStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.PlotPrice, 0, 0, atPlotPriceStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotPriceStructs = atPlotPriceStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotVolume(ByVal sName As String, ByVal afData As Single())
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotVolStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotVolStructs = .atPlotVolStructs
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.None, False, enuPlotType.PlotVol, 0, 0, atPlotVolStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotVolStructs = atPlotVolStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotVolume(ByVal sName As String, ByVal afData As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotVolStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotVolStructs = .atPlotVolStructs
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, ColorName, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.Color, False, enuPlotType.PlotVol, 0, 0, atPlotVolStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotVolStructs = atPlotVolStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotVolume(ByVal sName As String, ByVal afData As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotVolStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotVolStructs = .atPlotVolStructs
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, 0, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.PlotVol, 0, 0, atPlotVolStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotVolStructs = atPlotVolStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotVolume(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotVolStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotVolStructs = .atPlotVolStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, False, CPlottableBase.GivenProperty.None, False, enuPlotType.PlotVol, 0, 0, atPlotVolStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotVolStructs = atPlotVolStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotVolume(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotVolStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotVolStructs = .atPlotVolStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, ColorName, 1, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.Color, False, enuPlotType.PlotVol, 0, 0, atPlotVolStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotVolStructs = atPlotVolStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotVolume(ByVal nBar As Integer, ByVal sName As String, ByVal ffData As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotVolStructs As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotVolStructs = .atPlotVolStructs
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, ffData, 0, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.PlotVol, 0, 0, atPlotVolStructs)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotVolStructs = atPlotVolStructs
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotTrendLine(ByVal Name As String, ByVal aFX1 As Single, ByVal aFY1 As Single, ByVal aFX2 As Single, ByVal aFY2 As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            ' Trend on the indicator pane, which is drawn against the shared scale arrays.
            Call HandleTrend(Name, aFX1, aFY1, aFX2, aFY2, System.Drawing.Color.Blue, 1S, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotTrend, CPlottableBase.GivenProperty.None)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotTrendLine(ByVal Name As String, ByVal aFX1 As Single, ByVal aFY1 As Single, ByVal aFX2 As Single, ByVal aFY2 As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            Call HandleTrend(Name, aFX1, aFY1, aFX2, aFY2, ColorName, 1S, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotTrend, CPlottableBase.GivenProperty.Color)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotTrendLine(ByVal Name As String, ByVal aFX1 As Single, ByVal aFY1 As Single, ByVal aFX2 As Single, ByVal aFY2 As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            Call HandleTrend(Name, aFX1, aFY1, aFX2, aFY2, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotTrend, CPlottableBase.GivenProperty.ColorWidth)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotPriceTrendLine(ByVal Name As String, ByVal FX1 As Single, ByVal FY1 As Single, ByVal FX2 As Single, ByVal FY2 As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            ' Trend on the price pane, which uses that pane's own scale.
            Call HandleTrend(Name, FX1, FY1, FX2, FY2, System.Drawing.Color.Blue, 1S, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotPriceTrend, CPlottableBase.GivenProperty.None)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotPriceTrendLine(ByVal Name As String, ByVal FX1 As Single, ByVal FY1 As Single, ByVal FX2 As Single, ByVal FY2 As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            Call HandleTrend(Name, FX1, FY1, FX2, FY2, ColorName, 1S, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotPriceTrend, CPlottableBase.GivenProperty.Color)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotPriceTrendLine(ByVal Name As String, ByVal FX1 As Single, ByVal FY1 As Single, ByVal FX2 As Single, ByVal FY2 As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            Call HandleTrend(Name, FX1, FY1, FX2, FY2, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotPriceTrend, CPlottableBase.GivenProperty.ColorWidth)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotVolumeTrendLine(ByVal Name As String, ByVal FX1 As Single, ByVal FY1 As Single, ByVal FX2 As Single, ByVal FY2 As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            ' Trend on the volume pane, which uses that pane's own scale.
            Call HandleTrend(Name, FX1, FY1, FX2, FY2, System.Drawing.Color.Blue, 1S, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotVolTrend, CPlottableBase.GivenProperty.None)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotVolumeTrendLine(ByVal Name As String, ByVal FX1 As Single, ByVal FY1 As Single, ByVal FX2 As Single, ByVal FY2 As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            Call HandleTrend(Name, FX1, FY1, FX2, FY2, ColorName, 1S, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotVolTrend, CPlottableBase.GivenProperty.Color)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotVolumeTrendLine(ByVal Name As String, ByVal FX1 As Single, ByVal FY1 As Single, ByVal FX2 As Single, ByVal FY2 As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            Call HandleTrend(Name, FX1, FY1, FX2, FY2, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, enuPlotType.PlotVolTrend, CPlottableBase.GivenProperty.ColorWidth)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotHist(ByVal sName As String, ByVal afData As Single(), ByVal afBaseLevel As Single())
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            ' A Nothing or empty data array is ignored before any plot data is read.
            If afData Is Nothing OrElse afData.Length = 0 Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotHist As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotHist = .atPlotHist
            End With

            ' The base level for the whole histogram is the last record of afBaseLevel, which must
            ' have at least NumRec entries.
            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, afBaseLevel(SymbolData.NumRec - 1), System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.None, False, enuPlotType.PlotHist, 0, 0, atPlotHist)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotHist = atPlotHist
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotHist(ByVal sName As String, ByVal afData As Single(), ByVal afBaseLevel As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            If afData Is Nothing OrElse afData.Length = 0 Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotHist As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotHist = .atPlotHist
            End With

            ' ColorWidth is passed because this overload supplies both colour and width.
            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, afBaseLevel(SymbolData.NumRec - 1), ColorName, nWidth, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.PlotHist, 0, 0, atPlotHist)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotHist = atPlotHist
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions()> _
    Public Sub PlotHist(ByVal sName As String, ByVal afData As Single(), ByVal afBaseLevel As Single(), <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            If afData Is Nothing OrElse afData.Length = 0 Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotHist As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotHist = .atPlotHist
            End With

            Call HandlePlotInstanceNoBar(oPlottable, sName, afData, afBaseLevel(SymbolData.NumRec - 1), ColorName, 1, enuLineStyle.enuLineStyleSolid, CPlottableBase.GivenProperty.Color, False, enuPlotType.PlotHist, 0, 0, atPlotHist)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotHist = atPlotHist
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotHist(ByVal nBar As Integer, ByVal sName As String, ByVal fData As Single, ByVal fBaseLevel As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotHist As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotHist = .atPlotHist
            End With

            ' The per-bar histogram keeps fBaseLevel only from the call that creates the line.
            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, fData, fBaseLevel, System.Drawing.Color.Blue, 1, enuLineStyle.enuLineStyleSolid, False, CPlottableBase.GivenProperty.None, False, enuPlotType.PlotHist, 0, 0, atPlotHist)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotHist = atPlotHist
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotHist(ByVal nBar As Integer, ByVal sName As String, ByVal fData As Single, ByVal fBaseLevel As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotHist As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotHist = .atPlotHist
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, fData, fBaseLevel, ColorName, nWidth, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.ColorWidth, False, enuPlotType.PlotHist, 0, 0, atPlotHist)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotHist = atPlotHist
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotHist(ByVal nBar As Integer, ByVal sName As String, ByVal fData As Single, ByVal fBaseLevel As Single, <COTLangIgnore()> ByVal ColorName As System.Drawing.Color)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim oPlottable As CPlottableBase
            Dim atPlotHist As PlotStruct()
            With PeekPlotData()
                oPlottable = .oPlottable
                atPlotHist = .atPlotHist
            End With

            Call HandlePlotInstanceWithbar(oPlottable, nBar, sName, fData, fBaseLevel, ColorName, 1, enuLineStyle.enuLineStyleSolid, True, CPlottableBase.GivenProperty.Color, False, enuPlotType.PlotHist, 0, 0, atPlotHist)

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                tPlotData.atPlotHist = atPlotHist
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    ''' <summary>
    ''' Sets the scale for one bar. On the first call the arrays do not exist yet, so both are
    ''' filled over every bar with the given values and nBar is ignored. Later calls change only bar
    ''' nBar, and out-of-range bars are dropped.
    ''' </summary>
    Public Sub _SetScales(ByVal nBar As Integer, ByVal fMinScale As Single, ByVal fMaxScale As Single)
        Dim atScalesMax As Single() = Nothing 'No initial scale - first run - fill with nohing
        Dim atScalesMin As Single()

        Dim tData As TypePlotData


        If Not PeekPlotFlag() Then Exit Sub

        ' NumRec is read once so that the array sizes and the bar bounds agree within this call.
        Dim nNumRecToLocal As Integer = SymbolData.NumRec

        'Use local variables for performance
        tData = PeekPlotData()
        ' Single() is a reference type, so the per-bar writes below go straight into the arrays
        ' the frame holds. The write-back matters only for arrays allocated on the first call.
        With tData
            atScalesMax = .afMaxScales  'Array of max values could be nothing - hence existing array could be passed as parameter
            atScalesMin = .afMinScales  'Array of min values could be nothing - hence existing array could be passed as parameter
        End With

        'Route NAN's and Flat Lines into regular one - one's only.
        If Single.IsNaN(fMaxScale) OrElse fMaxScale = FLRVALUE OrElse fMaxScale < fMinScale Then 'This might occure if someone calulates scales himself 
            fMaxScale = fMinScale
        End If

        'If arrays of scales are not already created - create them and initialize them with some limited valies
        If atScalesMin Is Nothing OrElse atScalesMax Is Nothing Then
            ReDim atScalesMin(nNumRecToLocal - 1)
            ReDim atScalesMax(nNumRecToLocal - 1)
            ' A NaN or FLRVALUE value on the first call leaves that array at the zeros from ReDim.
            If Not Single.IsNaN(fMinScale) AndAlso fMinScale <> FLRVALUE Then Call InitSingleArray(atScalesMin, fMinScale)
            If Not Single.IsNaN(fMaxScale) AndAlso fMaxScale <> FLRVALUE Then Call InitSingleArray(atScalesMax, fMaxScale)
        Else
            'Add only those doroward which are not NAN
            If nBar < nNumRecToLocal AndAlso nBar >= 0 Then
                If Not Single.IsNaN(fMinScale) AndAlso fMinScale <> FLRVALUE Then atScalesMin(nBar) = fMinScale
                If Not Single.IsNaN(fMaxScale) AndAlso fMaxScale <> FLRVALUE Then atScalesMax(nBar) = fMaxScale
            End If
        End If

        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            tData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
            With tData
                'Discard these scales(arrays weren't changed if SetScales was called on some other instance of plot) and use the ones recreated in here
                .afMaxScales = atScalesMax
                .afMinScales = atScalesMin
            End With
            mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' Stores the caller's arrays by reference without copying, so later changes by the caller show
    ''' up in the plot. Once a min array is set, _PlotMultiple skips automatic scaling.
    ''' </summary>
    <COTLanguageFunctions()> _
    Public Sub SetScales(ByVal afMinScales As Single(), ByVal afMaxScales As Single())
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim tData As TypePlotData

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                tData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
                With tData
                    'Discard these scales(arrays weren't changed if SetScales was called on some other instance of plot) and use the ones recreated in here
                    .afMaxScales = afMaxScales
                    .afMinScales = afMinScales
                End With
                mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tData)
            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    ''' <summary>
    ''' Only the last element of the array becomes a label, and each call adds one.
    ''' </summary>
    <COTLanguageFunctions()> _
    Public Sub PlotLabel(ByVal afValues As Single())
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Use local variables for performance
            Dim fValue As Single

            If afValues Is Nothing OrElse afValues.Length = 0 Then Exit Sub

            fValue = afValues(afValues.Length - 1)

            Call AddLabels(fValue)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    <COTLanguageFunctions(False)> _
    Public Sub _PlotLabel(ByVal nBar As Integer, ByVal fValue As Single)
        Dim sNativeError As String = String.Empty
        Try
            If Not PeekPlotFlag() Then Exit Sub

            'Only the label of the last bar is used
            If nBar = SymbolData.NumRec - 1 Then
                Call AddLabels(fValue)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    ''' <summary>
    ''' Every call appends one label, so duplicates are kept. ReDim Preserve to Length adds exactly
    ''' one slot: a length of 2 becomes indices 0..2.
    ''' </summary>
    Private Sub AddLabels(ByVal fValue As Single)
        _Plotted = True
        moDataLock.AcquireWriterLock(TIMEOUT)

        Try
            Dim tPlotData As TypePlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
            With tPlotData
                If .afLabels Is Nothing Then
                    ReDim .afLabels(0)
                Else
                    ReDim Preserve .afLabels(.afLabels.Length)
                End If
                .afLabels((.afLabels.Length - 1)) = fValue
            End With
            mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub

    ' Actual function wirh main logic
    Public Sub _PlotMultiple()
        Dim sNativeError As String = String.Empty
        Dim tPlotData As TypePlotData
        Dim objPlot As CSystemPlotBase

        Dim afMax As Single()
        Dim afMin As Single()

        Dim nNumRecs As Integer
        Dim bScaleSet As Boolean = False

        Try
            tPlotData = PeekPlotData()
            objPlot = tPlotData.oPlot

            'Might happen with cached plots of gridcell. There now is no way of linking cached plot to plot control
            'Consider cached plotobject empty if target is nothing
            If objPlot Is Nothing Then
                Exit Sub
            End If

            'Fixing input data for plots
            If tPlotData.atPlotTrend IsNot Nothing Then
                For nCount As Integer = 0 To tPlotData.atPlotTrend.Length - 1
                    FixInputData(tPlotData.atPlotTrend(nCount), enuPlotType.PlotTrend)
                Next
            End If

            ' Scales are computed only when neither SetScales nor _SetScales stored a min array.
            ' The result is kept in this local copy and not pushed back to the frame, so each call
            ' computes it again.
            If tPlotData.afMinScales Is Nothing Then
                nNumRecs = SymbolData.NumRec
                ' These zero arrays survive only if no group has data. Otherwise the first
                ' non-empty group replaces them with its first line's arrays.
                ReDim afMin(nNumRecs - 1)
                ReDim afMax(nNumRecs - 1)

                'Calculate min and max scale for trends first
                Call GetMinAndMaxForWholePlot(tPlotData.atPlotTrend, nNumRecs, bScaleSet, afMin, afMax)
                'Handle regular plot
                Call GetMinAndMaxForWholePlot(tPlotData.atPlotStructs, nNumRecs, bScaleSet, afMin, afMax)
                'Handle Histogram Plots
                Call GetMinAndMaxForWholePlot(tPlotData.atPlotHist, nNumRecs, bScaleSet, afMin, afMax)

                tPlotData.afMinScales = afMin
                tPlotData.afMaxScales = afMax
            End If

            'Plot standard values first
            Call PlotPlotsWithScales(objPlot, enuPlotType.Plot, tPlotData.atPlotStructs, tPlotData.afMinScales, tPlotData.afMaxScales)
            Call PlotPlotsNoScales(objPlot, enuPlotType.PlotPrice, tPlotData.atPlotPriceStructs)
            Call PlotPlotsNoScales(objPlot, enuPlotType.PlotVol, tPlotData.atPlotVolStructs)
            Call PlotTrendLines(objPlot, enuPlotType.PlotTrend, tPlotData.atPlotTrend, tPlotData.afMinScales, tPlotData.afMaxScales)
            Call PlotTrendLines(objPlot, enuPlotType.PlotPriceTrend, tPlotData.atPlotPriceTrend, tPlotData.afMinScales, tPlotData.afMaxScales)
            Call PlotTrendLines(objPlot, enuPlotType.PlotVolTrend, tPlotData.atPlotVolTrend, tPlotData.afMinScales, tPlotData.afMaxScales)
            Call PlotPlotsWithScales(objPlot, enuPlotType.PlotHist, tPlotData.atPlotHist, tPlotData.afMinScales, tPlotData.afMaxScales)

            'Either all scales were calculated by the indicator or producing indicators set them by calling SetScales method. In both cases -
            'Absence of both PlotStructs dictionary items shouldn't be an issue:  Scales guys will print
            'Presence of 1 or both PlotStructs dictionary items implies plot exists and hence scales don't need to be set/recalculated, just exhitibted
            If (Not tPlotData.atPlotStructs Is Nothing AndAlso tPlotData.atPlotStructs.Length > 0) OrElse _
               (Not tPlotData.atPlotTrend Is Nothing AndAlso tPlotData.atPlotTrend.Length > 0) OrElse _
               (Not tPlotData.atPlotHist Is Nothing AndAlso tPlotData.atPlotHist.Length > 0) Then
                'Only full scale if we don't have an exact array to plot labels on the existing scale
                If (tPlotData.afLabels Is Nothing) Then

                    'If user labels are nothing, produce a full automatic scale
                    objPlot.PlotFullScaleAuto(tPlotData.afMinScales, tPlotData.afMaxScales)
                Else
                    Call PlotScaleLabels(objPlot, tPlotData.afMinScales, tPlotData.afMaxScales, tPlotData.afLabels)

                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeError)

            'Display error message and write to error log
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, False)
        End Try
    End Sub
    ''' <summary>
    ''' X coordinates go through CInt, which rounds to the nearest integer with ties to even. For
    ''' example 2.5 gives 2 and 3.5 gives 4. Only plain trends receive the scale arrays; price and
    ''' volume trends are drawn on their panes' own scales.
    ''' </summary>
    Private Sub PlotTrendLines(ByVal oPlot As CSystemPlotBase, ByVal nType As enuPlotType, ByVal atPlots As PlotStruct(), ByVal afMinScales As Single(), ByVal afMaxScales As Single())
        Dim nCount As Integer
        Dim nNumTrend As Integer

        'No trend lines for this type of plot.
        If atPlots Is Nothing Then Exit Sub

        nNumTrend = atPlots.Length
        ' Marks the frame plotted whenever the array exists, even when it is empty.
        _Plotted = True
        'Plot trend lines
        If nType = enuPlotType.PlotTrend Then
            For nCount = 0 To nNumTrend - 1
                oPlot.PlotFullLine(CInt(atPlots(nCount).afX1), atPlots(nCount).afY1, CInt(atPlots(nCount).afX2), atPlots(nCount).afY2, atPlots(nCount).lLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth, afMinScales, afMaxScales)
            Next
        ElseIf nType = enuPlotType.PlotPriceTrend Then
            For nCount = 0 To nNumTrend - 1
                oPlot.PlotPriceLine(CInt(atPlots(nCount).afX1), atPlots(nCount).afY1, CInt(atPlots(nCount).afX2), atPlots(nCount).afY2, atPlots(nCount).lLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth)
            Next
        ElseIf nType = enuPlotType.PlotVolTrend Then
            For nCount = 0 To nNumTrend - 1
                oPlot.PlotVolumeLine(CInt(atPlots(nCount).afX1), atPlots(nCount).afY1, CInt(atPlots(nCount).afX2), atPlots(nCount).afY2, atPlots(nCount).lLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth)
            Next
        End If

    End Sub
    ''' <summary>
    ''' Draws indicator lines or histograms against the shared scale arrays. A struct with a per-bar
    ''' colour array uses the coloured variant.
    ''' </summary>
    Private Sub PlotPlotsWithScales(ByVal oPlot As CSystemPlotBase, ByVal nType As enuPlotType, ByVal atPlots As PlotStruct(), ByVal afMinScales As Single(), ByVal afMaxScales As Single())
        Dim nCount As Integer
        Dim nNumPlots As Integer
        Dim afHistMid As Single()
        'No lines for this type of plot.
        If atPlots Is Nothing Then Exit Sub

        nNumPlots = atPlots.Length
        _Plotted = True

        'Plot lines, which are dependant on scaling first
        If nType = enuPlotType.Plot Then
            For nCount = 0 To nNumPlots - 1
                If atPlots(nCount).alLineColor Is Nothing Then
                    oPlot.PlotFullIndicator(atPlots(nCount).nStartRec, atPlots(nCount).nEndRec, atPlots(nCount).afValues, atPlots(nCount).lLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth, afMinScales, afMaxScales)
                Else
                    oPlot.PlotFullIndicatorWithColors(atPlots(nCount).nStartRec, atPlots(nCount).nEndRec, atPlots(nCount).afValues, atPlots(nCount).alLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth, afMinScales, afMaxScales)

                End If

            Next
            ' Signals are drawn once, after all lines and only when the line array exists, using
            ' the same scales.
            oPlot.PlotFullSignals(GetSignalObj, afMinScales, afMaxScales)
        ElseIf nType = enuPlotType.PlotHist Then
            'Get it before stuffing array
            ReDim afHistMid(nNumPlots - 1)
            For nCount = 0 To nNumPlots - 1
                afHistMid(nCount) = atPlots(nCount).fLevel
            Next
            For nCount = 0 To nNumPlots - 1
                If atPlots(nCount).alLineColor Is Nothing Then
                    oPlot.PlotFullHistogram(atPlots(nCount).nStartRec, atPlots(nCount).nEndRec, atPlots(nCount).fLevel, atPlots(nCount).afValues, atPlots(nCount).lLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth, afMinScales, afMaxScales)
                Else
                    oPlot.PlotFullHistogramWithColors(atPlots(nCount).nStartRec, atPlots(nCount).nEndRec, atPlots(nCount).fLevel, atPlots(nCount).afValues, atPlots(nCount).alLineColor, atPlots(nCount).nLineStyle, atPlots(nCount).nLineWidth, afMinScales, afMaxScales)

                End If

            Next

        End If

    End Sub
    ''' <summary>
    ''' Each label is its value as text. CStr uses the current culture, so 1.5 may appear as "1,5".
    ''' CShort throws OverflowException for more than 32767 levels.
    ''' </summary>
    Private Sub PlotScaleLabels(ByVal oPlot As CSystemPlotBase, ByVal afMin As Single(), ByVal afMax As Single(), ByVal afLevels As Single())
        Dim sLabels As String() = Nothing
        Dim nCount As Integer
        ReDim sLabels(afLevels.Length - 1)

        For nCount = 0 To sLabels.Length - 1
            sLabels(nCount) = CStr(afLevels(nCount))
        Next
        oPlot.PlotFullScaleCustom(CShort(afLevels.Length), afLevels, sLabels, afMin, afMax, True, &HFF)


    End Sub
    'This part is extracted to handle plotting of CachedplotObjects
    'Plot regular values for pricelib and volumelib
    Private Sub PlotPlotsNoScales(ByVal oPlot As CSystemPlotBase, ByVal nType As enuPlotType, ByVal atLocal As PlotStruct())
        Dim nCount As Integer
        Dim nNumPlots As Integer
        'No lines for this type of plot.
        If atLocal Is Nothing Then Exit Sub

        _Plotted = True

        nNumPlots = atLocal.Length

        'Plot lines, which are independant on scaling - price and volume
        If nType = enuPlotType.PlotPrice Then
            'Plot lines
            For nCount = 0 To nNumPlots - 1
                FixInputData(atLocal(nCount), nType)
                If atLocal(nCount).alLineColor Is Nothing Then
                    oPlot.PlotPriceIndicator(atLocal(nCount).nStartRec, atLocal(nCount).nEndRec, atLocal(nCount).afValues, atLocal(nCount).lLineColor, atLocal(nCount).nLineStyle, atLocal(nCount).nLineWidth)
                Else
                    oPlot.PlotPriceIndicatorWithColors(atLocal(nCount).nStartRec, atLocal(nCount).nEndRec, atLocal(nCount).afValues, atLocal(nCount).alLineColor, atLocal(nCount).nLineStyle, atLocal(nCount).nLineWidth)

                End If

            Next
        ElseIf nType = enuPlotType.PlotVol Then
            'Plot lines
            For nCount = 0 To nNumPlots - 1
                FixInputData(atLocal(nCount), nType)
                If atLocal(nCount).alLineColor Is Nothing Then
                    oPlot.PlotVolumeIndicator(atLocal(nCount).nStartRec, atLocal(nCount).nEndRec, atLocal(nCount).afValues, atLocal(nCount).lLineColor, atLocal(nCount).nLineStyle, atLocal(nCount).nLineWidth)
                Else
                    oPlot.PlotVolumeIndicatorWithColors(atLocal(nCount).nStartRec, atLocal(nCount).nEndRec, atLocal(nCount).afValues, atLocal(nCount).alLineColor, atLocal(nCount).nLineStyle, atLocal(nCount).nLineWidth)

                End If

            Next
            'Plot Volume signals
            oPlot.PlotVolumeSignals(GetSignalObj)

        End If


    End Sub
    'Compare input array of mins with a new value and replace those which are larger than the new value with a new value
    Private Sub SetMinMaxScaleInArray(ByRef afScales As Single(), ByVal fValue As Single, ByVal bMinScale As Boolean)
        Dim nCount As Integer

        If bMinScale Then
            For nCount = 0 To afScales.Length - 1
                If afScales(nCount) > fValue Then afScales(nCount) = fValue
            Next
        Else
            For nCount = 0 To afScales.Length - 1
                If afScales(nCount) < fValue Then afScales(nCount) = fValue
            Next
        End If

    End Sub
    ''' <summary>
    ''' Fills both arrays over all nNumRec bars with the given bounds and copies the result into the
    ''' struct's scale arrays.
    ''' </summary>
    Private Sub InitMinAndMaxInStruct(ByVal fMin As Single, ByVal fMax As Single, ByVal nNumRec As Integer, ByVal bGetReal As Boolean, ByRef tPlot As PlotStruct)
        Dim afMinArray As Single() = Nothing
        Dim afMaxArray As Single() = Nothing
        ReDim afMinArray(nNumRec - 1)
        ReDim afMaxArray(nNumRec - 1)
        Call InitSingleArray(afMinArray, fMin)
        Call InitSingleArray(afMaxArray, fMax)
        Call GetRealMinAndMaxArray(tPlot, afMinArray, afMaxArray, bGetReal, 0, nNumRec - 1, True)
    End Sub
    ''' <summary>
    ''' The scan stops at the first empty line name and returns -1, even if a later name would
    ''' match. The comparison trims and ignores case.
    ''' </summary>
    Private Function FindIndexOfThisLineByName(ByVal oPlottable As CPlottableBase, ByVal sName As String) As Integer
        Dim nCount As Integer

        For nCount = 0 To oPlottable.NumLines - 1
            If oPlottable.LineName(nCount) Is Nothing OrElse oPlottable.LineName(nCount).Length = 0 Then Return -1
            If StrComp(oPlottable.LineName(nCount).Trim, sName.Trim, CompareMethod.Text) = 0 Then Return nCount
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Count is nEnd - nStart + 1; for example nStart 10 and nEnd 19 cover 10 records. afMin and
    ''' afMax are ByVal, so reassigning them here does not change the caller's variables.
    ''' </summary>
    Private Sub GetRealMinAndMaxArray(ByRef tPlot As PlotStruct, ByVal afMin As Single(), ByVal afMax As Single(), ByVal bGetReal As Boolean, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal bCopyToStructScales As Boolean)
        Dim nCount As Integer

        'If routine should calculate real min and max values
        If bGetReal Then
            'Calculate real min and max values for this line
            afMin = _modIndicators._IndicatorLibBase.indMinArray(nStart, nEnd - nStart + 1, afMin, tPlot.afValues)

            afMax = _modIndicators._IndicatorLibBase.indMaxArray(nStart, nEnd - nStart + 1, afMax, tPlot.afValues)
            tPlot.bRealMinMax = True
        Else
            'If user doesnt want to do calculations for each line for each record - he'll call SetScales method
            'in this case. Set appropriate flag to enable results of SetScales to be copied directly to moving array of scales
            tPlot.bRealMinMax = False
        End If


        'Copy Min and Max values to moving array of min and max scales
        If bCopyToStructScales Then

            'Initialize array first, so that in GetMinMax, when existance is tested - existing array can be used
            If tPlot.afScaleMinValue Is Nothing Then
                ReDim tPlot.afScaleMinValue(SymbolData.NumRec - 1)
            End If
            If tPlot.afScaleMaxvalue Is Nothing Then
                ReDim tPlot.afScaleMaxvalue(SymbolData.NumRec - 1)
            End If
            ' Bars before nStart take the value at nStart and bars after nEnd take the value at
            ' nEnd. Example: with NumRec 100, nStart 10 and nEnd 89, bars 0-9 copy bar 10 and bars
            ' 90-99 copy bar 89. afMin and afMax must reach index nEnd.
            For nCount = 0 To nStart - 1
                tPlot.afScaleMaxvalue(nCount) = afMax(nStart)
                tPlot.afScaleMinValue(nCount) = afMin(nStart)
            Next
            For nCount = nEnd + 1 To SymbolData.NumRec - 1
                tPlot.afScaleMaxvalue(nCount) = afMax(nEnd)
                tPlot.afScaleMinValue(nCount) = afMin(nEnd)
            Next
            Array.Copy(afMin, nStart, tPlot.afScaleMinValue, nStart, nEnd - nStart + 1)
            Array.Copy(afMax, nStart, tPlot.afScaleMaxvalue, nStart, nEnd - nStart + 1)
        End If


    End Sub
    'Replace all placehoders with actual line data, using current last value and display position.  This method applies to every line of every plot
    Private Sub FixInputData(ByRef tLocals As PlotStruct, ByVal nType As enuPlotType)
        Dim bStartFlag As Boolean = False
        Dim fSlope As Single
        Dim fIntercept As Single
        Dim fStartX As Single = -1
        Dim fEndX As Single = -1
        Dim fStartY As Single = -1
        Dim fEndY As Single = -1

        If tLocals.afValues Is Nothing Then Exit Sub

        If SymbolData.NumRec = 0 Then Exit Sub

        'Remove FLRVALUE placeholders and figure out start and end records for this plot
        Dim nStartRec As Integer = FindValidIndex(tLocals.afValues, True, nType)
        Dim nEndRec As Integer = FindValidIndex(tLocals.afValues, False, nType)

        'Set start and end records for this line
        tLocals.nStartRec = nStartRec
        tLocals.nEndRec = nEndRec

        'Only regular, price and volume lines get their placeholders filled in
        If nType <> enuPlotType.Plot AndAlso nType <> enuPlotType.PlotPrice AndAlso nType <> enuPlotType.PlotVol Then Exit Sub

        For nCount As Integer = nStartRec To nEndRec
            'If line is not dormant and placeholder is found - initialize start of a chunk that needs to be fixed
            If Not bStartFlag Then
                ' nCount > 0 keeps the read of nCount - 1 inside the array. A run can never start
                ' at nStartRec, because that bar is valid by construction.
                If nCount > 0 AndAlso (tLocals.afValues(nCount) = FLRVALUE OrElse Single.IsNaN(tLocals.afValues(nCount))) Then
                    fStartX = nCount - 1
                    fStartY = tLocals.afValues(nCount - 1)
                    bStartFlag = True
                End If
            Else
                'Active line is found and end of a chunk that needs to be fixed is reached
                If Not (tLocals.afValues(nCount) = FLRVALUE OrElse Single.IsNaN(tLocals.afValues(nCount))) Then
                    bStartFlag = False
                    fEndX = nCount
                    fEndY = tLocals.afValues(nCount)
                    'Calculate equasin of a function which is used to remove placeholders from the chunk
                    fSlope = CalculateSlope(fStartX, fStartY, fEndX, fEndY, fIntercept)
                    'Fill in the chunk
                    Call FillInValues(tLocals, fSlope, fStartX, fEndX, fIntercept)
                End If
            End If
        Next

    End Sub
    'Replace placeholders for plots that are cut on both right and left sides.
    Private Sub FillInValues(ByRef tLocal As PlotStruct, ByVal fSlope As Single, ByVal fStart As Single, ByVal fEnd As Single, ByVal fIntersection As Single)
        For nCounter As Integer = CInt(fStart) To CInt(fEnd)
            tLocal.afValues(nCounter) = fSlope * nCounter + fIntersection
            If Not tLocal.alLineColor Is Nothing AndAlso nCounter < fEnd Then tLocal.alLineColor(nCounter + 1) = tLocal.alLineColor(nCounter)
        Next

    End Sub
    'Calculate slope and intersection for plots that are cut left and right.
    Private Function CalculateSlope(ByVal fX1 As Single, ByVal fY1 As Single, ByVal fX2 As Single, ByVal fY2 As Single, ByRef fIntesection As Single) As Single
        Dim fSlope As Single

        fSlope = (fY2 - fY1) / (fX2 - fX1)
        fIntesection = fY2 - fSlope * fX2
        Return fSlope

    End Function
    ''' <summary>
    ''' Only min(NumRec, afValues.Length) entries are checked. When no entry is valid, the loops
    ''' finish without Return and the function yields 0, so an all-placeholder line gets start and
    ''' end 0.
    ''' </summary>
    Private Function FindValidIndex(ByVal afValues As Single(), ByVal bStartFlag As Boolean, ByVal nType As enuPlotType) As Integer
        Dim nCounter As Integer
        Dim nNumToCheck As Integer

        If SymbolData.NumRec < afValues.Length Then
            nNumToCheck = SymbolData.NumRec
        Else
            nNumToCheck = afValues.Length
        End If

        If bStartFlag Then  ' Find the first valid index
            'If called from Price Lib - we need to have one real value before we start . Find first real not-zero value from the first boat and count it as first real value
            If nType = enuPlotType.PlotPrice Then
                For nCounter = 0 To nNumToCheck - 1
                    If Not afValues(nCounter) = FLRVALUE AndAlso Not Single.IsNaN(afValues(nCounter)) AndAlso Not afValues(nCounter) = 0 Then Return nCounter
                Next
            Else
                For nCounter = 0 To nNumToCheck - 1
                    If Not afValues(nCounter) = FLRVALUE AndAlso Not Single.IsNaN(afValues(nCounter)) Then Return nCounter
                Next
            End If
        Else    ' Find the last valid one
            'If called from Price Lib - we need to have one real value before we start . Find first real not-zero value from the last boat and count it as last real value
            If nType = enuPlotType.PlotPrice Then
                For nCounter = nNumToCheck - 1 To 0 Step -1
                    If Not afValues(nCounter) = FLRVALUE AndAlso Not Single.IsNaN(afValues(nCounter)) AndAlso Not afValues(nCounter) = 0 Then Return nCounter
                Next
            Else
                For nCounter = nNumToCheck - 1 To 0 Step -1
                    If Not afValues(nCounter) = FLRVALUE AndAlso Not Single.IsNaN(afValues(nCounter)) Then Return nCounter
                Next
            End If

        End If
    End Function
    ''' <summary>
    ''' Names match case-insensitively after trimming, so " RSI" and "rsi" refer to the same line,
    ''' and the first match wins. nIndex is left unchanged when nothing matches.
    ''' </summary>
    Private Function IsInPlotStructsCollection(ByVal sName As String, ByVal atLocal As PlotStruct(), ByRef nIndex As Integer) As Boolean
        Dim nCount As Integer

        If atLocal Is Nothing OrElse atLocal.Length = 0 Then Return False
        For nCount = 0 To atLocal.Length - 1
            If StrComp(atLocal(nCount).sName.Trim, sName.Trim, CompareMethod.Text) = 0 Then
                nIndex = nCount
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Seeds both scale arrays from the line's own values on first use, so afValues needs at least
    ''' nNumRec entries. A flat range is then widened so min and max differ. Example: a flat line at
    ''' 50 becomes 49.5 to 50.5, and a flat line at 0 becomes -1 to 1.
    ''' </summary>
    Private Sub GetMinMax(ByVal nNumRec As Integer, ByRef tPlot As PlotStruct, ByVal nStart As Integer, ByVal nEnd As Integer)
        Dim afLineData() As Single = tPlot.afValues
        Dim afMinScales As Single() = Nothing
        Dim afMaxScales As Single() = Nothing
        Dim bNewArrays As Boolean

        'Initialize arrays if they weren't initialized yet or just assign them
        If Not tPlot.afValues Is Nothing Then

            'If recordcount is zero - exit.
            If nNumRec = 0 Then Exit Sub

            'if data array does not exist, create it
            If tPlot.afScaleMinValue Is Nothing Then
                ReDim afMinScales(nNumRec - 1)
                ReDim tPlot.afScaleMinValue(nNumRec - 1)
                Array.Copy(afLineData, afMinScales, nNumRec)
                bNewArrays = True
            Else
                afMinScales = tPlot.afScaleMinValue
            End If

            'if data array does not exist, create it
            If tPlot.afScaleMaxvalue Is Nothing Then
                ReDim afMaxScales(nNumRec - 1)
                ReDim tPlot.afScaleMaxvalue(nNumRec - 1)
                Array.Copy(afLineData, afMaxScales, nNumRec)
            Else
                afMaxScales = tPlot.afScaleMaxvalue
            End If

            'Make sure that start and end index is lower that record count
            If nEnd > nNumRec Then Exit Sub
            'If scales are flat within indicators limits, create empty space by creating an open space exactly one percent above and below the flat line
            If bNewArrays OrElse IsTwoArraySame(afMinScales, afMaxScales, nStart, nEnd) Then
                If IsFlatLine(afMinScales, nStart, nEnd) Then
                    ' The flat value is read from element nStart of the array, the first bar of
                    ' the range. The whole array, not only the range, is refilled.
                    Dim fFlatMin As Single = afMinScales(nStart)
                    Dim fFlatMax As Single = afMaxScales(nStart)
                    If fFlatMin = 0 Then
                        InitSingleArray(afMinScales, -1)
                        InitSingleArray(afMaxScales, 1)
                    Else

                        InitSingleArray(afMinScales, fFlatMin - Math.Abs(fFlatMin) * 0.01F)
                        InitSingleArray(afMaxScales, fFlatMax + Math.Abs(fFlatMax) * 0.01F)
                    End If
                End If
            End If

            ' With new arrays only nStart..nEnd are copied into the struct, so struct scale
            ' entries outside that range keep the zeros from ReDim.
            If bNewArrays Then
                tPlot.bRealMinMax = True
                Array.Copy(afMinScales, nStart, tPlot.afScaleMinValue, nStart, nEnd - nStart + 1)
                Array.Copy(afMaxScales, nStart, tPlot.afScaleMaxvalue, nStart, nEnd - nStart + 1)
            Else
                If Not tPlot.bRealMinMax Then
                    Call GetRealMinAndMaxArray(tPlot, afMinScales, afMaxScales, True, nStart, nEnd, False)
                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' A range of one bar, or an empty range, counts as flat.
    ''' </summary>
    Private Function IsFlatLine(ByVal afValues As Single(), ByVal nStart As Integer, ByVal nEnd As Integer) As Boolean
        Dim nCount As Integer

        For nCount = nStart + 1 To nEnd
            If afValues(nCount) <> afValues(nCount - 1) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Merges the per-line scale arrays of one group into afMin and afMax. bScaleSet carries over
    ''' between groups, so only the first non-empty group seeds the result.
    ''' </summary>
    Private Sub GetMinAndMaxForWholePlot(ByVal atPlots As PlotStruct(), ByVal nNumRec As Integer, ByRef bScaleSet As Boolean, ByRef afMin As Single(), ByRef afMax As Single())
        Dim nCount As Integer
        Dim nCount2 As Integer
        Dim nStart As Integer
        Dim nEnd As Integer
        Dim nFirst As Integer
        Dim nSeed As Integer = -1
        If Not atPlots Is Nothing Then
            If atPlots.Length = 0 Then Exit Sub

            'Step 1: find min and max for each line.  Automatically find general min/max based on found lines
            For nCount = 0 To atPlots.Length - 1
                If Not atPlots(nCount).afValues Is Nothing AndAlso Not atPlots(nCount).afValues.Length = 0 Then
                    GetMinMax(nNumRec, atPlots(nCount), atPlots(nCount).nStartRec, atPlots(nCount).nEndRec)
                    If Not atPlots(nCount).bRealMinMax Then
                        Call GetRealMinAndMaxArray(atPlots(nCount), atPlots(nCount).afScaleMinValue, atPlots(nCount).afScaleMaxvalue, True, atPlots(nCount).nStartRec, Math.Min(atPlots(nCount).nEndRec, nNumRec - 1), True)
                    End If
                End If
            Next
            'If this is first time - init vaiables
            If Not bScaleSet Then
                ' This assigns references, so afMin and afMax now share the scale arrays of the
                ' first line that has them. Later writes through them, such as the histogram
                ' levels below, also change that line's own arrays.
                For nCount = 0 To atPlots.Length - 1
                    If atPlots(nCount).afScaleMinValue IsNot Nothing AndAlso atPlots(nCount).afScaleMaxvalue IsNot Nothing Then
                        nSeed = nCount
                        Exit For
                    End If
                Next
                If nSeed = -1 Then Exit Sub
                afMin = atPlots(nSeed).afScaleMinValue
                afMax = atPlots(nSeed).afScaleMaxvalue
            End If

            'Handle all plots of type Histogram
            For nCount = 0 To atPlots.Length - 1
                If atPlots(nCount).nType = enuPlotType.PlotHist Then
                    For nCount2 = 0 To nNumRec - 1
                        'If the histogram level is outside current min or max at this index - reset min or max at this index
                        If atPlots(nCount).fLevel < afMin(nCount2) Then
                            afMin(nCount2) = atPlots(nCount).fLevel
                        End If
                        If atPlots(nCount).fLevel > afMax(nCount2) Then
                            afMax(nCount2) = atPlots(nCount).fLevel
                        End If
                    Next
                End If
            Next

            'Step 2:  Get general min and max for the whole plot - based on value in step 1
            nFirst = VelnoMex.modUtility.TIIf(bScaleSet, 0, nSeed + 1)
            For nCount = nFirst To atPlots.Length - 1
                If atPlots(nCount).afScaleMinValue Is Nothing OrElse atPlots(nCount).afScaleMaxvalue Is Nothing Then Continue For
                'get true chart start
                nStart = atPlots(nCount).nStartRec

                ' Count is nNumRec - nStart; for example NumRec 100 and nStart 20 merge bars
                ' 20-99.
                afMin = _modIndicators._IndicatorLibBase.indMinArray(nStart, nNumRec - nStart, afMin, atPlots(nCount).afScaleMinValue)

                afMax = _modIndicators._IndicatorLibBase.indMaxArray(nStart, nNumRec - nStart, afMax, atPlots(nCount).afScaleMaxvalue)
            Next
            bScaleSet = True
        End If

    End Sub
    ''' <summary>
    ''' A Nothing array throws NullReferenceException.
    ''' </summary>
    Private Sub InitSingleArray(ByRef afValues As Single(), ByVal fFixedValue As Single)
        For nCount As Integer = 0 To afValues.Length - 1
            afValues(nCount) = fFixedValue
        Next
    End Sub
    ''' <summary>
    ''' Exact per-element comparison over nStart..nEnd inclusive.
    ''' </summary>
    Private Function IsTwoArraySame(ByVal afMin As Single(), ByVal afMax As Single(), ByVal nStart As Integer, ByVal nEnd As Integer) As Boolean


        For nCount As Integer = nStart To nEnd
            If afMin(nCount) <> afMax(nCount) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' The index a new struct would take: 0 for no array, otherwise the current length.
    ''' </summary>
    Private Function GetNextIndexInStructArray(ByVal atLocalStruct As PlotStruct()) As Integer
        If atLocalStruct Is Nothing Then
            Return 0
        End If

        Return atLocalStruct.Length
    End Function
    ''' <summary>
    ''' nBar -1 selects the single line colour instead of a per-bar colour.
    ''' </summary>
    Private Sub ResetInstanceOfPlotStruct(ByVal nParam As CPlottableBase.GivenProperty, ByVal oPlottable As CPlottableBase, ByRef tPlotStruct As PlotStruct, ByVal bResetAll As Boolean)
        ResetInstanceOfPlotStruct(-1, nParam, oPlottable, tPlotStruct, bResetAll)
    End Sub
    ''' <summary>
    ''' With bResetAll the struct takes colour, width and style from the plottable, and the given
    ''' property is recorded there. Without it, only the values the caller supplied are pushed to
    ''' the plottable. nBar -1 means one colour for the whole line; otherwise the colour of that bar
    ''' is used, so alLineColor must exist.
    ''' </summary>
    Private Sub ResetInstanceOfPlotStruct(ByVal nBar As Integer, ByVal nParam As CPlottableBase.GivenProperty, ByRef oPlottable As CPlottableBase, ByRef tPlotStruct As PlotStruct, ByVal bResetAll As Boolean)
        Dim lColor As Integer
        If bResetAll Then
            ' lColor is filled only here, and is read only in branches that also require
            ' bResetAll.
            lColor = System.Drawing.ColorTranslator.ToWin32(oPlottable.LineColor(tPlotStruct.nLineIndex))
            oPlottable.LineProperty(tPlotStruct.nLineIndex) = nParam
        End If

        Select Case nParam
            Case CPlottableBase.GivenProperty.None
                ' Without bResetAll, None does nothing.
                If bResetAll Then
                    tPlotStruct.nLineWidth = oPlottable.LineWidth(tPlotStruct.nLineIndex)
                    If nBar = -1 Then
                        tPlotStruct.lLineColor = lColor
                    Else
                        tPlotStruct.alLineColor(nBar) = lColor
                    End If
                    tPlotStruct.nLineStyle = oPlottable.LineStyle(tPlotStruct.nLineIndex)
                End If
            Case CPlottableBase.GivenProperty.Color
                If bResetAll Then
                    tPlotStruct.nLineWidth = oPlottable.LineWidth(tPlotStruct.nLineIndex)
                    tPlotStruct.nLineStyle = oPlottable.LineStyle(tPlotStruct.nLineIndex)
                End If
                If nBar = -1 Then
                    oPlottable.LineColorChanged(tPlotStruct.nLineIndex) = tPlotStruct.lLineColor
                Else
                    oPlottable.LineColorChanged(tPlotStruct.nLineIndex) = tPlotStruct.alLineColor(nBar)
                End If
            ' ColorWidth also pushes the colour, because every overload that supplies a width also
            ' supplies a colour.
            Case CPlottableBase.GivenProperty.ColorWidth
                If bResetAll Then tPlotStruct.nLineStyle = oPlottable.LineStyle(tPlotStruct.nLineIndex)
                If nBar = -1 Then
                    oPlottable.LineColorChanged(tPlotStruct.nLineIndex) = tPlotStruct.lLineColor
                Else
                    oPlottable.LineColorChanged(tPlotStruct.nLineIndex) = tPlotStruct.alLineColor(nBar)
                End If
                'Limit the width to 10
                If tPlotStruct.nLineWidth > 10 Then tPlotStruct.nLineWidth = 10
                oPlottable.LineWidthChanged(tPlotStruct.nLineIndex) = tPlotStruct.nLineWidth
            Case CPlottableBase.GivenProperty.All
                If nBar = -1 Then
                    oPlottable.LineColorChanged(tPlotStruct.nLineIndex) = tPlotStruct.lLineColor
                Else
                    oPlottable.LineColorChanged(tPlotStruct.nLineIndex) = tPlotStruct.alLineColor(nBar)
                End If

                'Limit the width to 10
                If tPlotStruct.nLineWidth > 10 Then tPlotStruct.nLineWidth = 10
                oPlottable.LineWidthChanged(tPlotStruct.nLineIndex) = tPlotStruct.nLineWidth
                oPlottable.LineStyleChanged(tPlotStruct.nLineIndex) = tPlotStruct.nLineStyle

        End Select
    End Sub
    ''' <summary>
    ''' Only the three trend kinds are stored; other plot types pass through without effect. All
    ''' three arrays are written back together, and unchanged ones keep the same references.
    ''' </summary>
    Private Sub HandleTrend(ByVal sName As String, ByVal afX1 As Single, ByVal afY1 As Single, ByVal afX2 As Single, ByVal afY2 As Single, ByVal colorName As System.Drawing.Color, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal nPlotType As enuPlotType, ByVal nType As CPlottableBase.GivenProperty, ByVal bWithScale As Boolean, ByVal fMin As Single, ByVal fMax As Single)
        ' The frame is marked plotted before the plottable is checked, so a frame without a
        ' plottable still counts as plotted.
        _Plotted = True

        Dim atLocalTrends As PlotStruct()
        Dim atLocalPrice As PlotStruct()
        Dim atLocalVol As PlotStruct()

        'Initialize locals with appropriate arrays
        Dim tPlotData As TypePlotData
        tPlotData = PeekPlotData()
        With tPlotData
            If .oPlottable Is Nothing Then Exit Sub
            atLocalTrends = .atPlotTrend
            atLocalPrice = .atPlotPriceTrend
            atLocalVol = .atPlotVolTrend
        End With

        Select Case nPlotType

            Case enuPlotType.PlotTrend
                Call InitPlotTrendStruct(tPlotData.oPlottable, sName, afX1, afY1, afX2, afY2, colorName, nWidth, nStyle, nPlotType, nType, bWithScale, fMin, fMax, atLocalTrends)
            Case enuPlotType.PlotPriceTrend
                Call InitPlotTrendStruct(tPlotData.oPlottable, sName, afX1, afY1, afX2, afY2, colorName, nWidth, nStyle, nPlotType, nType, bWithScale, fMin, fMax, atLocalPrice)
            Case enuPlotType.PlotVolTrend
                Call InitPlotTrendStruct(tPlotData.oPlottable, sName, afX1, afY1, afX2, afY2, colorName, nWidth, nStyle, nPlotType, nType, bWithScale, fMin, fMax, atLocalVol)
            Case enuPlotType.Plot
            Case enuPlotType.PlotPrice
            Case enuPlotType.PlotVol
            Case enuPlotType.PlotHist
        End Select

        moDataLock.AcquireWriterLock(TIMEOUT)
        Try
            tPlotData = mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Pop
            With tPlotData
                .atPlotTrend = atLocalTrends
                .atPlotPriceTrend = atLocalPrice
                .atPlotVolTrend = atLocalVol
            End With
            mcolPlotData.Item(Thread.CurrentThread.ManagedThreadId).Push(tPlotData)
        Finally
            moDataLock.ReleaseWriterLock()
        End Try
    End Sub
    ''' <summary>
    ''' A trend with the same name and identical end points is updated in place. A same-named trend
    ''' with different end points takes the create path.
    ''' </summary>
    Private Sub InitPlotTrendStruct(ByVal oPlottable As CPlottableBase, ByVal sName As String, ByVal afX1 As Single, ByVal afY1 As Single, ByVal afX2 As Single, ByVal afY2 As Single, ByVal colorName As System.Drawing.Color, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal nPlotType As enuPlotType, ByVal nType As CPlottableBase.GivenProperty, ByVal bWithScale As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByRef atPlot As PlotStruct())
        Dim nCount As Integer
        Dim nIndex As Integer
        Dim lColor As Integer

        nCount = SymbolData.NumRec

        lColor = System.Drawing.ColorTranslator.ToWin32(colorName)

        If IsInPlotStructsCollection(sName, atPlot, nIndex) AndAlso IsTheSameTrendLine(sName, afX1, afY1, afX2, afY2, atPlot(nIndex)) Then
            'Only if both points are within the available records
            If nIndex > -1 AndAlso (afX1 < nCount) AndAlso (afX1 > 0) AndAlso (afX2 > 0) AndAlso (afX2 < nCount) Then
                'If found - just reinitialize it with current values.
                With atPlot(nIndex)
                    .afX1 = afX1
                    .afX2 = afX2
                    .afY1 = afY1
                    .afY2 = afY2
                    .lLineColor = lColor
                    .nLineWidth = nWidth
                    .nLineStyle = nStyle

                    If bWithScale Then Call InitMinAndMaxInStruct(fMin, fMax, nCount, True, atPlot(nIndex))
                    ' bResetAll is False, so the stored properties are pushed to the plottable and
                    ' the plottable's line property is not changed.
                    Call ResetInstanceOfPlotStruct(nType, oPlottable, atPlot(nIndex), False)    'Don't set Line Property, but do the rest
                End With
            End If
        Else
            If Not CreateNewTrendStruct(oPlottable, sName, afX1, afY1, afX2, afY2, lColor, nWidth, nStyle, nPlotType, nType, bWithScale, fMin, fMax, atPlot) Then Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Exact floating-point comparison: a coordinate that differs by rounding counts as a different
    ''' trend.
    ''' </summary>
    Private Function IsTheSameTrendLine(ByVal sName As String, ByVal afX1 As Single, ByVal afY1 As Single, ByVal afX2 As Single, ByVal afY2 As Single, ByVal tPlot As PlotStruct) As Boolean
        If tPlot.afX1 = afX1 AndAlso tPlot.afX2 = afX2 AndAlso tPlot.afY1 = afY1 AndAlso tPlot.afY2 = afY2 AndAlso StrComp(sName.Trim, tPlot.sName.Trim, CompareMethod.Text) = 0 Then Return True
        Return False

    End Function
#End Region
#End Region
End Module
