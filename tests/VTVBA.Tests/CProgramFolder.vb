Imports System.IO
Imports VelnoMex
Imports VTVBA110

''' <summary>
''' A program folder in the temp folder, with the script folders the tests write to, started as the
''' program starts the script IDE: error log and busy cursor (CBaseLib.InitError), the plottable
''' factory over the indicator library, the language's indicator library, then CIDE (goIDE).
''' </summary>
Public Class CProgramFolder
    Implements IDisposable

    ''' <summary>The tests that share the folder and goIDE, one at a time.</summary>
    Public Const COLLECTION As String = "Script IDE"

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "VTVBA" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        For Each sFolder As String In {"Indicators", "Measurements", "Errors"}
            Directory.CreateDirectory(Path.Combine(Folder, "VBA", sFolder))
        Next
        Directory.CreateDirectory(Path.Combine(Folder, "Logs"))
        modAppUtils.AppPath = Folder
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(Path.Combine(Folder, "Logs"), "VTVBA.Tests.log", oBusy, oBusy)
        Call New CBaseLib().InitSDK(AddressOf CreatePlottable, Nothing)
        VTLanguage110._modIndicators._Initialize(New VTIndi110.CIndicatorLib)
        Dim oIDE As New CIDE()
    End Sub

    ''' <summary>The indicator library's indicators; no plug-ins stand in this folder.</summary>
    Private Shared Function CreatePlottable(ByVal sProgID As String) As CPlottableBase
        Return CType(GetType(VTIndi110.CIndicatorLib).Assembly.CreateInstance(sProgID), CPlottableBase)
    End Function

    ''' <summary>Writes a script file in VBA\sFolder and returns its path as the program names it.</summary>
    Public Function WriteScript(ByVal sFolder As String, ByVal sName As String, ByVal ParamArray asLines() As String) As String
        Dim sPath As String = Folder & "\VBA\" & sFolder & "\" & sName & ".txt"
        File.WriteAllText(sPath, String.Join(vbCrLf, asLines) & vbCrLf)
        Return sPath
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        goIDE.Dispose()
        Directory.Delete(Folder, True)
    End Sub

End Class

<CollectionDefinition(CProgramFolder.COLLECTION)>
Public Class CProgramFolderCollection
    Implements ICollectionFixture(Of CProgramFolder)
End Class
