Imports Microsoft.Win32
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' Every member wraps its body in Try with a catch filtered by FilterNativeException. sFullPath
''' starts empty, is handed to the filter and is then appended to the logged stack text. When the
''' filter accepts, the error goes to LogError and a function returns its type's default: Nothing,
''' 0, False or Date.MinValue. When the filter declines, the exception propagates to the caller.
''' </summary>
Public Module modAppUtils
    '    *******************************************************************************
    '    Module: modAppUtils
    '    Description: Application specific helper functions.
    '*******************************************************************************


    '--- Win32 API Declares------------------------------------------------------------------
#Region " Win32 Declarations"

#Enable Warning BC42301 ' XML comment block is not well-formed XML

    '********************************************************************************************
    '* Declare:    GetWindowRect
    '* Description
    '* This function retrieves the dimensions of the bounding rectangle of the specified
    '* window.  The dimensions are given in screen coordinates that are relative to the
    '* upper-left corner of the screen.
    '*      Parameter       Description
    '*      hwnd            Identifies the window
    '*      lpRect          Pointer to a Rect structure that receives the screen
    '*                      coordinates of the upper-left and lower-right corners of the
    '*                      window.
    '* Returns  - the zero is returned if GetWIndowRect fails otherwise return value is
    '            non zero.
    '********************************************************************************************
    Private Declare Function GetWindowRectAPI Lib "user32" Alias _
        "GetWindowRect" (ByVal hwnd As Integer, _
        ByVal lpRect As IntPtr) As Integer

    '********************************************************************************************
    '* Declare:   GetClientRect
    '* Description
    '   This function retrieves the coordinates of a window's client area. The client
    '   coordinates specify the upper-left and lower-right corners of the client area.
    '   Because client coordinates are relative to the upper-left corner of a window's
    '   client area, the coordinates of the upper-left corner are (0,0).
    '*      Parameter       Description
    '*      hwnd            Identifies the window
    '*      lpRect          Pointer to a Rect structure that receives the client
    '*                      coordinates of the upper-left and lower-right corners of the
    '*                      client area.
    '* Returns  - the zero is returned if it fails otherwise return value is
    '            non zero.
    '********************************************************************************************
    Private Declare Function GetClientRectAPI Lib "user32" Alias _
        "GetClientRect" (ByVal hwnd As Integer, _
        ByVal lpRect As IntPtr) As Integer

    '********************************************************************************************
    '* Declare:   SetWindowPos
    '* Description
    '*      The SetWindowPos function changes the position and dimensions of the specified
    '*      window. For a top-level window, the position and dimensions are relative to the
    '*      screen upper-left corner. For a child window, they are relative to
    '*      the client-area upper-left corner.
    '*      Parameter                   Description
    '*      hwnd                        Identifies the window
    '*      hWndInsertAfter             Identifies the window to precede the positioned
    '*                                  window in the Z order.
    '*      x                           Specifies the new position of the left side of the window.
    '*      y                           Specifies the new position of the top of the window.
    '*      cx                          Specifies the new width of the window. If SWP_NOSIZE is specified, the cx parameter is ignored.
    '*      cy                          Specifies the new height of the window. If SWP_NOSIZE is specified, the cy parameter is ignored.
    '*      wFlags                      Specifies the window sizing and positioning flags.
    '* Returns - Nonzero indicates success. Zero indicates failure
    '********************************************************************************************
    Friend Declare Function SetWindowPosAPI Lib "user32" Alias _
        "SetWindowPos" (ByVal hwnd As Integer, _
        ByVal hWndInsertAfter As Integer, _
        ByVal x As Integer, _
        ByVal y As Integer, _
        ByVal cx As Integer, _
        ByVal cy As Integer, _
        ByVal wFlags As Integer) As Integer

    '********************************************************************************************
    '* Declare:   SetParent
    '* Description         This function changes the parent window of the specified
    '*                     child window.
    '*      Parameter                   Description
    '*      hWndChild                   Handle to the child window.
    '*      hWndNewParent               Handle to the new parent window.
    '*
    '* Returns - If the function succeeds, the return value is the handle to the previous parent
    '            window. If the function fails, the return value is NULL.
    '********************************************************************************************
    Private Declare Function SetParentAPI Lib "user32" Alias _
       "SetParent" (ByVal hWndChild As Integer, _
       ByVal hWndNewParent As Integer) As Integer

    '********************************************************************************************
    '* Declare:   GetParent
    '* Description         This function retrieves the handle to the specified window's parent window.
    '*      Parameter                   Description
    '*      hWnd                        Handle to the child window.
    '* Returns - If the function succeeds, the return value is the handle to the parent window.
    '*           If the specified window is a top-level window with the WS_POPUP style or
    '*           is not a child window, the return value is zero.
    '********************************************************************************************
    Private Declare Function GetParentAPI Lib "user32" Alias _
                                    "GetParent" _
                                    (ByVal hWnd As Integer) _
                                    As Integer

    '********************************************************************************************
    '* Declare:   SetWindowLongAPI
    '* Description         This function changes an attribute of the specified window.
    '*      Parameter                   Description
    '*      hWnd                        Handle of the window.
    '*      nIndex                      Specifies the zero-based offset to the value to be set,
    '*                                  or one of GWL_EXSTYLE, GWL_STYLE, GWL_WNDPROC.
    '*      wNewWord                    The replacement value.
    '*
    '* Returns - If the function succeeds, the return value is the previous value of the
    '*           specified 32-bit integer. If the function fails, the return value is zero.
    '********************************************************************************************
    Friend Declare Function SetWindowLongAPI Lib "user32" Alias _
                        "SetWindowLongA" _
                        (ByVal hWnd As Integer, _
                        ByVal nIndex As Integer, _
                        ByVal wNewWord As Integer) As Integer

    '********************************************************************************************
    '* Declare:    GetWindowLongAPI
    '* Description         This function retrieves information about the specified window.
    '*      Parameter                   Description
    '*      hWnd                        Handle of the window.
    '*      nIndex                      Specifies the zero-based offset to the value to be retrieved,
    '*                                  or one of GWL_EXSTYLE, GWL_STYLE, GWL_WNDPROC.
    '*
    '* Returns - If the function succeeds, the return value is the requested 32-bit value. If
    '*           the function fails, the return value is zero.
    '********************************************************************************************
    Private Declare Function GetWindowLongAPI Lib "user32" Alias _
                    "GetWindowLongA" (ByVal hWnd As Integer, _
                    ByVal nIndex As Integer) As Integer

    '********************************************************************************************
    '* Declare:    EnableWindow
    '* Description         This function enables or disables mouse and keyboard input
    '*                     to the specified window or control.
    '* Parameters                  Description
    '* hWnd                        Identifies the window to be enabled or disabled.
    '* fEnable                     Nonzero to enable the window, zero to disable it.
    '* Returns - If the function succeeds, the return value is nonzero.
    '********************************************************************************************
    Private Declare Function EnableWindowAPI Lib "user32" Alias _
                    "EnableWindow" (ByVal hwnd As Integer, _
                    ByVal fEnable As Integer) As Integer

    '********************************************************************************************
    '* Declare:    IsWindowVisible
    '* Description         This function determine whether the specified window is visible.
    '* Parameters          Description
    '* hWnd                Identifies the window to be tested.
    '* Returns - If the specified window, its parent window, its parent's parent window, and so
    '*           on, have the WS_VISIBLE style, the return value is nonzero. Otherwise, the
    '*           return value is zero.
    '********************************************************************************************
    Private Declare Function IsWindowVisibleAPI Lib "user32" Alias _
                    "IsWindowVisible" (ByVal hwnd As Integer) As Integer

    '********************************************************************************************
    '* Declare:   GetDesktopWindow
    '* Description
    '* This function retrieves a handle to the desktop window. The desktop window covers the
    '* entire screen.
    '* Returns  - the return value is a handle to the desktop window.
    '********************************************************************************************
    Private Declare Function GetDesktopWindowAPI Lib "user32" Alias _
                    "GetDesktopWindow" () As Integer

