Option Explicit On
Option Strict On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor

''' <summary>
''' The two GUIDs are the COM class and interface IDs; changing them breaks COM clients registered
''' against them.
''' </summary>
<ComClass("763136B6-97A5-4A38-A10C-0A92FA80E898", "D56641DD-CE5C-47EC-B22B-7EA5E91ED310")> _
Public Class CPerfCounters
Private Structure tPerfCounter
    Dim Name As String
    Dim Category As String
    Dim Instance As String
    Dim Init_Value As Long
    Dim CounterType As PerformanceCounterType
End Structure

''' <summary>
''' Registered counters, keyed by GetKey. Every increment, value, start and stop method looks its
''' counter up here, so a counter must be registered before it is used.
''' </summary>
Private moCounters As SortedList


Private msBase As String
Private msNoHelp As String
Public Sub CreateCounter(ByVal sCounter As String, ByVal sCounterHelp As String, _
                         ByVal sCategory As String, ByVal sCategoryHelp As String, ByVal sInstance As String, ByVal enuType As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.CreateCounter"
    'DESCRIPTION: creates the perf counter, registers and starts monitoring it
    'PARAMETERS: scounter  - the perf counter
    '            scategory - the category of the counter to create
    '            sInstance - the instrance of the perf counter
    '            shelp - descriptive help for the counter
    '            enuType - what kind of counter it is
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim bNeedsBase As Boolean
    Dim BaseCreator As CounterCreationData
    Try
        'first delete if exists
        If PerformanceCounterCategory.Exists(sCategory) = True Then
            ' Creating a category defines all its counters at once, so an existing category is
            ' deleted and rebuilt with only this counter; any other counters it held are gone
            ' afterwards.
            PerformanceCounterCategory.Delete(sCategory)
        End If
        Dim CreationDataCollection As New CounterCreationDataCollection  'as of .NET 2.0 perf counters are a two part process - first they must be created (only once ever)
        Dim CounterCreator As New CounterCreationData 'create the counter object
        CounterCreator.CounterName = sCounter            '.NET 2 model requires that you create it,
        CounterCreator.CounterHelp = sCounterHelp        'and start it
        CounterCreator.CounterType = CounterType(enuType)
        'some counters require an additional 'base' counter
        If CounterCreator.CounterType = PerformanceCounterType.AverageTimer32 Or _
            CounterCreator.CounterType = PerformanceCounterType.AverageCount64 Then
            BaseCreator = New CounterCreationData
            'create the 'base' counter
            BaseCreator.CounterName = sCounter & msBase
            BaseCreator.CounterHelp = sCounterHelp & msBase
            BaseCreator.CounterType = PerformanceCounterType.AverageBase
            bNeedsBase = True
        End If
        'add the creator/counters to the collection
        CreationDataCollection.Add(CounterCreator)
        ' A base counter must come directly after the counter it belongs to in the collection, so
        ' it is added only after its counter.
        If bNeedsBase = True Then CreationDataCollection.Add(BaseCreator)
        'and actually create it
        PerformanceCounterCategory.Create(sCategory, sCategoryHelp, CreationDataCollection)
        'and 'register' it (don't have to do this, but it ensures that we dont need to
        'remember the enum type and pass it every time we use the counter
        Dim PerfCounter As New PerformanceCounter(sCategory, sCounter, sInstance, False)
        'set it to false to not wnat to log anything yet
        PerfCounter.Close()
        ' The writable counter opened above is closed straight away and never stored in
        ' moCounters, so RegisterCounter is still needed before Increment and the other value
        ' methods can use it.
        PerfCounter.Dispose()
        PerfCounter = Nothing
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        ' Errors the filter accepts are logged and not rethrown, so callers get no sign of
        ' failure; this holds for every public method here.
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub CreateCounter(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal enuType As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.CreateCounter"
    'DESCRIPTION: creates the perf counter, registers and starts monitoring it
    'PARAMETERS: scounter  - the perf counter
    '            scategory - the category of the counter to create
    '            sInstance - the instrance of the perf counter
    '            enuType - what kind of counter it is
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim bNeedsBase As Boolean
    Dim BaseCreator As CounterCreationData
    Try
        'first delete if exists
        If PerformanceCounterCategory.Exists(sCategory) = True Then
            ' The whole category is rebuilt with just this counter, so other counters it held are
            ' lost.
            PerformanceCounterCategory.Delete(sCategory)
        End If
        Dim CreationDataCollection As New CounterCreationDataCollection  'as of .NET 2.0 perf counters are a two part process - first they must be created (only once ever)
        Dim CounterCreator As New CounterCreationData 'create the counter object
        CounterCreator.CounterName = sCounter            '.NET 2 model requires that you create it,
        CounterCreator.CounterHelp = msNoHelp          'start it, and then stop it 'till you
        CounterCreator.CounterType = CounterType(enuType)
        'some counters require an additional 'base' counter
        If CounterCreator.CounterType = PerformanceCounterType.AverageTimer32 Or _
           CounterCreator.CounterType = PerformanceCounterType.AverageCount64 Then
            BaseCreator = New CounterCreationData
            'create the 'base' counter
            BaseCreator.CounterName = sCounter & msBase
            BaseCreator.CounterHelp = msNoHelp & msBase
            BaseCreator.CounterType = PerformanceCounterType.AverageBase
            bNeedsBase = True
        End If
        'add the creator/counters to the collection
        CreationDataCollection.Add(CounterCreator)
        ' The base is added straight after its counter, because a base must directly follow the
        ' counter it serves.
        If bNeedsBase = True Then CreationDataCollection.Add(BaseCreator)
        'and actually create it
        PerformanceCounterCategory.Create(sCategory, msNoHelp, CreationDataCollection)
        'and 'register' it (don't have to do this, but it ensures that we dont need to
        'remember the enum type and pass it every time we use the counter
        Dim PerfCounter As New PerformanceCounter(sCategory, sCounter, sInstance, False)
        'set it to false to not wnat to log anything yet
        PerfCounter.Close()
        ' The counter is not stored in moCounters, so RegisterCounter is still needed before it
        ' can be used.
        PerfCounter.Dispose()
        PerfCounter = Nothing
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub


Public Sub CreateMultiCounter(ByRef asCounter() As String, ByRef asCounterHelp() As String, _
                              ByVal sCategory As String, ByVal sCategoryHelp As String, ByRef asInstance() As String, ByRef aenuType() As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.CreateMultiCounter"
    'DESCRIPTION: Creates a group of counters - ie adds them to the collection of counters to be registered/unregistered
    'PARAMETERS: asCounter() - array of names of counters
    '            asCounterHelp() - array of help names for counters
    '            sCategory - name of category under which these counters will be registered
    '            sCategoryHelp - help for category
    '            asInstance() array of instances for the counters
    '            aenutype() - array of counter types (cast as enuCounterTypes)
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim bNeedsBase As Boolean
    Try
        'first delete if exists
        If PerformanceCounterCategory.Exists(sCategory) = True Then
            ' The category is rebuilt from the arrays alone, so counters it held that are not in
            ' them are lost.
            PerformanceCounterCategory.Delete(sCategory)
        End If
        Dim lUpper As Integer
        Dim lCtr As Integer
        Dim creationDataCollection As CounterCreationDataCollection
        Dim counterCreator As CounterCreationData 'create the counter object
        Dim baseCreator As CounterCreationData
        Dim perfCounter As PerformanceCounter
        creationDataCollection = New CounterCreationDataCollection  'as of .NET 2.0 perf counters are a two part process - first they must be created (only once ever)
        lUpper = UBound(asCounter)
        ' asCounter, asCounterHelp, asInstance and aenuType are read in parallel from 0 to
        ' UBound(asCounter), so the other arrays need at least as many elements. An array with no
        ' elements has UBound -1, and the loop adds nothing.
        For lCtr = 0 To lUpper
            counterCreator = New CounterCreationData  'cant re-use these
            counterCreator = New CounterCreationData
            counterCreator.CounterName = asCounter(lCtr)
            counterCreator.CounterHelp = asCounterHelp(lCtr)
            counterCreator.CounterType = CounterType(aenuType(lCtr))
            'some counters require an additional 'base' counter
            If counterCreator.CounterType = PerformanceCounterType.AverageTimer32 Or _
                   counterCreator.CounterType = PerformanceCounterType.AverageCount64 Then
                baseCreator = New CounterCreationData
                'create the 'base' counter
                baseCreator.CounterName = asCounter(lCtr) & msBase
                baseCreator.CounterHelp = asCounterHelp(lCtr) & msBase
                baseCreator.CounterType = PerformanceCounterType.AverageBase
                bNeedsBase = True
            End If
            'add the creator/counters to the collection
            creationDataCollection.Add(counterCreator)
            ' The base goes right after its own counter, and the flag is cleared so that a later
            ' counter needing no base does not get this one added again.
            If bNeedsBase = True Then
                creationDataCollection.Add(baseCreator)
                bNeedsBase = False
            End If
        Next
        'and actually create it
        PerformanceCounterCategory.Create(sCategory, sCategoryHelp, creationDataCollection)
        'and 'register' it (don't have to do this, but it ensures that we dont need to
        'remember the enum type and pass it every time we use the counter
        For lCtr = 0 To lUpper
            ' This pass runs only after Create, because the counters do not exist before it;
            ' nothing is stored in moCounters, so the counters still need RegisterMultiCounter.
            perfCounter = New PerformanceCounter(sCategory, asCounter(lCtr), asInstance(lCtr), False)
            perfCounter.Close()
            perfCounter.Dispose()
            perfCounter = Nothing
        Next
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub CreateMultiCounter(ByRef asCounter() As String, ByVal sCategory As String, ByRef asInstance() As String, ByRef aenuType() As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.CreateMultiCounter"
    'DESCRIPTION: Creates a group of counters - ie adds them to the collection of counters to be registered/unregistered
    'PARAMETERS: asCounter() - array of names of counters
    '            sCategory - name of category under which these counters will be registered
    '            asInstance() array of instances for the counters
    '            aenutype() - array of counter types (cast as enuCounterTypes)
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim bNeedsBase As Boolean
    Try
        'first delete if exists
        If PerformanceCounterCategory.Exists(sCategory) = True Then
            ' The category is rebuilt from the arrays alone, so counters it held that are not in
            ' them are lost.
            PerformanceCounterCategory.Delete(sCategory)
        End If
        Dim lUpper As Integer
        Dim lCtr As Integer
        Dim creationDataCollection As CounterCreationDataCollection
        Dim counterCreator As CounterCreationData 'create the counter object
        Dim baseCreator As CounterCreationData
        Dim perfCounter As PerformanceCounter
        creationDataCollection = New CounterCreationDataCollection  'as of .NET 2.0 perf counters are a two part process - first they must be created (only once ever)
        lUpper = UBound(asCounter)
        ' The arrays are read in parallel up to UBound(asCounter), so asInstance and aenuType need
        ' at least as many elements.
        For lCtr = 0 To lUpper
            counterCreator = New CounterCreationData  'cant re-use these
            counterCreator = New CounterCreationData
            counterCreator.CounterName = asCounter(lCtr)
            counterCreator.CounterHelp = msNoHelp
            counterCreator.CounterType = CounterType(aenuType(lCtr))
            'some counters require an additional 'base' counter
            If counterCreator.CounterType = PerformanceCounterType.AverageTimer32 Or _
               counterCreator.CounterType = PerformanceCounterType.AverageCount64 Then
                baseCreator = New CounterCreationData
                'create the 'base' counter
                baseCreator.CounterName = asCounter(lCtr) & msBase
                baseCreator.CounterHelp = msNoHelp & msBase
                baseCreator.CounterType = PerformanceCounterType.AverageBase
                bNeedsBase = True
            End If
            'add the creator/counters to the collection
            creationDataCollection.Add(counterCreator)
            If bNeedsBase = True Then
                creationDataCollection.Add(baseCreator)
                bNeedsBase = False
            End If
        Next
        'and actually create it
        PerformanceCounterCategory.Create(sCategory, msNoHelp, creationDataCollection)
        'and 'register' it (don't have to do this, but it ensures that we dont need to
        'remember the enum type and pass it every time we use the counter
        For lCtr = 0 To lUpper
            perfCounter = New PerformanceCounter(sCategory, asCounter(lCtr), asInstance(lCtr), False)
            perfCounter.Close()
            perfCounter.Dispose()
            perfCounter = Nothing
        Next
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub RegisterCounter(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal enuType As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.RegisterCounter"
    'DESCRIPTION: Registers a counter ie adds it to the set of enabled counters
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Try
        SetPerfCounter(sCounter, sCategory, sInstance, enuType)
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub RegisterMultiCounter(ByRef asCounter() As String, ByVal sCategory As String, ByRef asInstance() As String, ByRef aenuType() As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.RegisterMultiCounter"
    'DESCRIPTION: Registers a set of counters
    'PARAMETERS: asCounter() - array of counter names to be registered
    '            sCategory - the category of the counters
    '            asInstance() array of instances for the counters
    '            aenuType() - counter type (cast to enuCounterTypes)
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim lCtr As Integer
    Try
        ' The arrays are read in parallel up to UBound(asCounter), and aenuType picks the counter
        ' type for each name.
        For lCtr = 0 To UBound(asCounter)
            SetPerfCounter(asCounter(lCtr), sCategory, asInstance(lCtr), aenuType(lCtr))
        Next
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub UnRegisterCounter(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal enuType As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.UnRegisterCounter"
    'DESCRIPTION: Unregisters a counter ie removes it to the set of enabled counters
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        ' Only registered counters are removed; the counter and its category stay defined on the
        ' system.
        If moCounters.ContainsKey(nKey) = True Then moCounters.Remove(nKey)
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub UnRegisterMultiCounter(ByRef asCounter() As String, ByVal sCategory As String, ByRef asInstance() As String, ByRef aenuType() As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.UnRegisterMultiCounter"
    'DESCRIPTION: Un-Registers a set of counters
    'PARAMETERS: asCounter() - array of counter names to be registered
    '            sCategory - the category of the counters
    '            asInstance() array of instances for the counters
    '            aenuType() - counter type (cast to enuCounterTypes)
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim lCtr As Integer
    Dim nKey As Integer
    Try
        For lCtr = 0 To UBound(asCounter)
            ' asInstance must have at least as many elements as asCounter.
            nKey = GetKey(asCounter(lCtr), sCategory, asInstance(lCtr))
            ' SortedList.Remove does nothing for a key not present, so names that were never
            ' registered are skipped without error.
            Call moCounters.Remove(nKey)
        Next
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub ResetCounter(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.ResetCounter"
    'DESCRIPTION: Reset a counter ie removes it and re-adds it to the set of enabled counters
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        ' SortedList.Item returns Nothing for a key not present, so an unregistered counter makes
        ' this call fail; the same holds for every lookup of this kind below.
        CType(moCounters.Item(nKey), CPerfCounter).ResetCounter()
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub RemoveCategory(ByVal sCategory As String)
    Const PROCEDURE As String = "CPerfCounters.RemoveCategory"
    'DESCRIPTION: Removes a perfcounter category, the counters and any monitoring
    'PARAMETERS: sCategory - of perfmon cats
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim arr As ArrayList
    Dim asInstanceNames() As String
    Try
        If PerformanceCounterCategory.Exists(sCategory) = True Then
            arr = New ArrayList
            Dim perfCounterCat As New PerformanceCounterCategory(sCategory)
            Dim nKey As Integer
            Dim bOK As Boolean
            bOK = True
            Try
                asInstanceNames = perfCounterCat.GetInstanceNames
            Catch ex As InvalidOperationException
                bOK = False
            End Try
            ' Instance names are used only when they could be read and there is at least one;
            ' otherwise the counters of the category itself are matched against keys built with an
            ' empty instance.
            If bOK = True AndAlso asInstanceNames.Length > 0 Then
                Dim lCtr As Integer
                Dim lCtr2 As Integer
                Dim pcs() As PerformanceCounter
                Dim pc As PerformanceCounter
                For lCtr = 0 To asInstanceNames.Length - 1
                    pcs = perfCounterCat.GetCounters(asInstanceNames(lCtr))
                    For lCtr2 = 0 To pcs.Length - 1
                        pc = pcs(lCtr2)
                        nKey = GetKey(pc.CounterName, sCategory, asInstanceNames(lCtr))
                        If moCounters.ContainsKey(nKey) = True Then
                            Call moCounters.Remove(nKey)
                        End If
                        pc.Dispose()
                    Next
                Next
            Else
                Dim lctr As Integer
                Dim pcs() As PerformanceCounter
                Dim pc As PerformanceCounter
                pcs = perfCounterCat.GetCounters
                For lctr = 0 To pcs.Length - 1
                    pc = pcs(lctr)
                    ' Only counters that were registered with an empty instance name match here.
                    nKey = GetKey(pc.CounterName, sCategory, "")
                    If moCounters.ContainsKey(nKey) = True Then
                        Call moCounters.Remove(nKey)
                    End If
                    pc.Dispose()
                Next
            End If
            ' The category is deleted only after the matching moCounters entries are removed,
            ' while it can still be read.
            PerformanceCounterCategory.Delete(sCategory)
            arr.Clear()
            arr = Nothing
        End If
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub Increment(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.Increment"
    'DESCRIPTION: For monitoring of rate of counts per sec Increment adds on to the
    '             counter the level of your choice
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        CType(moCounters.Item(nKey), CPerfCounter).CounterObj.Increment()
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub IncrementBy(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal nVal As Integer)
    Const PROCEDURE As String = "CPerfCounters.IncrementBy"
    'DESCRIPTION: For monitoring of rate of counts per sec Increment adds on to the
    '             counter the level of your choice
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    '            nVal - the value to increment by
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        ' nVal is widened to Long; a negative value lowers the counter.
        CType(moCounters.Item(nKey), CPerfCounter).CounterObj.IncrementBy(CType(nVal, Long))
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub Decrement(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.Decrement"
    'DESCRIPTION: For monitoring of rate of counts per sec Decrement adds on to the
    '             counter the level of your choice
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        CType(moCounters.Item(nKey), CPerfCounter).CounterObj.Decrement()
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub RawValue(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal nVal As Integer)
    Const PROCEDURE As String = "CPerfCounters.RawValue"
    'DESCRIPTION: sets current value to nVal (varies as to whether this additive or just
    'replacement)
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    '            nVal - value to set
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        With CType(moCounters.Item(nKey), CPerfCounter)
            ' The value is replaced outright, whatever the counter type.
            .CounterObj.RawValue = nVal
        End With
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub

Public Sub StartAvgTimer32(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.StartAvgTimer32"
    'DESCRIPTION: starts monitoring to be stopped by StopAvgTimer32 - use for average time type counters interms of pure time (as opposed to number of
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        With CType(moCounters.Item(nKey), CPerfCounter)
            ' Any error in this block is swallowed without logging; if NextValue fails,
            ' InitialValue keeps its earlier value and the next stop measures from that.
            Try
                .CounterObj.NextValue() 'seems to get started a little better if this is here
                ' The start time is stored on the registered object, not in the counter, so a
                ' later start on the same key replaces it.
                .InitialValue = Stopwatch.GetTimestamp()  'set the initial value - this will be subtracted
            Catch
                'shouldn't get in here
            End Try
        End With
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub StopAvgTimer32(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.StopAvgTimer32"
    'DESCRIPTION: calculates the average time taken for something to be done - can handle nested calls so long as
    '             the sInstance param id different for each level (parent)
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS:
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Dim oCPerfCounter As CPerfCounter
    Try
        'locate the counter
        nKey = GetKey(sCounter, sCategory, sInstance)
        oCPerfCounter = CType(moCounters.Item(nKey), CPerfCounter)
        ' Adds the ticks elapsed since StartAvgTimer32 to the counter and one to its base, so the
        ' monitor shows the total time divided by the number of stops. Example: a stop 0.5 s after
        ' its start adds half of Stopwatch.Frequency to the counter and 1 to the base. InitialValue is kept per key,
        ' so nested timings need a different sInstance for each level, or the inner start
        ' overwrites the outer one.
        With oCPerfCounter
            'set the new current value to the difference between the initial value and now
            .CounterObj.IncrementBy(Stopwatch.GetTimestamp() - .InitialValue)
            'increment by one count to log that this call was monitored
            .CounterBaseObj.Increment()
            .CounterObj.NextValue()
        End With
        oCPerfCounter = Nothing
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub StartAvgCount64(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal nItems As Integer)
    Const PROCEDURE As String = "CPerfCounters.StartAvgCount64"
    'DESCRIPTION: starts monitoring to be stopped by StopAvgCount - use for average time type counters interms of pure time (as opposed to number of
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    '            nItems - the number of items current (will increment or decremnt from this)
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        ' Here InitialValue holds the item count at the start, not a time; StopAvgCount64
        ' subtracts it from its own nItems.
        nKey = GetKey(sCounter, sCategory, sInstance)
        'NOTE BOTH STEPS DONE SO CAN USE SAME ROUTINE FOR ENDING THE MONITORING
        'this makes sure nothing has been summed yet
        CType(moCounters.Item(nKey), CPerfCounter).CounterObj.NextValue()
        'setting the initial value starts the 'stopwatch'
        CType(moCounters.Item(nKey), CPerfCounter).InitialValue = nItems
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub StopAvgCount64(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal nItems As Integer)
    Const PROCEDURE As String = "CPerfCounters.StopAvgCount64"
    'DESCRIPTION: calculates the average count of dynamic items
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    '            nItems - total number of items currently
    'RETURNS:
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Dim oCPerfCounter As CPerfCounter
    Try
        'locate the counter
        nKey = GetKey(sCounter, sCategory, sInstance)
        oCPerfCounter = CType(moCounters.Item(nKey), CPerfCounter)
        'get the difference between the initial value and the current number of items
        'this is the number of items to average at this 'ticlk'
        With oCPerfCounter
            ' Adds the change in item count since StartAvgCount64 to the counter, and one to the
            ' base for this tick. Example: started with 10 items and stopped with 14 adds 4;
            ' stopped with 7 instead adds -3.
            .CounterObj.IncrementBy(CType(nItems - .InitialValue, Long))
            'increment by one to log this ticlk
            .CounterBaseObj.Increment()
            'force the counter total to update
            .CounterObj.NextValue()
        End With
        oCPerfCounter = Nothing
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub InitElapsedTime(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.InitElapsedTime"
    'DESCRIPTION: use for monitoring an operations elapsed time
    'and calc the elapsed time - good if cant seem to get a count of items used
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS: none
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        ' The start ticks are saved after the reset, and CalcElapsedTime measures from them.
        With CType(moCounters.Item(nKey), CPerfCounter)
            'reset the counter
            .ResetCounter()
            'save the start time
            .InitialValue = DateTime.Now.Ticks
        End With
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Sub CalcElapsedTime(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String)
    Const PROCEDURE As String = "CPerfCounters.CalcElapsedTime"
    'DESCRIPTION: calculates the elapsed time since the last elapsedtime start
    'PARAMETERS: sCounter - the base name of the counter
    '            sCategory - the category name for this perf counter
    '            sInstance - the counter instance
    'RETURNS:
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Dim oCPerfCounter As CPerfCounter
    Try
        'locate the counter and record the elapsed time in seconds
        nKey = GetKey(sCounter, sCategory, sInstance)
        oCPerfCounter = CType(moCounters.Item(nKey), CPerfCounter)
        ' DateTime ticks are 100 ns each, so dividing by 10,000,000 gives seconds. The division
        ' yields a Double and CType rounds it to the nearest Long, with halves going to the even
        ' number: 25,000,000 ticks is 2.5 s and is stored as 2, while 35,000,000 ticks is stored
        ' as 4. RawValue is replaced, not added to, so each call reports the time since the last
        ' InitElapsedTime.
        oCPerfCounter.CounterObj.RawValue = CType((DateTime.Now.Ticks - oCPerfCounter.InitialValue) / 10000000, Long)
        oCPerfCounter = Nothing
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Sub
Public Function GetRawValue(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String) As Long
    Const PROCEDURE As String = "CPerfCounters.GetRawValue"
    'DESCRIPTION: given a counter name category and instance will return the
    ' value stored int he counter
    'PARAMETERS: sCounter is the caounter name
    'returns the raw value
    Dim sStackTrace As String = String.Empty
    Dim nKey As Integer
    Try
        nKey = GetKey(sCounter, sCategory, sInstance)
        ' If an error is caught, GetRawValue is never assigned, so the function returns 0, which
        ' cannot be told apart from a real zero.
        GetRawValue = CType(moCounters.Item(nKey), CPerfCounter).CounterObj.RawValue
        Exit Function

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackTrace)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
    End Try
End Function
''' <summary>
''' Maps enuCounterTypes to PerformanceCounterType one to one, except ElapsedTime. A value not
''' listed leaves the result at the zero value of PerformanceCounterType.
''' </summary>
Private Function CounterType(ByVal enuType As enuCounterTypes) As PerformanceCounterType
    'DESCRIPTION: Associates the custom enumeration of counter types with the PerformanceCounterType enumeration
    'Note: The custom enumeration is used so that VB can make use of the PerformanceCounterType enumeration
    'PARAMETERS: enuType is the custom Counter enumeration type
    'RETURNS: the Microsoft PerformanceCounterType enum associated with the custom enumeration
    Select Case enuType
        Case enuCounterTypes.AverageCount64
            CounterType = PerformanceCounterType.AverageCount64
        Case enuCounterTypes.AverageTimer32
            CounterType = PerformanceCounterType.AverageTimer32
        Case enuCounterTypes.NumberOfItems64
            CounterType = PerformanceCounterType.NumberOfItems64
        Case enuCounterTypes.NumberOfItems32
            CounterType = PerformanceCounterType.NumberOfItems32
        Case enuCounterTypes.NumberOfItemsHEX32
            CounterType = PerformanceCounterType.NumberOfItemsHEX32
        Case enuCounterTypes.NumberOfItemsHEX64
            CounterType = PerformanceCounterType.NumberOfItemsHEX64
        Case enuCounterTypes.RateOfCountsPerSecond32
            CounterType = PerformanceCounterType.RateOfCountsPerSecond32
        Case enuCounterTypes.RateOfCountsPerSecond64
            CounterType = PerformanceCounterType.RateOfCountsPerSecond64
        ' ElapsedTime is kept as a NumberOfItems32 counter, so the monitor shows the whole seconds
        ' written by CalcElapsedTime as a plain number.
        Case enuCounterTypes.ElapsedTime
            'note: this looks a little odd, and should be temporary until a means
            'of truncating the elapsed time calc is likely thru a call to something
            'like format(number, "#.###") - but we dont by default have references
            'to the VB runtime, so would need to require them in the VBP file
            CounterType = PerformanceCounterType.NumberOfItems32
        Case enuCounterTypes.CountPerTimeInterval32
            CounterType = PerformanceCounterType.CountPerTimeInterval32
        Case enuCounterTypes.CountPerTimeInterval64
            CounterType = PerformanceCounterType.CountPerTimeInterval64
    End Select
End Function

Private Sub SetPerfCounter(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String, ByVal enuType As enuCounterTypes)
    Const PROCEDURE As String = "CPerfCounters.SetPerfCounter"
    'DESCRIPTION: create a new perf counter object
    'PARAMETERS: see calling proc
    'RETURNS: none
    Dim oCPerfCounter As CPerfCounter
    Dim nKey As Integer
    ' Average types also get an AverageBase counter, matching the base that the Create methods add
    ' for these same two types.
    If enuType = enuCounterTypes.AverageTimer32 Or enuType = enuCounterTypes.AverageCount64 Then
        oCPerfCounter = New CPerfCounter(sCounter, sCategory, sInstance, CounterType(enuType), PerformanceCounterType.AverageBase)
    Else
        oCPerfCounter = New CPerfCounter(sCounter, sCategory, sInstance, CounterType(enuType))
    End If
    nKey = GetKey(sCounter, sCategory, sInstance)
    'Probably dont want to add the same key more than once
    '(ie probably ok to call from more than one routine)
    Try
        ' SortedList.Add throws on a key already present, and that error is ignored, so
        ' registering a counter twice keeps the first object and its InitialValue.
        moCounters.Add(nKey, oCPerfCounter)
    Catch
        'ignore
    End Try
End Sub
''' <summary>
''' Builds the key by upper-casing the three names, joining them with semicolons and hashing the
''' result, so lookups ignore case. Example: "Hits", "App", "Main" become "HITS;APP;MAIN" before
''' hashing. Every caller must pass the same three names it registered with, and none of them may be
''' Nothing, since ToUpper is called on each.
''' </summary>
Private Function GetKey(ByVal sCounter As String, ByVal sCategory As String, ByVal sInstance As String) As Integer
    'DESCRIPTION: creates an hash of the counter, cat and instance for use as a unique key
    'NOTE: NEEDS TO REALLY BE A LONG DUE TO ROLLOVER TO -VE NO - TO PREVENT DUPLICATE KEYS
    'PARAMETERS: sCounter - name of the counter
    '            sCategory - name of the category
    '            sInstance - name of the instance
    'RETURNS: an unique key generated from the above values
    'add it in
    GetKey = String.Format("{0};{1};{2}", sCounter.ToUpper, sCategory.ToUpper, sInstance.ToUpper).GetHashCode
End Function
End Class
