' Exposes error-reporting setup to COM clients through a late-bindable dispatch interface. Each
' public method forwards its arguments to the matching routine in modOTError inside a Try block.
' The Catch clauses use an exception filter, FilterNativeException, which receives the native
' exception pointers while the faulting frame is still live and fills strInfo. A caught exception
' is passed to LogError with its managed stack trace and that native detail appended.
Imports System.Runtime.Remoting.Messaging
Imports System.EventArgs
Imports ZenveLor.clsOTDBAttributes
Imports ZenveLor.clsOTDBAttributesAssingedToGlobalDataType
Imports ZenveLor.clsOTDBAttributeToGlobalDataTypeDef
Imports ZenveLor.clsOTDBAttributesLib
Imports ZenveLor.clsOTDBAttributesToGDT
Imports ZenveLor.clsOTDBClass
Imports ZenveLor.clsOTDBClasses
Imports ZenveLor.clsOTDBClassHistory
Imports ZenveLor.clsOTDBClassHistories
Imports ZenveLor.clsOTDBClassesAttributes
Imports ZenveLor.clsOTDBClassesLib
Imports ZenveLor.clsOTDBClassTemplateFileAttribute
Imports ZenveLor.clsOTDBClassTemplateFileAttributes
Imports ZenveLor.clsOTDBConfiguration
Imports ZenveLor.clsOTDBConfigurations
Imports ZenveLor.clsOTDBConfigurationsLib
Imports ZenveLor.clsOTDBDocumentation
Imports ZenveLor.clsOTDBDocumentations
Imports ZenveLor.clsOTDBDocumentationsLib
Imports ZenveLor.clsOTDBEnumDefinition
Imports ZenveLor.clsOTDBEnumDefinitions
Imports ZenveLor.clsOTDBEnumDefinitionsLib
Imports ZenveLor.clsOTDBFileSystem
Imports ZenveLor.clsOTDBGlobalDataType
Imports ZenveLor.clsOTDBGlobalDataTypes
Imports ZenveLor.clsOTDBGroup
Imports ZenveLor.clsOTDBGroupAccessLevel
Imports ZenveLor.clsOTDBGroupPath
Imports ZenveLor.clsOTDBLeftRight
Imports ZenveLor.clsOTDBMultiLanguageItem
Imports ZenveLor.clsOTDBMultiLanguageItems
Imports ZenveLor.clsOTDBMultiLanguageItemsLib
Imports ZenveLor.clsOTDBN2MMapping
Imports ZenveLor.clsOTDBN2MRelation
Imports ZenveLor.clsOTDBObject
Imports ZenveLor.clsOTDBObjectAttribute
Imports ZenveLor.clsOTDBObjectAttributes
Imports ZenveLor.clsOTDBObjectClass
Imports ZenveLor.clsOTDBObjectFrame
Imports ZenveLor.clsOTDBObjectLeftRightBase
Imports ZenveLor.clsOTDBObjectReferences
Imports ZenveLor.clsOTDBObjectRights
Imports ZenveLor.clsOTDBObjects
Imports ZenveLor.clsOTDBObjectUserReportFilter
Imports ZenveLor.clsOTDBRibbonTab
Imports ZenveLor.clsOTDBRibbonTabsLib
Imports ZenveLor.clsOTDBStaticAttribute
Imports ZenveLor.clsOTDBStaticAttributes
Imports ZenveLor.clsOTDBStructEntry
Imports ZenveLor.clsOTDBTransaction
Imports ZenveLor.clsOTDBTransactions
Imports ZenveLor.clsOTDBUser
Imports ZenveLor.clsOTDBUserGroup
Imports ZenveLor.clsOTDBUserPath
Imports ZenveLor.clsOTDBUserReportFilter
Imports ZenveLor.clsOTDBUsers
Imports ZenveLor.clsOTDBUserSetting
Imports ZenveLor.clsOTDBUserSettings
Imports ZenveLor.clsOTDBxlcOTDBGroupAccessLevels
Imports ZenveLor.clsOTDBxlcOTDBGroupPaths
Imports ZenveLor.clsOTDBxlcOTDBObjectRelationRights
Imports ZenveLor.clsOTDBxlcOTDBObjectRights
Imports ZenveLor.clsOTDBxlcOTDBUserPaths
Imports ZenveLor.clsOTDBReportDefinition
Imports ZenveLor.clsOTDBReportDefinitions
Imports ZenveLor.clsOTDBReportDefinitionsLib
Imports ZenveLor.clsOTDBUserReportSelectionAttributes
Imports ZenveLor.clsOTDBUserReportSelectionChangeAttributes
Imports ZenveLor.clsOTDBUserReportSelectionCriteria
Imports ZenveLor.clsOTDBUserReportSelectionCriterias
Imports ZenveLor.unvell.ReoGrid.Formula.DefaultFormulaCollector