#End Region
#Disable Warning BC42301 ' XML comment block is not well-formed XML
    '--- END - Win32 API Declares-----------------------------------------------------------

    '--- API constants ----------------------------------------------------------------------

    Private Const INVALID_FILE_CHARS As String = "\/:*?""<>|"

    '--- Constants for SetWindowPos
    Private Const SWP_NOSIZE As Integer = &H1S
    ''' <summary>
    ''' The SWP_ flags are single distinct bits and are combined with + in this module. That equals
    ''' Or only as long as no flag appears twice in the same sum.
    ''' </summary>
    Private Const SWP_NOMOVE As Integer = &H2S
    Private Const SWP_NOZORDER As Integer = &H4S
    Private Const SWP_NOACTIVATE As Integer = &H10S
    Private Const SWP_FRAMECHANGED As Integer = &H20S
    Private Const SWP_NOOWNERZORDER As Integer = &H200S
    ''' <summary>
    ''' These negative indexes select the style words for GetWindowLongA and SetWindowLongA.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)
    Private Const GWL_EXSTYLE As Integer = (-20)

    ''' <summary>
    ''' WS_EX_ values apply only to GWL_EXSTYLE. In the GWL_STYLE word the same bits mean something
    ''' else: &amp;H40000 there is WS_THICKFRAME.
    ''' </summary>
    Private Const WS_EX_MDICHILD As Integer = &H40
    Private Const WS_EX_APPWINDOW As Integer = &H40000

    '--- Constants for extended and normal window styles
    Private Const WS_MINIMIZEBOX As Integer = &H20000
    Private Const WS_MAXIMIZEBOX As Integer = &H10000
    Private Const WS_OVERLAPPED As Integer = &H0
    ''' <summary>
    ''' &amp;H80000000 is the sign bit of a 32-bit Integer, so WS_POPUP is negative (-2147483648).
    ''' It still combines correctly with Or and And Not.
    ''' </summary>
    Private Const WS_POPUP As Integer = &H80000000
    Private Const WS_CHILD As Integer = &H40000000
    Private Const WS_MINIMIZE As Integer = &H20000000
    Private Const WS_VISIBLE As Integer = &H10000000
    Private Const WS_DISABLED As Integer = &H8000000
    Private Const WS_CLIPSIBLINGS As Integer = &H4000000
    Private Const WS_CLIPCHILDREN As Integer = &H2000000
    Private Const WS_MAXIMIZE As Integer = &H1000000
    Private Const WS_CAPTION As Integer = &HC00000       '--- WS_BORDER or WS_DLGFRAME
    Private Const WS_BORDER As Integer = &H800000
    Private Const WS_DLGFRAME As Integer = &H400000
    Private Const WS_VSCROLL As Integer = &H200000
    Private Const WS_HSCROLL As Integer = &H100000
    Private Const WS_SYSMENU As Integer = &H80000
    Private Const WS_THICKFRAME As Integer = &H40000
    ''' <summary>
    ''' WS_GROUP and WS_TABSTOP share their bits with WS_MINIMIZEBOX and WS_MAXIMIZEBOX. Which
    ''' meaning applies depends on whether the window is a dialog control or a top-level window with
    ''' a caption.
    ''' </summary>
    Private Const WS_GROUP As Integer = &H20000
    Private Const WS_TABSTOP As Integer = &H10000

    '--- Constants for ShowWindowAPI
    Private Const SW_HIDE As Integer = 0
    Private Const SW_NORMAL As Integer = 1

#Region " Structures"

    '--- Structures Used by Win32 API routines
    Private Structure TypeRect
        ''' <summary>
        ''' The field order must stay Left, Top, Right, Bottom. The structure is read from the Win32
        ''' RECT layout through PtrToStructure, and reordering the fields would swap coordinates.
        ''' </summary>
        Dim Left As Integer
        Dim Top As Integer
        Dim Right As Integer
        Dim Bottom As Integer

        ''' <summary>
        ''' Right and Bottom are exclusive edges, so Left 100 and Right 400 give a width of 300.
        ''' </summary>
        Public Function Width() As Integer
            Width = Right - Left
        End Function

        Public Function Height() As Integer
            Height = Bottom - Top
        End Function
    End Structure

    ''' <summary>
    ''' Pairs a display caption with an arbitrary data object; list controls show the ToString
    ''' result.
    ''' </summary>
    <Guid("2FD44AF6-0A93-417A-90A4-076D21E24717")> Public Structure ListItem
        Dim oData As Object
        Dim sCaption As String

        Public Sub New(ByVal oData As Object, ByVal sCaption As String)
            Me.oData = oData
            Me.sCaption = sCaption
        End Sub

        Public Overloads Overrides Function ToString() As String
            Dim sFullPath As String

            sFullPath = String.Empty
            Try
                ' A default-constructed item has sCaption = Nothing, and that is what is returned.
                Return sCaption
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try
        End Function
    End Structure

#End Region

#Region " Properties"

    Private msAppPath As String

    '********************************************************************************************
    '* Property:    AppPath
    '* Description: Returns AppPath of application
    '********************************************************************************************
    Public Property AppPath() As String
        Get
            Dim sFullPath As String
            Dim sBinPath As String
            Dim oAssy As Assembly

            sFullPath = String.Empty

            Try
                ' A non-empty cached value, including one assigned through the setter, is returned
                ' without looking at the assembly again.
                If msAppPath IsNot Nothing AndAlso msAppPath.Length > 0 Then
                    AppPath = msAppPath
                    Exit Property
                End If

                ' Get the assembly path for the executing assembly.  
                ' This will either be the file that contains the entry point of the process, or the 
                ' assembly that loaded the item through reflection / COM Interop
                If Assembly.GetEntryAssembly() IsNot Nothing Then
                    oAssy = Assembly.GetEntryAssembly
                    sBinPath = oAssy.Location
                Else
                    oAssy = Assembly.GetExecutingAssembly
                    sBinPath = oAssy.Location
                End If

                ' GetDirectoryName drops the file name: "C:\App\dlls\Lib.dll" gives "C:\App\dlls",
                ' which the check below trims to "C:\App". The folder test ignores case and
                ' removes only one level.
                sBinPath = System.IO.Path.GetDirectoryName(sBinPath)

                ' Ensure the app path was not detected as a plugin folder or our dlls folder.
                If System.IO.Path.GetFileName(sBinPath).ToLower() = "plugins" Or
                   System.IO.Path.GetFileName(sBinPath).ToLower() = "dlls" Then

                    ' Get real path.
                    sBinPath = System.IO.Path.GetDirectoryName(sBinPath)
                End If

                ' The first read of AppPath overwrites UserAppPath with the computed path.
                msAppPath = sBinPath

                ' Update UserAppPath.
                UserAppPath = msAppPath

                AppPath = sBinPath
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try

        End Get

        Set(ByVal Value As String)
            ' Assigning Nothing or an empty string clears the cache, so the next read recomputes
            ' the path. The setter also copies the value into UserAppPath.
            msAppPath = Value

            ' Update UserAppPath.
            UserAppPath = Value
        End Set
    End Property

    '********************************************************************************************
    '* Function:    AppName
    '* Description: Function to return Application.Executable Name.
    '********************************************************************************************
    Public Function AppName() As String
        Dim sINTERNAL_FILE_NAME As String
        Dim sFullPath As String

        Const INTERNAL_FILE_NAME As String = "VCheck"

        sFullPath = String.Empty
        Try
            ' ExecutablePath is the process executable, not this assembly. An executable named
            ' VB6, in any case, is replaced by the fixed name below.
            sINTERNAL_FILE_NAME = System.IO.Path.GetFileNameWithoutExtension(System.Windows.Forms.Application.ExecutablePath)

            ' When executing inside of the IDE, the EXE entry point is VB6.exe.
            ' So, we will simply hardcode the name of the EXE in this case.
            If String.Compare(sINTERNAL_FILE_NAME, "VB6", True) = 0 Then sINTERNAL_FILE_NAME = INTERNAL_FILE_NAME

            AppName = sINTERNAL_FILE_NAME
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Property:    AppTitle
    '* Description: Returns the name of the entry (or executing) assembly.
    '********************************************************************************************
    Public ReadOnly Property AppTitle() As String
        Get
            Dim sFullPath As String
            Dim sName As String
            Dim oAssy As Assembly

            sFullPath = String.Empty
            Try

                ' Get the assembly name for the executing assembly.  
                ' This will either be the file that contains the entry point of the process, or the 
                ' assembly that loaded the item through reflection / COM Interop
                If Assembly.GetEntryAssembly() IsNot Nothing Then
                    oAssy = Assembly.GetEntryAssembly
                    sName = oAssy.GetName().Name
                Else
                    oAssy = Assembly.GetExecutingAssembly
                    sName = oAssy.GetName().Name
                End If

                AppTitle = sName
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try

        End Get

    End Property

    '********************************************************************************************
    '* Property:    AppMajor
    '* Description: Returns major version of application
    '********************************************************************************************
    Public ReadOnly Property AppMajor() As Integer
        Get
            Dim sFullPath As String
            Dim oAssy As Assembly
            Dim fvi As FileVersionInfo

            sFullPath = String.Empty
            Try

                ' Get the assembly version for the executing assembly.  
                ' This will either be the file that contains the entry point of the process, or the 
                ' assembly that loaded the item through reflection / COM Interop
                ' Since the product and assy versions are identical, we'll use FileVersionInfo here
                ' to allow us to access all of the version info.
                If Assembly.GetEntryAssembly() IsNot Nothing Then
                    oAssy = Assembly.GetEntryAssembly
                    fvi = FileVersionInfo.GetVersionInfo(oAssy.Location)
                Else
                    oAssy = Assembly.GetExecutingAssembly
                    fvi = FileVersionInfo.GetVersionInfo(oAssy.Location)
                End If

                AppMajor = fvi.ProductMajorPart
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try

        End Get
    End Property

    '********************************************************************************************
    '* Property:    AppMinor
    '* Description: Returns minor version of application
    '********************************************************************************************
    Public ReadOnly Property AppMinor() As Integer
        Get
            Dim sFullPath As String
            Dim oAssy As Assembly
            Dim fvi As FileVersionInfo

            sFullPath = String.Empty
            Try

                ' Get the assembly version for the executing assembly.  
                ' This will either be the file that contains the entry point of the process, or the 
                ' assembly that loaded the item through reflection / COM Interop
                ' Since the product and assy versions are identical, we'll use FileVersionInfo here
                ' to allow us to access all of the version info.
                If Assembly.GetEntryAssembly() IsNot Nothing Then
                    oAssy = Assembly.GetEntryAssembly
                    fvi = FileVersionInfo.GetVersionInfo(oAssy.Location)
                Else
                    oAssy = Assembly.GetExecutingAssembly
                    fvi = FileVersionInfo.GetVersionInfo(oAssy.Location)
                End If

                AppMinor = fvi.ProductMinorPart
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try

        End Get

    End Property

    '********************************************************************************************
    '* Property:    AppRevision
    '* Description: Returns revision of application
    '********************************************************************************************
    Public ReadOnly Property AppRevision() As Integer
        Get
            Dim sFullPath As String
            Dim oAssy As Assembly
            Dim fvi As FileVersionInfo

            sFullPath = String.Empty
            Try

                ' Get the assembly version for the executing assembly.  
                ' This will either be the file that contains the entry point of the process, or the 
                ' assembly that loaded the item through reflection / COM Interop
                ' Since the product and assy versions are identical, we'll use FileVersionInfo here
                ' to allow us to access all of the version info.
                If Assembly.GetEntryAssembly() IsNot Nothing Then
                    oAssy = Assembly.GetEntryAssembly
                    fvi = FileVersionInfo.GetVersionInfo(oAssy.Location)
                Else
                    oAssy = Assembly.GetExecutingAssembly
                    fvi = FileVersionInfo.GetVersionInfo(oAssy.Location)
                End If

                AppRevision = fvi.ProductBuildPart
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' This is Nothing until AppPath is read or set, or until UserAppPath is set directly. The
    ''' AppPath getter and setter both overwrite it.
    ''' </summary>
    Private msUserAppPath As String

    '********************************************************************************************
    '* Property:    UserAppPath
    '* Description: Returns UserAppPath of application.
    '********************************************************************************************
    Public Property UserAppPath() As String

        Get
            Dim sFullPath As String

            sFullPath = String.Empty
            Try
                Return msUserAppPath
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

                LogError(ex, Err.Number, Err.Description,
                         ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                            vbNewLine + sFullPath, False)
            End Try

        End Get

        Set(ByVal Value As String)
            msUserAppPath = Value

        End Set

    End Property

