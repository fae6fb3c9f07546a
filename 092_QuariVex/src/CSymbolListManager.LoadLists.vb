Option Strict Off
Option Explicit On

Imports DAO

Partial Public Class CSymbolListManager

    ''' <summary>
    ''' Reads the folders and the lists of the system lists database into colFolders: a folder a
    ''' row of Folders, each list of Lists in its folder with its settings and rules (SetListData).
    ''' Editable lists are the user's scans (pair trader scans in the pair trader folder), the
    ''' others the system's.
    ''' </summary>
    Private Function LoadLists(ByVal colFolders As CSymbolListFolderCollection) As Boolean
        Dim oRS As Recordset
        Dim oFolder As CSymbolListFolder
        Dim oList As CSymbolList

        oRS = DAOSystemLists.OpenRecordset("SELECT * FROM [" & msSQLSymbolFolderTable & "] ORDER BY [FolderID]", RecordsetTypeEnum.dbOpenSnapshot)
        Try
            Do While Not oRS.EOF
                oFolder = New CSymbolListFolder(CStr(oRS.Fields("FolderName").Value))
                oFolder.FolderID = CStr(oRS.Fields("FolderID").Value)
                oFolder.IsEditable = CBool(oRS.Fields("IsEditable").Value)
                oFolder.IsViewable = CBool(oRS.Fields("IsViewable").Value)
                oFolder.IsDeletable = CBool(oRS.Fields("IsDeletable").Value)
                colFolders.AddFolder(oFolder)
                oRS.MoveNext()
            Loop
        Finally
            oRS.Close()
        End Try

        oRS = DAOSystemLists.OpenRecordset("SELECT * FROM [" & msSQLSymbolListTable & "] ORDER BY [ListID]", RecordsetTypeEnum.dbOpenSnapshot)
        Try
            Do While Not oRS.EOF
                oFolder = FindFolderByID(colFolders, CStr(oRS.Fields("FolderID").Value))
                If oFolder IsNot Nothing Then
                    oList = New CSymbolList(CStr(oRS.Fields("ListName").Value), oFolder.FolderID)
                    SetListData(oList, oRS)
                    If Not oList.IsEditable Then
                        oList.ListType = enuListType.enuSystemList
                    ElseIf oFolder.IsPairTraderFolder Then
                        oList.ListType = enuListType.enuPairTrader
                    Else
                        oList.ListType = enuListType.enuCustomList
                    End If
                    oFolder.AddList(oList)
                End If
                oRS.MoveNext()
            Loop
        Finally
            oRS.Close()
        End Try

        Return True
    End Function

End Class
