Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO

Public Module modFindFiles

    ''' <summary>
    ''' Searches every folder below sRootPath for the named files and logs each name that is found
    ''' in more than one place, with all its places. Folders that can't be read are passed over.
    ''' </summary>
    Public Sub FindFiles(ByVal asFiles() As String, ByVal sRootPath As String, ByVal oForm As frmMain)
        Dim colFound As New SortedList(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Dim oFolders As New Stack(Of String)

        For Each sFile As String In asFiles
            If Not colFound.ContainsKey(sFile) Then colFound.Add(sFile, New List(Of String))
        Next

        eLog(" ")
        eLog("Searching for duplicate files [" & sRootPath & "]: " & Now)
        oFolders.Push(sRootPath)
        Do While oFolders.Count > 0
            Dim sFolder As String = oFolders.Pop()
            oForm.lblstatus1.Text = sFolder
            Application.DoEvents()
            Try
                For Each sPath As String In Directory.GetFiles(sFolder)
                    Dim oPaths As List(Of String) = Nothing
                    If colFound.TryGetValue(Path.GetFileName(sPath), oPaths) Then oPaths.Add(sPath)
                Next
                For Each sSubFolder As String In Directory.GetDirectories(sFolder)
                    ' Links are not followed, so a folder is searched once.
                    If (File.GetAttributes(sSubFolder) And FileAttributes.ReparsePoint) = 0 Then oFolders.Push(sSubFolder)
                Next
            Catch ex As UnauthorizedAccessException
            Catch ex As IOException
            End Try
        Loop

        For Each oItem As KeyValuePair(Of String, List(Of String)) In colFound
            If oItem.Value.Count > 1 Then
                eLog("Duplicate: " & oItem.Key)
                For Each sPath As String In oItem.Value
                    eLog(vbTab & sPath)
                Next
            End If
        Next
        eLog("Done searching for duplicate files: " & Now)
        oForm.lblstatus1.Text = ""
    End Sub
End Module