#End Region

#Region " Public Methods"

    '********************************************************************************************
    '* Function:   GetEXEName
    '* Description: Returns the name of the EXE without the file extension.
    '* Parameters: None.
    '* Returns:     Name of EXE without file extension
    '********************************************************************************************
    Public Function GetEXEName() As String
        Dim sEXEName As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            sEXEName = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)

            ' CompareMethod.Text ignores case, so any casing of VB6 gets the fixed name.
            If StrComp(sEXEName, "VB6", CompareMethod.Text) = 0 Then
                sEXEName = "VelmeVik50"
            End If

            GetEXEName = sEXEName
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   GetEXEVersion
    '* Description: Returns file version of EXE.
    '* Parameters: None
    '* Returns: version of EXE as string.
    '********************************************************************************************
    Public Function GetEXEVersion() As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oAsm As System.Reflection.Assembly
            Dim strFile As String
            Dim strVersion As String

            ' The StrComp below has no compare argument, so it follows Option Compare. Under the
            ' default binary comparison only the exact casing "VB6" takes the first branch, unlike
            ' in GetEXEName and AppName.
            strFile = System.IO.Path.GetFileNameWithoutExtension(Application.ExecutablePath)

            ' When executing inside of the IDE, the EXE entry point is VB6.exe.
            If StrComp(strFile, "VB6") = 0 Then
                oAsm = System.Reflection.Assembly.GetExecutingAssembly
                strVersion = oAsm.GetName.Version.ToString
            Else  ' If we are running outside the IDE context.
                strVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath).ProductVersion.ToString
            End If

            GetEXEVersion = strVersion
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   GetProductName
    '* Description: Returns the product name of the Assembly.
    '* Parameters: None
    '* Returns: Product Name of Assembly as a string.
    '********************************************************************************************
    Public Function GetProductName() As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oAsm As System.Reflection.Assembly
            Dim strProductName As String
            Dim oAttribute As Reflection.AssemblyProductAttribute

            ' Reads the assembly that contains this module, not necessarily the entry executable.
            ' The attribute must be present: without it oAttribute is Nothing, and reading Product
            ' throws.
            oAsm = System.Reflection.Assembly.GetExecutingAssembly

            oAttribute = System.Attribute.GetCustomAttribute(oAsm, GetType(System.Reflection.AssemblyProductAttribute))
            strProductName = oAttribute.Product

            GetProductName = strProductName
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   GetAssemblyVersion
    '* Description: Returns the version of this current assembly.
    '* Parameters: None
    '* Returns: Current Assembly version.
    '********************************************************************************************
    Public Function GetAssemblyVersion() As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oAsm As System.Reflection.Assembly
            Dim strVersion As String

            ' Same source as the VB6 branch of GetEXEVersion: the AssemblyVersion of this
            ' assembly, not a file or product version.
            oAsm = System.Reflection.Assembly.GetExecutingAssembly
            strVersion = oAsm.GetName.Version.ToString

            GetAssemblyVersion = strVersion
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   GetAssemblyVersion
    '* Description: Returns the version of a given assembly filename.
    '* Parameters: Assembly (including path), to be checked for the version number.
    '* Returns: File version
    '********************************************************************************************
    Public Function GetAssemblyVersion(ByVal sAssembly As String) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oAsm As System.Reflection.Assembly
            Dim strVersion As String

            Try
                ' ReflectionOnlyLoadFrom reads metadata without running code. The loaded assembly
                ' stays in the AppDomain's reflection-only context for the life of the process;
                ' clearing oAsm does not unload it.
                oAsm = System.Reflection.Assembly.ReflectionOnlyLoadFrom(sAssembly)
                strVersion = oAsm.GetName.Version.ToString
                oAsm = Nothing
                GetAssemblyVersion = strVersion
            Catch ioError As System.IO.IOException
                ' Every load failure returns an empty string. A missing file and a non-.NET file
                ' therefore look the same to the caller, and neither reaches the logging catch.
                GetAssemblyVersion = ""
            Catch formatError As System.BadImageFormatException
                GetAssemblyVersion = ""
            Catch exc As Exception
                GetAssemblyVersion = ""
            End Try
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   IsValidTypeLibNET
    '* Description: Checks whether the file can be loaded as a .NET assembly.
    '* Parameters: File to check.
    '* Returns: True if valid assembly, false otherwise.
    '********************************************************************************************
    <DebuggerStepThrough()> _
    Public Function IsValidTypeLibNET(ByVal sTypeLibFile As String) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oAsm As System.Reflection.Assembly

            Try
                ' Success only means the file has loadable .NET metadata; a native DLL fails with
                ' BadImageFormatException and returns False. DebuggerStepThrough makes the
                ' debugger step over this method.
                oAsm = System.Reflection.Assembly.ReflectionOnlyLoadFrom(sTypeLibFile)
                oAsm = Nothing
                Return True
            Catch ioError As System.IO.IOException
                Return False
            Catch formatError As System.BadImageFormatException
                Return False
            Catch exc As Exception
                Return False
            End Try
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   IsAssemblyInGAC
    '* Description: Returns true if the sAssembly exists in the GAC, false otherwise.
    '* Parameters: Name of .NET Assembly to search for.
    '* Returns: True if sAssembly exists in the GAC, false otherwise.
    '********************************************************************************************
    Public Function IsAssemblyInGAC(ByVal sAssembly As String, ByRef sVersion As String) As Boolean
        ' The result is False both when the assembly is absent and when the cache cannot be
        ' enumerated. Only a True result sets sVersion; otherwise the caller's value is left
        ' unchanged.
        Dim Result As Integer, Flags As AssemblyCache.CacheFlags
        Dim Enum1 As AssemblyCache.IAssemblyEnum = Nothing
        Dim AsmName As AssemblyCache.IAssemblyName = Nothing
        Dim AsmFullName As New StringBuilder(256)
        Dim sFullPath As String
        sFullPath = String.Empty
        Dim Len As UInteger
        Dim Major As UInteger, Minor As UInteger

        Try
            ' Enumerate all of the assemblies in the GAC.
            Flags = AssemblyCache.CacheFlags.ASM_CACHE_GAC
            Result = AssemblyCache.Controllers.GetEnumerator(Enum1, IntPtr.Zero, IntPtr.Zero, Flags, IntPtr.Zero)
            If Result <> 0 Then Return False

            Dim Separators() As String = {" "}
            While Enum1.GetNextAssembly(IntPtr.Zero, AsmName, 0) = 0

                Len = CUInt(AsmFullName.Capacity)
                ' The match below is a case-sensitive substring test on the whole display name.
                ' "System.Data" therefore also matches "System.Data.Linq", as well as text in the
                ' version, culture or key part. The first enumerated match wins, and its version
                ' is returned.
                AsmName.GetName(Len, AsmFullName)

                ' Look for sAssembly in the display name of the assembly.
                If AsmFullName.ToString().IndexOf(sAssembly) >= 0 Then
                    ' Found it!!!  Get the Version of this assembly from the AssemblyCache.

                    AsmName.GetVersion(Major, Minor)
                    Dim MajorHi As UShort = CType(Major >> 16, UShort)
                    Dim MajorLo As UShort = CType(Major And &HFFFFUL, UShort)
                    Dim MinorHi As UShort = CType(Minor >> 16, UShort)
                    Dim MinorLo As UShort = CType(Minor And &HFFFFUL, UShort)

                    ' Return the version of this package, just in case the calling code
                    ' desires to know the actual result of the test
                    sVersion = String.Format("{0}.{1}.{2}.{3}", MajorHi, MajorLo, MinorHi, MinorLo)

                    ' Each name object is released as soon as it has been checked, on both the
                    ' match and the no-match path. This keeps the enumeration from holding one COM
                    ' object per cached assembly until finalization.
                    Marshal.ReleaseComObject(AsmName)
                    AsmName = Nothing
                    Return True
                End If
                Marshal.ReleaseComObject(AsmName)
                AsmName = Nothing
            End While

            ' If we got this far, we did not find this Component, we return False
            Return False

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   FileExists
    '* Description: Returns True/False indicating whether the passed path/file exists.
    '* Parameters:
    '*      sPath           Path/File to check
    '* Returns:     True/False depending on whether path/file exists
    '********************************************************************************************
    Public Function FileExists(ByVal sPath As String) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oFI As FileInfo

            ' FileInfo.Exists is False for a directory and for a path that cannot be accessed. A
            ' Nothing, empty or malformed path throws in the constructor instead and, if caught,
            ' returns False.
            oFI = New FileInfo(sPath)
            Return oFI.Exists
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   DirectoryExists
    '* Description: Returns True/False indicating whether the directory exists.
    '* Parameters:
    '*      sDirectory           Directory to check
    '* Returns:     True/False depending on whether path/file exists
    '********************************************************************************************
    Public Function DirectoryExists(ByVal sDirectory As String) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oDI As DirectoryInfo

            ' DirectoryInfo.Exists is False for a file path; construction follows the same rules
            ' as in FileExists.
            oDI = New DirectoryInfo(sDirectory)
            Return oDI.Exists
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    Timing
    '* Description: Logs a timing message with the elapsed time since lPrevTicks.
    '********************************************************************************************
    Public Sub Timing(ByVal lPrevTicks As Long, ByVal sMessage As String)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim lDeltaTicks As Long
            Dim sMsg As String

            ' lPrevTicks must come from Now.Ticks, which is local time in 100-nanosecond units.
            ' UTC or Stopwatch ticks give a wrong interval, and a daylight-saving change in
            ' between shifts it by an hour. 12,345,678 ticks print as "1.235 sec." with the
            ' current culture's decimal separator. sMessage is joined without a space.
            lDeltaTicks = (Now.Ticks - lPrevTicks)
            sMsg = sMessage + Format(lDeltaTicks / 10000000, "0.000") + " sec."
            Log(sMsg)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:    TraceTiming
    '* Description: Builds a timing message with the elapsed time since lPrevTicks.
    '********************************************************************************************
    Public Sub TraceTiming(ByVal lPrevTicks As Long, ByVal sMessage As String)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim lDeltaTicks As Long
            Dim sMsg As String

            lDeltaTicks = (Now.Ticks - lPrevTicks)
            sMsg = sMessage + Format(lDeltaTicks / 10000000, "0.000") + " sec."
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:    GetCaptionHeight
    '* Description: Returns the approximate height of the window's caption.
    '********************************************************************************************
    Public Function GetCaptionHeight(ByVal nBorderStyle As System.Windows.Forms.FormBorderStyle) As Integer
        ' The result is the distance in pixels from the window's top edge to its client area under
        ' the current system metrics: the caption height plus one border and one frame thickness
        ' for the style. Unknown styles use the Sizable formula, and tool windows use the smaller
        ' tool-window caption.
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nCaptionHeight As Integer

            '--- Decide upon the caption height based on the border style of the window object.
            Select Case nBorderStyle
                Case FormBorderStyle.None
                    nCaptionHeight = 0

                Case FormBorderStyle.FixedSingle
                    nCaptionHeight = SystemInformation.CaptionHeight + _
                                     SystemInformation.FixedFrameBorderSize.Height + _
                                     SystemInformation.BorderSize.Height

                Case FormBorderStyle.FixedDialog
                    nCaptionHeight = SystemInformation.CaptionHeight + _
                                     SystemInformation.BorderSize.Height + _
                                     SystemInformation.FixedFrameBorderSize.Height

                Case FormBorderStyle.Fixed3D
                    nCaptionHeight = SystemInformation.CaptionHeight + _
                                     SystemInformation.Border3DSize.Height + _
                                     SystemInformation.FixedFrameBorderSize.Height

                Case FormBorderStyle.Sizable
                    nCaptionHeight = SystemInformation.CaptionHeight + _
                                     SystemInformation.BorderSize.Height + _
                                     SystemInformation.FrameBorderSize.Height

                Case FormBorderStyle.FixedToolWindow
                    nCaptionHeight = SystemInformation.ToolWindowCaptionHeight + _
                                     SystemInformation.BorderSize.Height + _
                                     SystemInformation.FixedFrameBorderSize.Height

                Case FormBorderStyle.SizableToolWindow
                    nCaptionHeight = SystemInformation.ToolWindowCaptionHeight + _
                                     SystemInformation.BorderSize.Height + _
                                     SystemInformation.FrameBorderSize.Height

                Case Else
                    nCaptionHeight = SystemInformation.CaptionHeight + _
                                     SystemInformation.BorderSize.Height + _
                                     SystemInformation.FrameBorderSize.Height

            End Select

            GetCaptionHeight = nCaptionHeight
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   FileNameFixup
    '* Description: Returns a string that will pass thru the Win32 File System
    '*              without any invalid filename characters. The valid characters
    '*              are anything but: \ / : * ? " < > |        
    '*  Parameters: sStr    - a string to be converted to a valid filename
    '*  Return:     sString - a valid filename
    '********************************************************************************************
    Public Function FileNameFixup(ByVal sStr As String) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' Forbidden characters are removed, not replaced, so different inputs can collapse to
            ' the same result: "a:b" and "ab" both become "ab". Only these nine characters are
            ' touched. MakeValidUniqueFileName keeps distinct inputs distinct.
            sStr = Replace(sStr, "\", "")
            sStr = Replace(sStr, "/", "")
            sStr = Replace(sStr, ":", "")
            sStr = Replace(sStr, "?", "")
            sStr = Replace(sStr, "*", "")
            sStr = Replace(sStr, """", "")
            sStr = Replace(sStr, "<", "")
            sStr = Replace(sStr, ">", "")
            sStr = Replace(sStr, "|", "")

            '--- Limit the name to 255 characters.
            If sStr IsNot Nothing AndAlso sStr.Length > 255 Then
                ' Truncation keeps the first 255 characters, so an extension at the end of a
                ' longer name is cut off.
                sStr = sStr.Substring(0, 255)
            End If
            FileNameFixup = sStr
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function  : ValidFileName
    '* Description : Examines a string and determines if the string is a valid Windows
    '   filename or not a valid windows filename.
    '   The valid characters are anything but: \ / : * ? " < > |
    '* Parameters:
    '*      sFile    - the filename to check
    '*      sPath    - Current Path
    '*      sErrorMessage - Error based on argument sFile and context
    '* Returns:
    '*        True / False - Indicate the valid filename
    '*        sErrorMessage - A notification if filename is not valid
    '********************************************************************************************
    Public Function ValidFileName(ByVal sFile As String, ByVal sPath As String,
                                  ByRef sErrorMessage As String) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim bIsValidName As Boolean

            ' Any name that FileNameFixup would change fails here. FileNameFixup also truncates
            ' past 255 characters, so an over-long sFile gets the invalid-characters message
            ' rather than the length one. The length test below looks at sPath, not sFile.
            If sFile <> FileNameFixup(sFile) Then
                sErrorMessage = TL("'%1' is an invalid filename! \nFilenames cannot contain the following characters: \/:?*""<>|", sFile)
            Else
                ' Checking length of the path
                If Len(sPath) > 255 Then
                    ' Paths of up to 255 characters pass; 256 or more fail. Len of Nothing is 0,
                    ' so a Nothing sPath passes.
                    sErrorMessage = TL("The filename is too long.")
                Else
                    sErrorMessage = ""
                    bIsValidName = True
                End If
            End If
            ' bIsValidName starts False and is set only on the success path. sErrorMessage is
            ' assigned on every path, so a message from an earlier call never survives.
            Return bIsValidName
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   MakeValidUniqueFileName
    '* Description: Returns a string that will pass thru the Win32 File System
    '*              without any invalid filename characters. The valid characters
    '*              are anything but: \ / : * ? " < > |
    '*              Plus - ensure the filename is unique by mangling special characters.
    '********************************************************************************************
    Public Function MakeValidUniqueFileName(ByVal sString As String) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nIndex As Integer
            Dim sTemp As String = ""

            ' Each forbidden character becomes "_" plus its decimal code, and each literal "_" is
            ' doubled, so escaped and literal underscores never look alike: "a:b_c" becomes
            ' "a_58b__c". There is no length cap; a single "|" grows to four characters ("_124").
            ' A Nothing argument throws at Length and, if caught, the result is Nothing.
            For nIndex = 0 To sString.Length - 1
                If INVALID_FILE_CHARS.IndexOf(sString(nIndex)) >= 0 Then
                    sTemp &= "_" & AscW(sString(nIndex)).ToString()
                ElseIf sString(nIndex) = "_"c Then
                    sTemp &= "__"
                Else
                    sTemp &= sString(nIndex)
                End If
            Next
            ' Reserved device names are checked after escaping, against the whole escaped string.
            Return CheckReservedFileName(sTemp)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    ''' <summary>
    ''' An entry ending in "?" stands for its stem followed by a single digit from 1 to 9; other
    ''' entries match as written.
    ''' </summary>
    Private masInvalidFileName() As String = New String() {"CON", "PRN", "AUX", "NUL", "LPT?", "COM?"}

    ''  checks if the string passed is a reserved file system name.
    ''  also prepends an '_' if the string matches any forbidden values
    Public Function CheckReservedFileName(ByVal sFileName As String) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nStrPos As Integer
            Dim nNum As Integer
            Dim sWord As String
            For nStrPos = 0 To masInvalidFileName.Length - 1
                ' Every entry must have at least one character, because the last one is read to
                ' detect the wildcard form.
                If masInvalidFileName(nStrPos)(masInvalidFileName(nStrPos).Length - 1) = "?" Then
                    ' check Wildcard case
                    For nNum = 1 To 9
                        sWord = masInvalidFileName(nStrPos).Substring(0, masInvalidFileName(nStrPos).Length - 1) + nNum.ToString
                        ' The comparison covers the whole name and ignores case, so "com3" becomes
                        ' "_com3", while "COM3.txt", "COM10" and "COM0" come back unchanged.
                        If String.Compare(sFileName, sWord, True) = 0 Then
                            CheckReservedFileName = "_" + sFileName
                            Exit Function
                        End If
                    Next

                Else
                    If String.Compare(sFileName, masInvalidFileName(nStrPos), True) = 0 Then
                        CheckReservedFileName = "_" + sFileName
                        Exit Function
                    End If

                End If
            Next
            CheckReservedFileName = sFileName
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    ConvertStringToDouble
    '* Description: Converts a string to a double, while sidestepping any
    '                   International character issues.
    '********************************************************************************************
    Public Function ConvertStringToDouble(ByVal sValue As String) As Double
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim ciXLanguage As CultureInfo

            ' Passing useUserOverride False ignores the user's regional settings, so "1234.5"
            ' always parses as 1234.5. The comma is the group separator and is accepted among the
            ' digits: "1,5" gives 15, not 1.5. Nothing gives 0; text that does not parse throws
            ' and, if caught, also yields 0.
            ciXLanguage = New CultureInfo("en-US", False)

            ConvertStringToDouble = Convert.ToDouble(sValue, ciXLanguage.NumberFormat)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    FontDescription
    '* Description: Returns a string representing the passed object.
    '********************************************************************************************
    Public Function FontDescription(ByVal oFont As System.Drawing.Font) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim sDesc As String

            ' Math.Round rounds halves to even, so 10.5 becomes 10 and 11.5 becomes 12. Size is in
            ' the font's own Unit, so the "pt" suffix is accurate only for fonts measured in
            ' points. The output looks like "Name, 12pt, Bold, Italic".
            sDesc = oFont.Name & ", " & Math.Round(oFont.Size, 0) & "pt"
            If oFont.Bold Then
                sDesc = sDesc & ", Bold"
            End If
            If oFont.Italic Then
                sDesc = sDesc & ", Italic"
            End If

            FontDescription = sDesc
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    CenterWindow
    '* Description: Centers one window on another window.
    '********************************************************************************************
    Public Sub CenterWindow(ByVal nWndToCenter As IntPtr, ByVal nWndCenterOn As IntPtr,
                            ByVal bChildParent As Boolean)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim lX As Integer, lY As Integer
            Dim lPtr As IntPtr
            Dim tCenterOn As TypeRect, tToCenter As TypeRect

            ' If either handle is zero, the call does nothing. Handles go to the Win32 declares as
            ' 32-bit Integer values, and ToInt32 throws OverflowException for a handle outside
            ' that range.
            If nWndToCenter.ToInt32 = 0 Or nWndCenterOn.ToInt32 = 0 _
             Then
                Exit Sub
            End If

            '--- Allocate space for the TypeRect structures
            lPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(Len(tCenterOn))

            ' The 16-byte buffer (four Integers) is zero-filled from an empty TypeRect before the
            ' first API call. The same buffer is reused for the second rectangle, which is why
            ' StructureToPtr runs again before GetWindowRect is called on the window to center.
            System.Runtime.InteropServices.Marshal.StructureToPtr(tCenterOn,
                                                                  lPtr,
                                                                  False)

            '--- if flag is true then get the clientrect
            If bChildParent Then
                ' With bChildParent the parent's client rectangle is used. Its Left and Top are 0,
                ' so the result is in the parent's client coordinates, which is what SetWindowPos
                ' expects for a child window. Otherwise both rectangles are in screen coordinates.
                GetClientRectAPI(nWndCenterOn.ToInt32, lPtr)
            Else
                '--- Get the coordinates of the window to center on.
                GetWindowRectAPI(nWndCenterOn.ToInt32, lPtr)
            End If

            tCenterOn = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(lPtr,
                            GetType(TypeRect)), TypeRect)

            System.Runtime.InteropServices.Marshal.StructureToPtr(tToCenter, lPtr,
                                                                  True)


            '--- Get the coordinates of the window to center.
            GetWindowRectAPI(nWndToCenter.ToInt32, lPtr)

            tToCenter = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(lPtr,
                            GetType(TypeRect)), TypeRect)
            '--- Deallocate memory previously allocated with AllocCoTaskMem.
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(lPtr)

            '--- Calculate the X and Y coordinates of the centered dialog.
            lX = CInt((tCenterOn.Left + tCenterOn.Right) / 2 - tToCenter.Width / 2)
            ' For a target rectangle 0,0,800,600 and a 200 by 100 window, lX = 400 - 100 = 300 and
            ' lY = 300 - 50 = 250. CInt rounds halves to the nearest even number. In the
            ' SetWindowPos call the -1 size is ignored because of SWP_NOSIZE, and the insert-after
            ' handle is ignored because of SWP_NOZORDER.
            lY = CInt((tCenterOn.Top + tCenterOn.Bottom) / 2 - tToCenter.Height / 2)

            '--- Move the window without changing its size, Z order or activation.
            SetWindowPosAPI(nWndToCenter.ToInt32, nWndCenterOn.ToInt32, lX, lY, -1, -1,
                         SWP_NOSIZE + SWP_NOZORDER + SWP_NOACTIVATE)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Proc:        MoveToLeftOfFL
    '* Parameters:  nFLHandle -hwnd of the FL
    '*              nRightFormHandle -hwnd of the form right to the FL
    '* Description: Moves the form so that the FL lies to its left.
    '********************************************************************************************
    Public Sub MoveToLeftOfFL(ByVal nFLHandle As IntPtr,
                              ByVal nRightFormHandle As IntPtr)
        ' Only horizontal edges are compared. When the FL's right edge lies past the form's left
        ' edge, the form moves to 5 pixels right of the FL and keeps its top, even if the two
        ' windows do not overlap vertically. Otherwise nothing moves.
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' Variable to store the location of Items window
            Dim lX As Integer, lY As Integer
            Dim lPtr As IntPtr
            Dim tCenterOn As TypeRect, tToCenter As TypeRect

            ' repositions the window
            If (nRightFormHandle.ToInt32 = 0 OrElse nFLHandle.ToInt32 = 0) Then Exit Sub

            ' Allocating memory for rectangle to store the items fl coordinates
            lPtr = Marshal.AllocCoTaskMem(Len(tCenterOn))

            ' Getting the items FL coordinates
            GetWindowRectAPI(nFLHandle.ToInt32, lPtr)
            tCenterOn = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(lPtr,
                            GetType(TypeRect)), TypeRect)

            ' TypeRect holds only Integers, so this call has nothing to release. The same buffer
            ' is reused for the second rectangle.
            System.Runtime.InteropServices.Marshal.DestroyStructure(lPtr, GetType(TypeRect))

            GetWindowRectAPI(nRightFormHandle.ToInt32, lPtr)

            tToCenter = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(lPtr,
                            GetType(TypeRect)), TypeRect)

            ' Free the allocated memory
            Marshal.FreeCoTaskMem(lPtr)

            '  If the form overlaps the FL, move it next to the right edge of the FL
            If tCenterOn.Right > tToCenter.Left Then
                ' For an FL whose right edge is at x = 500, the form's left edge goes to 505.
                lX = tCenterOn.Right + 5
                lY = tToCenter.Top

                SetWindowPosAPI(nRightFormHandle.ToInt32, nFLHandle.ToInt32, lX, lY, _
                                -1, -1, SWP_NOSIZE + SWP_NOZORDER + SWP_NOACTIVATE)
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Sub:         EnableWindow
    '* Description: This function enables or disables mouse and keyboard input
    '*              to the specified window or control.
    '********************************************************************************************
    Public Sub EnableWindow(ByVal nWnd As IntPtr, ByVal bEnable As Boolean)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' CInt(True) is -1 in Visual Basic, which the API treats as nonzero and so enables the
            ' window; False becomes 0 and disables it. The API's return value is discarded.
            EnableWindowAPI(nWnd.ToInt32, CInt(bEnable))
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:   GetParent
    '* Description         This function retrieves the handle to the specified window's parent window.
    '*      Parameter                   Description
    '*      hWnd                        Handle to the child window.
    '* Returns - If the function succeeds, the return value is the handle to the parent window.
    '*           If the specified window is a top-level window with the WS_POPUP style or
    '*           is not a child window, the return value is zero.
    '********************************************************************************************
    Public Function GetParent(ByVal nWnd As IntPtr) As IntPtr
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            GetParent = New IntPtr(GetParentAPI(nWnd.ToInt32))
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Proc:        SetParent
    '* Parameters:
    '* Description: This function changes the parent window of the specified
    '*              child window.
    '********************************************************************************************
    Public Sub SetParent(ByVal nWndChild As IntPtr, ByVal nWndParent As IntPtr)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            SetParentAPI(nWndChild.ToInt32, nWndParent.ToInt32)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Proc:        MakeChildWindow
    '* Parameters:
    '* Description: This function changes the window parent to
    '*              specified form and style of window to child window style
    '********************************************************************************************
    Public Sub MakeChildWindow(ByVal oFrm As System.Windows.Forms.Form,
                              ByVal nWndParent As IntPtr)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' reset the parent of the window
            SetParent(oFrm.Handle, nWndParent)

            Dim lRetVal As Integer
            Dim currStyle As Integer
            Dim newStyle As Integer

            currStyle = GetWindowLongAPI(oFrm.Handle.ToInt32, GWL_STYLE)
            ' Only WS_CHILD is added; all other style bits, including WS_POPUP if present, are
            ' kept.
            newStyle = currStyle Or WS_CHILD

            If currStyle = newStyle Then
                Return
            End If

            'now call SetWindowLong to set the new window style
            lRetVal = SetWindowLongAPI(oFrm.Handle.ToInt32, GWL_STYLE, newStyle)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:   ShowTitleBar
    '* Parameters: Form to be affected, and whether or not to show the title bar or hide it.
    '* Description: This function changes the style of the passed window to
    '*              include (or effectively remove) the title bar.
    '********************************************************************************************
    Public Sub ShowTitleBar(ByVal oFrm As System.Windows.Forms.Form,
                            ByVal bShow As Boolean)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim tOrigFormLoc As System.Drawing.Point, tOrigFormSize As Size
            Dim lRetVal As Integer, lBefore As Integer, lAfter As Integer, lFlags As Integer

            tOrigFormLoc = oFrm.Location
            tOrigFormSize = oFrm.Size

            ' The mask covers the caption (border and dialog-frame bits), the system menu and both
            ' caption buttons. Removing it also removes WS_BORDER. For an overlapped window with
            ' style &H00CF0000, hiding leaves &H00040000, the sizing frame.
            lBefore = WS_CAPTION Or WS_SYSMENU Or WS_MINIMIZEBOX Or WS_MAXIMIZEBOX  'Caption, border and caption buttons.
            lAfter = GetWindowLongAPI(oFrm.Handle.ToInt32, GWL_STYLE)

            If bShow Then
                lRetVal = lAfter Or lBefore
            Else
                lRetVal = lAfter And Not lBefore
            End If

            ' An unchanged style returns before SetWindowLong and the frame refresh.
            If lAfter = lRetVal Then

                Exit Sub
            End If

            lRetVal = SetWindowLongAPI(oFrm.Handle.ToInt32, GWL_STYLE, lRetVal)

            ' SWP_FRAMECHANGED makes Windows recompute the non-client area after the style change;
            ' without it the old caption stays drawn until the window is next sized. Because
            ' SWP_NOMOVE and SWP_NOSIZE are set, the saved location and size passed in the call
            ' are ignored.
            lFlags = SWP_FRAMECHANGED + SWP_NOZORDER + _
                         SWP_NOMOVE + SWP_NOSIZE 'Just used for SetWindowPos
            lRetVal = SetWindowPosAPI(oFrm.Handle.ToInt32, 0, tOrigFormLoc.X, tOrigFormLoc.Y, _
                                      tOrigFormSize.Width, tOrigFormSize.Height, lFlags)
            oFrm.Refresh()
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:   IsWindowVisible
    '* Description         This function determine whether the specified window is visible.
    '* Parameters          Description
    '* hWnd                Identifies the window to be tested.
    '* Returns - True if the window and all of its parents have the WS_VISIBLE style.
    '*           It may be True even if the window is totally obscured by other windows.
    '********************************************************************************************
    Public Function IsWindowVisible(ByVal nWnd As IntPtr) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            IsWindowVisible = (IsWindowVisibleAPI(nWnd.ToInt32) <> 0)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Proc:        GetDesktopWindow
    '* Parameters:
    '* Description: This proc retrieves a handle to the desktop window. The desktop window covers the
    '*              entire screen. The desktop window is the area on top of which other windows are
    '*              painted.
    '* Returns - the return value is a handle to the desktop window.
    '********************************************************************************************
    Public Function GetDesktopWindow() As IntPtr
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            GetDesktopWindow = New IntPtr(GetDesktopWindowAPI())
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   FindString
    '* Description: Returns the array index of a string in a string array.
    '* Parameters: - Values, sValue is the string to look for
    '               bIgnoreCase, declares if the case matters or not (for compare)
    '   Returns string index or -1 on failure to locate.
    '********************************************************************************************
    Public Function FindString(ByVal asValues() As String,
                               ByVal sValue As String, ByVal bIgnoreCase As Boolean) As Integer
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim lIdx As Integer

            '--- Linear search for sValue
            For lIdx = 0 To asValues.Length - 1
                ' String.Compare uses the current culture. Two Nothing values compare equal, so a
                ' Nothing sValue matches the first Nothing element, and the first match wins. A
                ' Nothing array throws and, if caught, yields 0, which is also a valid index.
                If String.Compare(asValues(lIdx), sValue, bIgnoreCase) = 0 Then
                    Return lIdx
                End If
            Next

            Return -1
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    CanTextConvertToRealNumber
    '* Description: Returns True/False if the given Text can be converted to a decimal numeric value.
    '* Parameters: - Text to be checked if numeric, the number of characters of sNumber to check.
    '********************************************************************************************
    Public Function CanTextConvertToRealNumber(ByVal sNumber As String, ByVal nLen As Integer) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim lI As Integer
            Dim [cChar] As Char, cDecSep As Char

            'Decimal separator (".")
            cDecSep = "."c
            ' Reading Chars(0) makes an empty string throw before any check; if caught, the result
            ' is False.
            [cChar] = sNumber.Chars(0)

            [cChar].Equals(cDecSep)

            ' Only the first nLen characters are checked. An nLen below 1 returns True, and an
            ' nLen beyond the string throws. Digits and "." are accepted in any number and order,
            ' so "1.2.3" passes while "-1" and "1e5" fail. Char.IsDigit also accepts decimal
            ' digits from other scripts.
            For lI = 0 To nLen - 1
                '--- Each character must be a digit or the decimal separator.
                If Not (Char.IsDigit(sNumber.Chars(lI)) Or sNumber.Chars(lI).Equals(cDecSep)) Then
                    CanTextConvertToRealNumber = False
                    Exit Function
                End If
            Next lI

            CanTextConvertToRealNumber = True
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    CanTextConvertToWholeNumber
    '* Description: Returns True/False if the given text can be converted to a whole (numeric) value.
    '* Parameters: - Text to be checked for numeric, nLen, indicates the length of text
    '*				 being checked for numberic value.
    '********************************************************************************************
    Public Function CanTextConvertToWholeNumber(ByVal sNumber As String, ByVal nLen As Integer) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim lI As Integer

            ' The same length rules apply: nLen 0 returns True even for an empty string. Any sign,
            ' space or separator fails.
            For lI = 0 To nLen - 1
                If Not Char.IsDigit(sNumber.Chars(lI)) Then
                    CanTextConvertToWholeNumber = False
                    Exit Function
                End If
            Next lI

            CanTextConvertToWholeNumber = True
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    InstallPath
    '* Description: Returns install path as given in the registry.
    '********************************************************************************************
    Public Function InstallPath(ByVal sProduct As String) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim oReg As Microsoft.Win32.RegistryKey
            Dim sRegAppPath As String, sPath As String

            ' The App Paths key is read under HKEY_LOCAL_MACHINE. In a 32-bit process on 64-bit
            ' Windows, registry redirection makes this the 32-bit view.
            sRegAppPath = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & sProduct & ".exe"
            oReg = Registry.LocalMachine.OpenSubKey(sRegAppPath, False)

            If oReg Is Nothing Then
                InstallPath = ""
            Else
                sPath = oReg.GetValue("Path", "")
                oReg.Close()
                If sPath.Length > 0 Then
                    ' The folder counts only if it actually holds sProduct.exe. Otherwise, and
                    ' also when the key or its Path value is missing, the result is an empty
                    ' string.
                    If Not File.Exists(sPath & "\" & sProduct & ".exe") Then
                        InstallPath = ""
                    Else
                        InstallPath = sPath
                    End If
                Else
                    InstallPath = ""
                End If
            End If
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    GetWinDir
    '* Description: Returns the %WINDIR% value from the environment.
    '* Results: String - content of %WINDIR%
    '********************************************************************************************
    Public Function GetWinDir() As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim sDir As String

            ' Environ returns an empty string when windir is not set, and the backslash test then
            ' yields "\". "C:\Windows" becomes "C:\Windows\", and a value already ending in "\" is
            ' unchanged.
            sDir = Environ("windir").Trim()
            If Right(sDir, 1) <> "\" Then
                sDir = sDir & "\"
            End If

            GetWinDir = sDir
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    MakeWorkday
    '* Description: Makes a date a working day, ignoring weekends.
    '* Parameters:
    '*      dDate
    '*      bBackward        True to move to an earlier date
    '* Returns:     dDate modified if necessary
    '********************************************************************************************
    Public Function MakeWorkday(ByVal dDate As Date, ByVal bBackward As Boolean) As Date
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nDelta As Integer

            If bBackward Then
                nDelta = -1
            Else
                nDelta = 1
            End If

            ' Only Saturday and Sunday are skipped; holidays are not. Moving forward, Saturday
            ' becomes Monday; moving back, Sunday becomes Friday. The time of day is kept, and
            ' weekdays come back unchanged.
            While dDate.DayOfWeek = DayOfWeek.Saturday _
             Or dDate.DayOfWeek = DayOfWeek.Sunday
                dDate = dDate.AddDays(nDelta)
            End While

            MakeWorkday = dDate
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    GetNumWorkingDays
    '* Description: Returns a count of day ignoring weekends.
    '* Parameters:
    '*      dStartDate
    '*      dEndDate
    '* Returns:     Count of number of days.
    '********************************************************************************************
    Public Function GetNumWorkingDays(ByVal dStartDate As Date, ByVal dEndDate As Date) As Integer
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nDays As Integer
            Dim dDate As Date

            nDays = 0
            dDate = dStartDate
            ' Counts weekdays in the half-open range from dStartDate up to, but not including,
            ' dEndDate, stepping in whole days from the start time. Monday 00:00 to the next
            ' Monday 00:00 gives 5. Monday 10:00 to Friday 09:00 gives 4. An end on or before the
            ' start gives 0.
            While dDate < dEndDate
                If dDate.DayOfWeek <> DayOfWeek.Saturday _
                 And dDate.DayOfWeek <> DayOfWeek.Sunday Then
                    nDays += 1
                End If
                dDate = dDate.AddDays(1)
            End While

            GetNumWorkingDays = nDays
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Proc:        ForceGC
    '* Parameters:
    '* Description: Forces a garbage collection of memory.
    '********************************************************************************************
    Public Sub ForceGC()
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            GC.Collect()
            ' Objects whose finalizers run during this wait are reclaimed only by a later
            ' collection.
            GC.WaitForPendingFinalizers()
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:    ConvertMousePointerToCursor
    '* Description: Converts from the VB6 MousePointer setting to a valid .NET cursor object.
    '********************************************************************************************
    Public Function ConvertMousePointerToCursor(ByVal nPointer As enuMousePointers) As Cursor
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nCursor As Cursor

            Select Case nPointer
                Case enuMousePointers.enuArrow
                    nCursor = Cursors.Arrow
                Case enuMousePointers.enuArrowHourGlass
                    ' The arrow-with-hourglass pointer maps to AppStarting, not WaitCursor.
                    nCursor = Cursors.AppStarting
                Case enuMousePointers.enuArrowQuestion
                    nCursor = Cursors.Help
                Case enuMousePointers.enuCrossHair
                    nCursor = Cursors.Cross
                ' enuCustom has no cursor to load here and falls back to the default cursor, as do
                ' values not listed.
                Case enuMousePointers.enuCustom
                    nCursor = Cursors.Default
                Case enuMousePointers.enuDefault
                    nCursor = Cursors.Default
                Case enuMousePointers.enuHourGlass
                    nCursor = Cursors.WaitCursor
                Case enuMousePointers.enuUpArrow
                    nCursor = Cursors.UpArrow
                Case enuMousePointers.enuIBeam
                    nCursor = Cursors.IBeam
                Case enuMousePointers.enuNoDrop
                    nCursor = Cursors.No
                Case enuMousePointers.enuSizeAll
                    nCursor = Cursors.SizeAll
                Case enuMousePointers.enuSizeNESW
                    nCursor = Cursors.SizeNESW
                Case enuMousePointers.enuSizeNS
                    nCursor = Cursors.SizeNS
                Case enuMousePointers.enuSizeNWSE
                    nCursor = Cursors.SizeNWSE
                Case enuMousePointers.enuSizeWE
                    nCursor = Cursors.SizeWE
                Case Else
                    nCursor = Cursors.Default
            End Select

            ConvertMousePointerToCursor = nCursor
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    GetLastModifiedDate
    '* Description: Returns the latest last modified date/time of the files in the list.
    '********************************************************************************************
    Public Function GetLastModifiedDate(ByVal asFiles() As String) As Date
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim dDate As Date, dDateThis As Date
            Dim nIdx As Integer

            ' 1/1/1970 is the floor: an empty array, only empty entries, or only older files
            ' return this date. File.GetLastWriteTime does not throw for a missing file; it
            ' returns 1/1/1601 local time, which the floor hides. All times are local.
            dDate = #1/1/1970#
            For nIdx = 0 To asFiles.Length - 1
                ' Empty entries are skipped; a Nothing entry throws at Length.
                If asFiles(nIdx).Length <> 0 Then
                    dDateThis = File.GetLastWriteTime(asFiles(nIdx))
                    If dDateThis > dDate Then
                        dDate = dDateThis
                    End If
                End If
            Next

            GetLastModifiedDate = dDate
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   CalculateHash
    '* Description: Calculates a hash value based on the concatenation of all values
    '*              provided to the function.
    '********************************************************************************************
    Public Function CalculateHash(ByVal asValues() As String) As Integer
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' Return Nothing in an Integer function gives 0 for a Nothing or empty array.
            If asValues Is Nothing OrElse asValues.Length = 0 Then
                Return Nothing
            End If

            Dim nIdx As Integer
            Dim sConcat As String

            For nIdx = 0 To asValues.Length - 1
                ' sConcat starts as Nothing, which & treats as empty, and each value gets a
                ' leading ";", so {"a","b"} hashes ";a;b". String.GetHashCode is only promised to
                ' be stable within one process, so compare results in memory rather than storing
                ' them.
                sConcat &= ";" & asValues(nIdx)
            Next

            CalculateHash = sConcat.GetHashCode
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:    GetEXEPathFromRegistry
    '* Description: Returns the install path of an EXE from the registry.
    '* Parameters: name of exe (without file extension)
    '* Returns: path of EXE as string.
    '********************************************************************************************
    Public Function GetEXEPathFromRegistry(ByVal exeName As String) As String
        Dim sFullPath As String

        sFullPath = String.Empty
        Try

            Dim regkey As Microsoft.Win32.RegistryKey
            ' Open the App Paths registry key of the EXE.
            regkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(String.Format("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\{0}.exe", exeName))

            ' A missing key gives an empty string, but a missing Path value gives Nothing, and a
            ' non-string value throws InvalidCastException. Unlike InstallPath, the folder is not
            ' checked for the executable.
            If regkey Is Nothing Then
                Return String.Empty
            End If

            Try
                Return DirectCast(regkey.GetValue("Path"), String)
            Finally
                regkey.Close()
            End Try
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   RenameFile
    '* Description: Renames (or moves) a file, deleting any existing target first and
    '*              retrying when the file is locked.
    '* sOldPath -       path of the old file name
    '* sNewPath -       path of the new file name
    '* nNumTrials -     number of times to try
    '********************************************************************************************
    Public Sub RenameFile(ByVal sOldPath As String, ByVal sNewPath As String, ByVal nNumTrials As Integer)
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            Dim nTrialCount As Integer
            Dim sDir1 As String, sDir2 As String
            Dim sNewName As String

            ' nTrialCount counts only attempts that fail with a retryable IOException; any other
            ' failure leaves the loop at once. With nNumTrials = 3 the move is tried at most three
            ' times, 500 ms apart, so about one second is spent sleeping before the final failure.
            ' A value of 1 or less means no retry at all.
            nTrialCount = 0

            Do
                Try

                    ' The target is deleted first because FileSystem.RenameFile and
                    ' FileSystem.MoveFile both fail when the destination exists. Another process
                    ' can recreate the target between the delete and the rename, and that surfaces
                    ' as the already-exists error retried below.
                    If My.Computer.FileSystem.FileExists(sNewPath) Then
                        '--- Delete the target file first if it exists.
                        My.Computer.FileSystem.DeleteFile(sNewPath)
                    End If

                    sDir1 = IO.Path.GetDirectoryName(sOldPath)
                    sDir2 = IO.Path.GetDirectoryName(sNewPath)
                    ' Directories are compared ignoring case. RenameFile takes only the new file
                    ' name, not a path, so the directory part is stripped for the same-folder
                    ' case. Two bare file names both have an empty directory and take this branch.
                    If String.Compare(sDir2, sDir1, True) = 0 Then
                        sNewName = IO.Path.GetFileName(sNewPath)
                        ' Same directory: rename the file.
                        My.Computer.FileSystem.RenameFile(sOldPath, sNewName)
                    Else
                        ' Directory is different, move the file.
                        My.Computer.FileSystem.MoveFile(sOldPath, sNewPath)
                    End If


                    ' If the source still exists after a reported success, it is deleted, so on
                    ' return only sNewPath remains.
                    If My.Computer.FileSystem.FileExists(sOldPath) Then
                        Log(String.Format("RenameFile: The file {0} should not exist after renaming it to {1}. Deleting it manually.", sOldPath, sNewPath))

                        My.Computer.FileSystem.DeleteFile(sOldPath)
                    End If

                    ' On success, we exit the routine...
                    Return
                Catch ioEx As System.IO.IOException

                    ' Only FileNotFoundException, or a message containing the text FILE ALREADY
                    ' EXISTS, is retried. The text test depends on the language of the framework's
                    ' exception messages, so where that text differs the second case is treated as
                    ' a hard failure.
                    If TypeOf ioEx Is System.IO.FileNotFoundException OrElse ioEx.Message.ToUpper().IndexOf("FILE ALREADY EXISTS") >= 0 Then
                        ' The file may be locked; retry until the number of trials is reached.
                        nTrialCount += 1
                        If nTrialCount >= nNumTrials Then
                            ' This exception is raised inside the outer Try of this same method.
                            ' It reaches the caller only when the FilterNativeException filter
                            ' returns False; otherwise it is logged below and the method returns
                            ' normally. The original IOException is kept as InnerException.
                            Throw New Exception(String.Format("Rename failed - {0} {1}->{2}, NumTrials={3}", ioEx.Message, sOldPath, sNewPath, nNumTrials), ioEx)
                        Else
                            Log(String.Format("Rename failed: The file {0} already exists after deleting it. Re-trying ({1})...", sNewPath, nTrialCount))
                            ' Thread.Sleep blocks the calling thread; on the UI thread, each retry
                            ' freezes the window for half a second.
                            Thread.Sleep(500)
                        End If
                    Else
                        ' Other IO errors are not retried.
                        Throw New Exception(String.Format("Rename failed - {0} {1}->{2}, NumTrials={3}", ioEx.Message, sOldPath, sNewPath, nNumTrials), ioEx)
                    End If
                End Try

            Loop While True

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Sub

    '********************************************************************************************
    '* Function:    AnotherInstanceIsRunning
    '* Description: Returns true if another instance of this application is running, false otherwise.
    '********************************************************************************************
    Public Function AnotherInstanceIsRunning() As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' Check if there is more than 1 process with the name of this process.
            Dim lProcesses() As Process

            ' Matching is by process name only, without extension or folder. A same-named
            ' executable from another folder or another user session counts too. The current
            ' process is in the list, hence the test for more than one.
            lProcesses = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
            Return (lProcesses.Length > 1)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

    '********************************************************************************************
    '* Function:   DisposeTimer
    '* Description: Disposes a Timer object and waits for it to be disposed.
    '********************************************************************************************
    Public Function DisposeTimer(ByVal sName As String, ByVal [timer] As Threading.Timer, ByVal timeout As Integer) As Boolean
        Dim sFullPath As String

        sFullPath = String.Empty
        Try
            ' Wait for the timer/callback to be disposed. The timer may not be disposed
            ' immediately if a callback is still running.
            Dim wait As New Threading.AutoResetEvent(False)
            ' Dispose(WaitHandle) signals the event only after callbacks that are already running
            ' have finished. For a timer that was already disposed the event is never signalled,
            ' so the wait runs the full timeout and returns False. timeout is in milliseconds;
            ' Timeout.Infinite waits without limit.
            [timer].Dispose(wait)

            If Not wait.WaitOne(timeout, False) Then
                Log("{0}: Dispose timer timeout.", sName)
                DisposeTimer = False
                Return DisposeTimer
            End If

            wait.Close()
            DisposeTimer = True
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFullPath)

            LogError(ex, Err.Number, Err.Description,
                     ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" +
                        vbNewLine + sFullPath, False)
        End Try

    End Function

#End Region

End Module
