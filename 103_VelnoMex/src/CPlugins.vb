' Reads data-service definitions from Components.ini files in the application's Database folder
' and in each subfolder of PLUGINS, and exposes them through COM by service ID. GetDataServiceIDs
' builds the list of IDs from each file's "General" section. Every setting lookup goes through
' GetServicePath, which finds the first ini whose section for that ID has a Name. The typed
' GetServiceProperty overloads then read one key from that file, or return the caller's default
' when no file is found. The public members wrap these calls so that filtered exceptions are
' logged rather than raised.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports ZenveLor

''' <summary>
''' The two GUIDs are the COM class and interface identifiers; changing them breaks existing COM
''' clients that bind by ID.
''' </summary>
<ComClass("8FC722D7-F14C-437B-A5D2-7233DA6EA234", "B8B9CE8C-A853-4149-81BA-71A43223B6A6")> Public Class CPlugins
    Private Const COMPONENT_INI_FILE As String = "Components.ini"

    ''' <summary>
    ''' Holds only the service count and the SRV_n entries; each service's own settings live in a
    ''' section named after its ID in the same file.
    ''' </summary>
    Private Const INI_SECT_COMPONENTS As String = "General"

    ''' <summary>
    ''' Fills all outputs through separate lookups, so each one repeats the path search; the cached
    ''' path in GetServicePath keeps repeats for the same ID cheap. If a lookup throws and is
    ''' caught, the outputs already assigned keep their new values and the rest keep what the caller
    ''' passed in.
    ''' </summary>
    Public Sub GetDataSettings(ByVal sServiceID As String, ByRef sName As String, ByRef bIntraday As Boolean, ByRef bEndOfDay As Boolean, ByRef sObjectEOD As String, ByRef sObjectRT As String, ByRef bDisablePassword As Boolean, ByRef nFuturesIndex As Integer)
        Dim sErr As String = String.Empty
        Try
            sName = GetServiceProperty(sServiceID, "Name", "")
            bIntraday = GetServiceProperty(sServiceID, "Intraday", False)
            bEndOfDay = GetServiceProperty(sServiceID, "EndOfDay", False)
            sObjectEOD = GetServiceProperty(sServiceID, "ObjectEOD", "")
            sObjectRT = GetServiceProperty(sServiceID, "ObjectRT", "")
            bDisablePassword = GetServiceProperty(sServiceID, "DisablePassword", False)
            nFuturesIndex = GetServiceProperty(sServiceID, "FuturesIndex", 0)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when a filtered exception is caught and logged, so callers must handle a
    ''' missing array.
    ''' </summary>
    Public Function GetDataServiceIDs() As String()
        Dim sErr As String = String.Empty

        Try
            Dim strName As String
            Dim strServices As String

            ' Database IDs come first, then each plugin folder's IDs in the order Dir returns
            ' them; the same ID may appear more than once.
            strServices = GetServices(AppPath() & "\Database\")

            Dim strSubDir As String

            strSubDir = AppPath() & "\PLUGINS\"
            ' Dir with the Directory attribute also returns plain files, which is why each entry
            ' is checked with GetAttr below.
            strName = VB.Dir(strSubDir, FileAttribute.Directory)

            Do While Len(strName) > 0
                If strName <> "." And strName <> ".." Then
                    'Make sure we are getting a directory entry
                    If (GetAttr(strSubDir & strName) And FileAttribute.Directory) = FileAttribute.Directory Then
                        ' For example, Database with SRV_0=A and SRV_1=B plus one plugin listing C
                        ' gives "A,B,C". A folder whose count is 0 adds just a comma, so Split
                        ' yields an empty element.
                        strServices = strServices & "," & GetServices(strSubDir & strName)
                    End If
                End If

                ' Calling Dir with no arguments continues the search started above, so no other
                ' Dir search may start inside this loop.
                strName = VB.Dir()
            Loop

            Return Split(strServices, ",")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Joins SRV_0 through SRV_(n-1) from the General section with commas. When the count is 0, the
    ''' loop never runs and the result is Nothing. A non-numeric count makes CInt throw.
    ''' </summary>
    Private Function GetServices(ByVal sPath As String) As String
        Dim nIndex As Integer
        Dim strValue As String
        Dim nNumServices As Integer
        Dim strServices As String

        strValue = CIni.LoadStringFromIni(sPath & "\" & COMPONENT_INI_FILE, INI_SECT_COMPONENTS, "Number Services", "0")

        nNumServices = CInt(strValue)
        For nIndex = 0 To nNumServices - 1
            strValue = CIni.LoadStringFromIni(sPath & "\" & COMPONENT_INI_FILE, INI_SECT_COMPONENTS,
                                    "SRV_" & nIndex, "")

            ' The first entry is assigned directly so the list has no leading comma; an empty
            ' SRV_n value still adds a comma.
            If nIndex = 0 Then
                strServices = strValue
            Else
                strServices = strServices & "," & strValue
            End If
        Next

        GetServices = strServices
    End Function

    'Returns the ini file for the service id
    Private Function GetServicePath(ByVal sServiceID As String) As String
        ' Static locals in an instance method persist per instance across calls. This one keeps
        ' the last path examined, including a failed plugin path after a miss, and later calls try
        ' it first.
        Static strFile As String
        Dim strName As String

        'Try the last path, unless the Database file defines the service
        If Len(strFile) > 0 AndAlso (strFile = AppPath() & "\Database\" & COMPONENT_INI_FILE OrElse Len(CIni.LoadStringFromIni(AppPath() & "\Database\" & COMPONENT_INI_FILE, sServiceID, "Name", "")) = 0) Then
            strName = CIni.LoadStringFromIni(strFile, sServiceID, "Name", "")

            If Len(strName) > 0 Then
                GetServicePath = strFile
                Exit Function
            End If
        End If

        ' Search order is the cached file (used only when it is Database or Database lacks the ID),
        ' then Database, then each plugin folder in Dir order.
        ' The first file whose section has a non-empty Name wins, so an ID defined in both
        ' Database and a plugin resolves to Database. A service without a Name key is never found.
        strFile = AppPath() & "\Database\" & COMPONENT_INI_FILE
        strName = CIni.LoadStringFromIni(strFile, sServiceID, "Name", "")

        If Len(strName) > 0 Then
            GetServicePath = strFile
            Exit Function
        End If

        ' If no plugin folder defines the ID, the loop ends without assigning the result, so the
        ' function returns Nothing and callers treat that as not found.
        strFile = AppPath() & "\PLUGINS\"
        strName = VB.Dir(AppPath() & "\PLUGINS\", FileAttribute.Directory)

        Do While Len(strName) > 0
            If strName <> "." And strName <> ".." Then
                ' strFile is overwritten on every entry, so after a full miss it holds whatever
                ' path was examined last rather than a matching file.
                strFile = AppPath() & "\PLUGINS\" & strName

                'Make sure we are getting a directory entry
                If (GetAttr(strFile) And FileAttribute.Directory) = FileAttribute.Directory Then
                    strFile = strFile & "\" & COMPONENT_INI_FILE
                    strName = CIni.LoadStringFromIni(strFile, sServiceID, "Name", "")

                    If Len(strName) > 0 Then
                        GetServicePath = strFile
                        Exit Do
                    End If
                End If
            End If

            strName = VB.Dir()
        Loop
    End Function

    ''' <summary>
    ''' Len treats a Nothing path as 0, so an unknown service ID yields sDefault without reading any
    ''' file.
    ''' </summary>
    Private Function GetServiceProperty(ByVal sServiceID As String, ByVal sItem As String, ByVal sDefault As String) As String
        Dim strFile As String

        strFile = GetServicePath(sServiceID)

        If Len(strFile) > 0 Then
            GetServiceProperty = CIni.LoadStringFromIni(strFile, sServiceID, sItem, sDefault)
        Else
            GetServiceProperty = sDefault
        End If
    End Function

    Private Function GetServiceProperty(ByVal sServiceID As String, ByVal sItem As String, ByVal bDefault As Boolean) As Boolean
        Dim strFile As String

        strFile = GetServicePath(sServiceID)

        If Len(strFile) > 0 Then
            ' How the text is turned into True or False is left entirely to
            ' CIni.LoadStringBooleanFromIni.
            GetServiceProperty = CIni.LoadStringBooleanFromIni(strFile, sServiceID, sItem, bDefault)
        Else
            GetServiceProperty = bDefault
        End If
    End Function

    Private Function GetServiceProperty(ByVal sServiceID As String, ByVal sItem As String, ByVal nDefault As Integer) As Integer
        Dim strFile As String
        Dim strValue As String

        ' The default is set first so that a missing file or a non-numeric value both fall through
        ' to it.
        GetServiceProperty = nDefault

        strFile = GetServicePath(sServiceID)

        If Len(strFile) > 0 Then
            strValue = CIni.LoadStringFromIni(strFile, sServiceID, sItem, nDefault.ToString)

            ' IsNumeric filters text such as "abc", which returns nDefault. "2.5" passes and CInt
            ' rounds it to 2, while a value beyond Integer range passes IsNumeric and then makes
            ' CInt throw.
            If IsNumeric(strValue) Then
                GetServiceProperty = CInt(strValue)
            End If
        End If
    End Function

    ''' <summary>
    ''' Like the other indexed properties, this does one lookup per call and returns the type's
    ''' default (Nothing, False or 0) after a logged exception.
    ''' </summary>
    Public ReadOnly Property Name(ByVal sServiceID As String) As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "Name", "")
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Intraday(ByVal sServiceID As String) As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "Intraday", False)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property EndOfDay(ByVal sServiceID As String) As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "EndOfDay", False)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Reads the BatchDownload key, which GetDataSettings does not return; callers needing it must
    ''' use this property.
    ''' </summary>
    Public ReadOnly Property BatchDownload(ByVal sServiceID As String) As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "BatchDownload", False)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property BatchDownloadSymbol(ByVal sServiceID As String) As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "BatchDownloadSymbol", False)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ObjectEOD(ByVal sServiceID As String) As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "ObjectEOD", "")
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ObjectRT(ByVal sServiceID As String) As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "ObjectRT", "")
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The ini key read here is "Assembly", not a key named after the property.
    ''' </summary>
    Public ReadOnly Property LibraryRT(ByVal sServiceID As String) As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "Assembly", "")
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property


    Public ReadOnly Property ObjectBatchDownload(ByVal sServiceID As String) As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "ObjectBatchDownload", "")
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property DisablePassword(ByVal sServiceID As String) As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "DisablePassword", False)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the Integer overload, so a missing or non-numeric FuturesIndex gives 0.
    ''' </summary>
    Public ReadOnly Property FuturesIndex(ByVal sServiceID As String) As Integer
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "FuturesIndex", 0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The ini key is "HasCONTConvertion" as spelled here; a key written any other way is not found
    ''' and the result is False.
    ''' </summary>
    Public ReadOnly Property ProvideContinuousConvertion(ByVal sServiceID As String) As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return GetServiceProperty(sServiceID, "HasCONTConvertion", False)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                LogError(ex, VB.Err.Number, VB.Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErr, False)
            End Try
        End Get
    End Property

End Class