Imports ZenveLor.clsOTDBUserReportSelectionObjects
Imports ZenveLor.clsOTDBUserReportSelectionObjectRights

Imports VTWeb110.String
Imports ZenveLor.VT_Constants
Imports ZenveLor.modOTError

''' <summary>
''' The fixed class GUID keeps the COM registration stable across builds. ClassInterfaceType.None
''' stops .NET from generating a class interface, so COM clients reach the methods only through
''' _COTWebLib.
''' </summary>
<System.Runtime.InteropServices.Guid("12B0686F-369F-4A65-85C1-90069276C208")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class COTWebLib
    Implements _COTWebLib

#Region "Export Functions"

    ''' <summary>
    ''' SilentReport is assigned before modOTError.InitError runs, so the flag is already set by the
    ''' time the log path and file name are handed over.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String,
                         ByVal sLogFileName As String,
                         ByVal bSilentReport As Boolean) _
    Implements _COTWebLib.InitError

        ' strInfo starts empty and is given to FilterNativeException in the Catch filter. Whatever
        ' the filter leaves in it is logged under the native exception header.
        Dim strInfo As String = String.Empty

        Try

            modOTError.SilentReport = bSilentReport
            modOTError.InitError(sPath,
                                 sLogFileName)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strInfo)

            ' The When clause runs before the stack unwinds, which is why GetExceptionPointers
            ' still describes the current exception. Only exceptions the filter accepts land here;
            ' any others keep propagating to the caller. The log text is the stack trace, two line
            ' breaks, the header, and then strInfo.
            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' Reports whether modOTError has recorded an error. The query itself runs under the same
    ''' native-exception filter as the other methods.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean _
    Implements _COTWebLib.ErrorOccurred

        Dim strInfo As String = String.Empty
        Dim bErrorOccurred As Boolean

        Try

            ' If this call throws and the filter catches it, bErrorOccurred keeps its default
            ' value of False, so the method then reports no error.
            bErrorOccurred = modOTError.ErrorOccurred()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strInfo)

            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strInfo, False)

        End Try

        Return bErrorOccurred

    End Function

    ''' <summary>
    ''' Registers an exception type by name with modOTError. This is the name-only overload; the
    ''' other overload also takes an error number.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String) _
    Implements _COTWebLib.AddFilterException

        Dim strInfo As String = String.Empty

        Try

            modOTError.AddFilterException(sExceptionTypeName)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strInfo)

            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' Same registration as the name-only overload, but nErrorNr is forwarded along with the type
    ''' name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, _
                                  ByVal nErrorNr As Integer) _
    Implements _COTWebLib.AddFilterException

        Dim strInfo As String = String.Empty

        Try

            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), strInfo)

            LogError(ex, Err().Number, Err().Description, _
                     ex.StackTrace() & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strInfo, False)

        End Try

    End Sub

#End Region

#Region "COM interfaces"

    ''' <summary>
    ''' This GUID must stay the interface GUID that registered COM clients know.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("505A675F-418C-446C-8F19-03E1BCBFA001"),
     System.Runtime.InteropServices.ComVisible(True)>
    Public Interface _COTWebLib

        ''' <summary>
        ''' DispIds are what late-bound COM clients use to call members, so these numbers must not
        ''' change once clients exist.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(1)> Sub InitError(ByVal sPath As String,
                                                                 ByVal sLogFileName As String,
                                                                 ByVal bSilentReport As Boolean)

        <System.Runtime.InteropServices.DispId(2)> Function ErrorOccurred() As Boolean

        ''' <summary>
        ''' The two AddFilterException overloads share one name, so DispIds 3 and 4 are what tell
        ''' them apart for dispatch callers.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(3)> Sub AddFilterException(ByVal sExceptionTypeName As String)

        ''' <summary>
        ''' This is the overload that adds the error number.
        ''' </summary>
        <System.Runtime.InteropServices.DispId(4)> Sub AddFilterException(ByVal sExceptionTypeName As String,
                                                                          ByVal nErrorNr As Integer)
    End Interface

#End Region

End Class
