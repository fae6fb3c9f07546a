' Holds one profile's identity and settings for COM clients and for the IWorld interface. Setting
' Name derives the short name and the profile's .vtp database path. Several getters call
' Initialize before they read their field, while others return the stored field directly. The
' setters for the DSS flags, Description and GlobalScope also write the value through moIni, but
' the Changed* dates and the grey-column list live only in memory. Every getter logs an exception
' only when FilterNativeException accepts it, then returns the type's default; setters have no
' handler, so their exceptions reach the caller.
Option Strict Off
Option Explicit On
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports ZenveLor

<ComClass("20E820BB-4F84-4A07-AC52-B67B43AF8533", "834F190F-B62B-4F17-AEB9-07FB46544028")> Partial Public Class CProfile
    Implements ZenveLor.IWorld, IDisposable

    ''' <summary>
    ''' The profile's own settings store, which the DSS, Description and GlobalScope setters write
    ''' to. Dispose disposes it and sets it to Nothing, so any later write through it raises a
    ''' NullReferenceException to the caller.
    ''' </summary>
    Public moIni As CIni

    ''' <summary>
    ''' The value is the same as the literal default that SignalsRunDate passes to LoadData. The
    ''' field is Shared and not ReadOnly, so assigning to it changes the value for every instance.
    ''' </summary>
    Public Shared DEF_DATE As DateTime = #1/1/1998#

    Private mbProcessDSS As Boolean
    Private mbFLUsesDSSView As Boolean
    Private msProfileName As String
    Private msProfileShortName As String
    Private msProfileDatabase As String
    ''' <summary>
    ''' Read by ProfileType only after Initialize(False) has run.
    ''' </summary>
    Private mnProfileType As ZenveLor.enuProfileType 'SymbolType alias or symbolset alias
    Private msSymbolType As String
    Private mnSymbolType As ZenveLor.enuSymbolType 'SymbolType alias or symbolset alias
    Private msDescription As String

    ''' <summary>
    ''' This field and mnMinCompression are returned without any Initialize call, so they hold
    ''' whatever was last stored in them.
    ''' </summary>
    Private mnMinPeriodicity As ZenveLor.enuPeriodicity
    Private mnMinCompression As Short
    Private mnProfileMode As ZenveLor.enuProfileMode
    Private mbGlobalScope As Boolean
    ''' <summary>
    ''' Dispose sets this to False.
    ''' </summary>
    Private mbInitialized As Boolean

    ''' <summary>
    ''' These three timestamps are never persisted here: their setters only assign the field.
    ''' </summary>
    Private mdChangedData As DateTime
    Private mdChangedSignals As DateTime
    Private mdChangedBackTest As DateTime

    ''' <summary>
    ''' Query definitions keyed by string. In this class the only use is the Clear call in Dispose.
    ''' </summary>
    Private mcolUpdateQueries As Dictionary(Of String, DAO.QueryDef)


    Private moDSSSettings As CProfileDSSSettings
    Private msProfileList As String 'if specified, is a large string that contains n seperated sumbol sets.

    Public Property Name() As String Implements ZenveLor.IWorld.Name
        Get
            ' The exception filter fills sREt with native exception details, which are then
            ' appended to the stack trace passed to LogError. The same pattern repeats in every
            ' getter.
            Dim sREt As String = String.Empty
            Try
                Name = msProfileName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal sProfileName As String)
            ' Setting the name overwrites the short name and the database path as well. For the
            ' name "Alpha" the path becomes AppPath() & "\PROFILES\Alpha.vtp". Any value assigned
            ' earlier through Shortname is replaced by the result of UniqueProfileShortName(name,
            ' "1").
            msProfileName = sProfileName
            msProfileShortName = UniqueProfileShortName(sProfileName, "1")
            msProfileDatabase = AppPath() & "\PROFILES\" & msProfileName & ".vtp"
        End Set
    End Property
    ''' <summary>
    ''' Releases moIni and clears the query dictionary. After this call, setters that write through
    ''' moIni fail until it is assigned again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sREt As String = String.Empty
        Try
            ' The Nothing check lets Dispose run when moIni was never assigned.
            If Not moIni Is Nothing Then moIni.Dispose()
            moIni = Nothing
            mcolUpdateQueries.Clear()
            mbInitialized = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored settings object itself, not a copy, and does not call Initialize first.
    ''' </summary>
    Public ReadOnly Property DSSSettings() As CProfileDSSSettings
        Get
            Dim sREt As String = String.Empty
            Try
                DSSSettings = moDSSSettings
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property
    Public Property ProcessDSS() As Boolean
        Get
            Dim sREt As String = String.Empty
            Try
                ProcessDSS = mbProcessDSS
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The field is assigned before the save, so if SaveData throws, the in-memory value
            ' has already changed. FLUsesDSSView uses the opposite order.
            mbProcessDSS = Value
            moIni.SaveData("DSS", "Process", mbProcessDSS)
        End Set
    End Property
    Public Property FLUsesDSSView() As Boolean
        Get
            Dim sREt As String = String.Empty
            Try
                FLUsesDSSView = mbFLUsesDSSView
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The value is saved first, so the field stays unchanged when SaveData throws.
            moIni.SaveData("DSS", "FLUsesDSSView", Value)
            mbFLUsesDSSView = Value
        End Set
    End Property

    Public Property Shortname() As String
        Get
            Dim sREt As String = String.Empty
            Try
                Shortname = msProfileShortName
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal sName As String)
            ' Set directly with no uniqueness step and no write to moIni. A later Name assignment
            ' replaces it.
            msProfileShortName = sName
        End Set
    End Property

    ''' <summary>
    ''' Returns the same field as ProfileDB.
    ''' </summary>
    Public ReadOnly Property ProfileDatabase() As String
        Get
            Dim sREt As String = String.Empty
            Try
                ProfileDatabase = msProfileDatabase
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ProfileType() As ZenveLor.enuProfileType
        Get
            Dim sREt As String = String.Empty
            Try
                ' Initialize(False) runs before the field is read. SymbolTypeEnum does not make
                ' this call, so it can return a value read earlier than the one SymbolType
                ' returns.
                Initialize(False)
                ProfileType = mnProfileType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property SymbolType() As String
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                SymbolType = msSymbolType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property SymbolTypeEnum() As enuSymbolType
        Get
            Dim sREt As String = String.Empty
            Try
                SymbolTypeEnum = mnSymbolType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' An alias of ProfileDatabase: both return msProfileDatabase.
    ''' </summary>
    Public ReadOnly Property ProfileDB() As String
        Get
            Dim sREt As String = String.Empty

            Try
                ProfileDB = msProfileDatabase
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property
    Public Property GlobalScope() As Boolean
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                GlobalScope = mbGlobalScope
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal bScope As Boolean)
            ' Calls Initialize(True) here, not the Initialize(False) used by the getter, before
            ' persisting the flag under PROFILE_SECT_DESC.
            Initialize(True)
            moIni.SaveData(PROFILE_SECT_DESC, PROFILE_GLOBAL, bScope)
            mbGlobalScope = bScope
        End Set
    End Property

    ''' <summary>
    ''' Chooses where configuration lives. A global-scope profile uses goGlobals.ConfigDatabasePath,
    ''' and any other profile uses its own .vtp file built when Name was set.
    ''' </summary>
    Public Function ConfigurationDatabase() As String
        Dim sREt As String = String.Empty

        Try
            Initialize(False)

            If mbGlobalScope = True Then
                ConfigurationDatabase = goGlobals.ConfigDatabasePath
                Exit Function
            End If
            ConfigurationDatabase = msProfileDatabase
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
        End Try
    End Function
    ''' <summary>
    ''' Read from storage on each access, with #1/1/1998# returned when the key "Signal Date Long"
    ''' is absent.
    ''' </summary>
    Public ReadOnly Property SignalsRunDate() As DateTime 'last time the signals were run. Must be stored on a per profile basis.
        Get
            Dim sREt As String = String.Empty

            Try
                ' When this instance is the current goProfile, the value comes from goProfileIni
                ' and Initialize is not called. Every other instance reads from its own moIni
                ' after Initialize(True).
                If goProfile Is Me Then
                    SignalsRunDate = goProfileIni.LoadData(INI_SECT_TASK_LIST, "Signal Date Long", #1/1/1998#)
                    Exit Property
                End If


                Initialize(True)
                SignalsRunDate = moIni.LoadData(INI_SECT_TASK_LIST, "Signal Date Long", #1/1/1998#)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Empties the grey-column list that the GreyColumn setter builds. The list only grows until
    ''' this is called.
    ''' </summary>
    Public Sub GreyReset()
        Dim sREt As String = String.Empty
        Try
            msProfileList = ""
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
        End Try
    End Sub

    ''' <summary>
    ''' The grey-column list is one string in which each entry is wrapped in pipes. Setting "ES" and
    ''' then "NQ" gives "|ES||NQ|", and reading "NQ" then finds "|NQ|".
    ''' </summary>
    Public Property GreyColumn(ByVal sProfile As String) As Boolean
        Get
            Dim sREt As String = String.Empty
            Dim sPrefix As String
            Dim iCustCompression As Short
            Dim eCustPeriod As enuPeriodicity
            Try
                ' When DeductPrefix returns True, only the extracted prefix is looked up, so a
                ' name carrying periodicity and compression parts matches the plain name stored in
                ' the list.
                If CPeriod.DeductPrefix(sProfile, eCustPeriod, iCustCompression, sPrefix) = True Then
                    sProfile = sPrefix
                End If

                ' InStr returns 0 while the list is Nothing or empty, so every column reads False
                ' before the first set or after GreyReset.
                GreyColumn = (InStr(msProfileList, "|" & sProfile & "|") > 0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal bFlag As Boolean)
            ' Only True adds an entry, and assigning False does not remove one. The name is
            ' appended as given, without the prefix step the getter applies, and the same name can
            ' be appended more than once.
            If bFlag = True Then
                msProfileList = msProfileList & "|" & sProfile & "|"
            End If
        End Set
    End Property
    Public Property ChangedData() As DateTime
        Get
            Dim sREt As String = String.Empty
            Try
                ChangedData = mdChangedData
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal dNewDate As DateTime)
            mdChangedData = dNewDate
        End Set
    End Property
    Public Property ChangedSignals() As DateTime
        Get
            Dim sREt As String = String.Empty
            Try
                ChangedSignals = mdChangedSignals
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal dNewDate As DateTime)
            mdChangedSignals = dNewDate
        End Set
    End Property
    Public Property ChangedBackTest() As DateTime
        Get
            Dim sREt As String = String.Empty
            Try
                ' Clamps a stored time that lies after the local clock. The comparison uses Now(),
                ' but the replacement value comes from goGlobals.OT_Now() and is written back to
                ' the field, so the clamp persists for later reads.
                If mdChangedBackTest > Now() Then mdChangedBackTest = goGlobals.OT_Now()
                ChangedBackTest = mdChangedBackTest
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal dNewDate As DateTime)
            mdChangedBackTest = dNewDate
        End Set

    End Property
    Public ReadOnly Property ProfileMode() As ZenveLor.enuProfileMode Implements IWorld.ProfileMode
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                ProfileMode = mnProfileMode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsEODProfile() As Boolean Implements IWorld.IsEODProfile
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                IsEODProfile = (mnProfileMode = enuProfileMode.enuEOD)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsRTProfile() As Boolean Implements IWorld.IsRTProfile
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                IsRTProfile = (mnProfileMode = enuProfileMode.enuRT)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' True exactly when the mode is enuEOD, which is the same test IsEODProfile applies.
    ''' </summary>
    Public ReadOnly Property IsOmniScanProfile() As Boolean
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                IsOmniScanProfile = (mnProfileMode = enuProfileMode.enuEOD)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property IsTestProfile() As Boolean Implements IWorld.IsTestProfile
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                IsTestProfile = (mnProfileMode = enuProfileMode.enuTest)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Mirrors AllowsIntradayPeriodicities, which calls Initialize(False) again on its own.
    ''' </summary>
    Public ReadOnly Property IsUsingRTLoadSave() As Boolean
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                IsUsingRTLoadSave = (AllowsIntradayPeriodicities = True)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Realtime and test profiles always allow intraday periodicities. Any other mode, end-of-day
    ''' included, takes the value of goGlobals.DalrizaInternal.
    ''' </summary>
    Public ReadOnly Property AllowsIntradayPeriodicities() As Boolean
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                If IsRTProfile = True OrElse IsTestProfile = True Then
                    AllowsIntradayPeriodicities = True
                    Exit Property
                End If
                AllowsIntradayPeriodicities = goGlobals.DalrizaInternal
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The getter calls Initialize(False) first, but the setter does not. The setter assigns the
    ''' field and then writes it to moIni under PROFILE_SECT_DESC.
    ''' </summary>
    Public Property Description() As String
        Get
            Dim sREt As String = String.Empty
            Try
                Initialize(False)
                Description = msDescription
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            msDescription = sDescription
            moIni.SaveData(PROFILE_SECT_DESC, PROFILE_ITEM_DESC, sDescription)
        End Set
    End Property

    ''' <summary>
    ''' Implements IWorld.MinPeriodicity by returning the stored field without initializing.
    ''' </summary>
    Public ReadOnly Property MinPeriodicity() As ZenveLor.enuPeriodicity Implements IWorld.MinPeriodicity
        Get
            Dim sREt As String = String.Empty
            Try
                MinPeriodicity = mnMinPeriodicity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Implements IWorld.MinCompression by returning the stored field without initializing, like
    ''' MinPeriodicity.
    ''' </summary>
    Public ReadOnly Property MinCompression() As Short Implements IWorld.MinCompression
        Get
            Dim sREt As String = String.Empty
            Try
                MinCompression = mnMinCompression
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sREt)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sREt, False)
            End Try
        End Get
    End Property

End Class
