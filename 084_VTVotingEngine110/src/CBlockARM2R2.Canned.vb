#If Not LIGHTVERSION Then

Option Strict On

Imports System.IO
Imports VelnoMex

''' <summary>
''' The members CBlockARM2R2 calls and lacked: the model files of its knowledge bases, the shared
''' CIni it reads their canned accuracy levels through, the number of futures slots, and
''' ApplySettings, which reads back what SaveINISettings writes.
''' </summary>
Partial Public Class CBlockARM2R2

    ''' <summary>The ARM2 Release 2 knowledge bases, one model file each.</summary>
    Friend Enum EnuModelType
        ARM2R2KB_Stocks
        ARM2R2KB_Futures
        ARM2R2KB_Funds
    End Enum

    ''' <summary>
    ''' Futures settings are kept per commodity slot: slot 0 for any future that
    ''' CARM2KB.GetCommodityIndex does not name, slots 1 to 19 for the ones it names.
    ''' </summary>
    Friend Const gnNumShortNames As Integer = 20

    ''' <summary>The names the futures slots are listed under, in slot order.</summary>
    Private Shared ReadOnly masFuturesNames() As String = { _
        "Futures", "CC", "KC", "CT", "JY", "PB", "BO", "W", "SP", "SM", _
        "DX", "MB", "CD", "GC", "LC", "LB", "JO", "PA", "PL", "SI"}

    ''' <summary>
    ''' One CIni on the model file last read, shared by every instance (InitStaticData reopens it
    ''' only for another file).
    ''' </summary>
    Private Shared goIni As CIni

    ''' <summary>
    ''' The knowledge base file of a model: the program folder's Stocks1, Futures2 or Funds1
    ''' (STOCKSKBFILE, FUTURESKBFILE, FUNDSKBFILE) with the extension sExtension; the strategy
    ''' editor offers the ARM2 blocks when one of the .kb files is there.
    ''' </summary>
    Friend Shared Function KBFilePath(ByVal nModel As EnuModelType, ByVal sExtension As String) As String
        Dim sFile As String

        Select Case nModel
            Case EnuModelType.ARM2R2KB_Futures
                sFile = FUTURESKBFILE
            Case EnuModelType.ARM2R2KB_Funds
                sFile = FUNDSKBFILE
            Case Else
                sFile = STOCKSKBFILE
        End Select

        Return Path.Combine(modAppUtils.AppPath, sFile.TrimStart("\"c) & sExtension)
    End Function

    ''' <summary>
    ''' The model file of a knowledge base: the settings database (.mdb) beside it whose sections
    ''' are the canned accuracy levels (MinAdvisor, MinHits, MinDeviation, MinRewardRisk).
    ''' </summary>
    Friend Shared Function ModelPath(ByVal nModel As EnuModelType) As String
        Return KBFilePath(nModel, ".mdb")
    End Function

    ''' <summary>
    ''' Sets the block from saved settings: each asset type starts from the canned levels of its
    ''' knowledge base (none when the knowledge base is not installed: the type is then not
    ''' available), then takes the saved accuracy index and custom minimums. The futures get one
    ''' entry per commodity slot.
    ''' </summary>
    Friend Sub ApplySettings(ByVal oIni As CIni)
        ApplyCanned(oIni, "Stocks", mtCannedStocks, moStocksKB IsNot Nothing, mtStocks)
        ApplyCanned(oIni, "Funds", mtCannedFunds, moFundsKB IsNot Nothing, mtFunds)

        If moFuturesKB IsNot Nothing AndAlso matCannedFutures IsNot Nothing AndAlso matCannedFutures.Length > 0 Then
            ReDim matFutures(matCannedFutures.Length - 1)
            For i As Integer = 0 To matCannedFutures.Length - 1
                ApplyCanned(oIni, "Futures: " & i, matCannedFutures(i), True, matFutures(i))
                matFutures(i).sName = masFuturesNames(i Mod masFuturesNames.Length)
            Next
        Else
            ReDim matFutures(-1)
        End If

        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
    End Sub

    Private Shared Sub ApplyCanned(ByVal oIni As CIni, ByVal sSection As String, ByVal tCanned As TypeCannedSettings, ByVal bAvailable As Boolean, ByRef tData As TypeCannedSettings)
        Dim nDefault As Integer

        tCanned.CopyTo(tData)
        If tData.atKBLookup.Length = 0 Then ReDim tData.atKBLookup(0)
        tData.bAvailable = bAvailable

        ' The first canned level when there is one, else the custom minimums.
        nDefault = If(tData.atKBLookup.Length > 1, 1, 0)
        tData.nIndex = oIni.LoadData(sSection, "Accuracy", nDefault)
        If tData.nIndex < 0 OrElse tData.nIndex >= tData.atKBLookup.Length Then tData.nIndex = nDefault

        With tData.atKBLookup(0)
            .nMinAdvisor = oIni.LoadData(sSection, "CustomMinAdvisor", CARM2KB.KBLookupDisabled)
            .nMinHits = oIni.LoadData(sSection, "CustomMinHits", CARM2KB.KBLookupDisabled)
            .fMinDeviation = oIni.LoadData(sSection, "CustomMinDeviation", CSng(CARM2KB.KBLookupDisabled))
            .fMinRewardRisk = oIni.LoadData(sSection, "CustomMinRewardRisk", CSng(CARM2KB.KBLookupDisabled))
        End With
    End Sub

End Class

''' <summary>
''' The ARM2 Release 2 knowledge bases of the program folder (Stocks1, Futures2, Funds1:
''' the key file .ini, the records .kb and the model file .mdb of canned accuracy levels),
''' loaded once per process. A knowledge base whose files are not installed is Nothing, and
''' ARM2R2 then leaves that asset type unavailable.
''' </summary>
Friend NotInheritable Class CCannedARM

    Private Shared moInstance As CCannedARM
    Private Shared ReadOnly moLock As New Object

    Private ReadOnly moStocks As CARM2KB
    Private ReadOnly moFutures As CARM2KB
    Private ReadOnly moFunds As CARM2KB

    Private Sub New()
        moStocks = LoadKB(CBlockARM2R2.EnuModelType.ARM2R2KB_Stocks)
        moFutures = LoadKB(CBlockARM2R2.EnuModelType.ARM2R2KB_Futures)
        moFunds = LoadKB(CBlockARM2R2.EnuModelType.ARM2R2KB_Funds)
    End Sub

    Public Shared ReadOnly Property Instance As CCannedARM
        Get
            SyncLock moLock
                If moInstance Is Nothing Then moInstance = New CCannedARM
                Return moInstance
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property StocksKnowledgeBase As CARM2KB
        Get
            Return moStocks
        End Get
    End Property

    Public ReadOnly Property FuturesKnowledgeBase As CARM2KB
        Get
            Return moFutures
        End Get
    End Property

    Public ReadOnly Property FundsKnowledgeBase As CARM2KB
        Get
            Return moFunds
        End Get
    End Property

    ''' <summary>
    ''' The knowledge base with its canned levels (the model file's sections that hold a
    ''' MinAdvisor), or Nothing when one of its three files is missing or cannot be read.
    ''' </summary>
    Private Shared Function LoadKB(ByVal nModel As CBlockARM2R2.EnuModelType) As CARM2KB
        Dim sIni As String = CBlockARM2R2.KBFilePath(nModel, ".ini")
        Dim sKB As String = CBlockARM2R2.KBFilePath(nModel, ".kb")
        Dim sModel As String = CBlockARM2R2.ModelPath(nModel)
        Dim oKB As CARM2KB
        Dim oIni As CIni = Nothing
        Dim colSections As New SortedList

        If Not (File.Exists(sIni) AndAlso File.Exists(sKB) AndAlso File.Exists(sModel)) Then Return Nothing

        Try
            oKB = New CARM2KB(sIni, sKB)
            oIni = New CIni(sModel)
            oIni.GetItemListSectionStartWith("", colSections)
            For Each oEntry As DictionaryEntry In colSections
                Dim colItems As SortedList = TryCast(oEntry.Value, SortedList)
                If colItems IsNot Nothing AndAlso colItems.ContainsKey("MinAdvisor") Then oKB.Sections.Add(CStr(oEntry.Key))
            Next
            Return oKB
        Catch ex As Exception
            ZenveLor.modOTError.Log("ARM2 knowledge base " & sKB & " could not be loaded: " & ex.Message)
            Return Nothing
        Finally
            If oIni IsNot Nothing Then oIni.Dispose()
        End Try
    End Function

End Class

#End If
