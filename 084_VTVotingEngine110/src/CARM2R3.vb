' Wraps two neural network objects created through the "MicroPred.clsNetwork" COM class and turns
' their predicted gains into an ARM2 knowledge-base result. LoadNetwork puts a named network into
' slot 0 or 1, records how many inputs it takes and which key each input reads, then primes it
' with zeros. MICROPREDITOR fills each loaded network's inputs from the calculated key values,
' runs it, and collects one gain per slot. NetworkAnalysis then keeps at most one of those gains,
' chosen by the trade signal. Initialize lazily creates both objects, and UnloadNetworks or
' Dispose release the loaded networks.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports ZenveLor
Imports VelnoMex.modGlobals
Imports VelnoMex.modFileIO
Imports VelnoMex.modStrings
Imports VelnoMex.modDateTime
Imports VTVotingEngine110.modExpert
Imports VTGeneticAlgorithmSolver110.clsGenSolver

#Region "Expert Definitions"

''' <summary>
''' ARM2 R3 functionality
''' </summary>
Friend Class CARM2R3
    Implements IDisposable

    ''' <summary>
    ''' ProgID whose registered CLSID LoadNetwork looks up before anything else; if the lookup
    ''' fails, no network object is created.
    ''' </summary>
    Private Const msMPProgID As String = "MicroPred.clsNetwork"
    Private Const msNETWORKPATH As String = "\ARM2Networks\"

#Region "Class data"

    ''' <summary>
    ''' Set once Initialize has created both network objects; Dispose and Reset do nothing while it
    ''' is False, and Initialize returns early while it is True.
    ''' </summary>
    Private mbInitialized As Boolean

    Public Enum enuNetworkType As Short
        enuNetworkTypeNone = 0
        enuNetworkTypeStocks = 1
        enuNetworkTypeFutures = 2
        enuNetworkTypeFunds = 3
    End Enum
    ''' <summary>
    ''' Two slots, 0 and 1; each slot's object, loaded flag, input count and label array line up by
    ''' index, and MICROPREDITOR stores slot n's output as gain n.
    ''' </summary>
    Private maoMP(1) As MicroPred.clsNetwork
    Private mabNetworkLoaded(1) As Boolean

    ''' <summary>
    ''' Input count reported by each network after loading; input arrays are sized one larger
    ''' because inputs are written from index 1.
    ''' </summary>
    Private manInputsInNetWork(1) As Integer
    ''' <summary>
    ''' Output buffer shared by both slots; only element 1 is read, holding one network's prediction
    ''' at a time.
    ''' </summary>
    Private madOutputArray(1) As Double

    ''' <summary>
    ''' Key label numbers for slot 0's inputs in network input order; labels are 1-based, so label 3
    ''' selects KeyValue(2).
    ''' </summary>
    Private manInputLabel0() As Integer
    Private manInputLabel1() As Integer
    ''' <summary>
    ''' Type from the most recent successful load into either slot; UnloadNetworks resets it to
    ''' None.
    ''' </summary>
    Private menuNetworkType As enuNetworkType

#End Region

#Region "Destroy/Initialize"

    ''' <summary>
    ''' Networks are unloaded before the references are dropped, and clearing the flag lets a later
    ''' Initialize create fresh objects.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If (Not mbInitialized) Then Exit Sub
        UnloadNetworks()
        maoMP(0) = Nothing
        maoMP(1) = Nothing
        mbInitialized = False
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property NetWorkType As enuNetworkType
        Get
            NetWorkType = menuNetworkType
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' LoadNetwork, UnloadNetworks and MICROPREDITOR call this first so they can index maoMP
    ''' without a Nothing check.
    ''' </summary>
    Private Sub Initialize()

        If (mbInitialized) Then Exit Sub

        ' UPGRADE_WARNING: クラス MicroPred.clsNetwork のオブジェクトをインスタンス化する前に、New を使用する必要があります。.NET の動作が異なる可能性があります。詳細は、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="C429C3A5-5D47-4CD9-8F51-74A1616405DC"' をクリックしてください。
        maoMP(0) = New MicroPred.clsNetworkClass
        ' UPGRADE_WARNING: クラス MicroPred.clsNetwork のオブジェクトをインスタンス化する前に、New を使用する必要があります。.NET の動作が異なる可能性があります。詳細は、'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="C429C3A5-5D47-4CD9-8F51-74A1616405DC"' をクリックしてください。
        maoMP(1) = New MicroPred.clsNetworkClass
        mbInitialized = True

    End Sub
    ''' <summary>
    ''' Sends an all-zero input vector through each loaded network, the same priming call
    ''' LoadNetwork makes after a successful load.
    ''' </summary>
    Public Sub Reset()
        If (Not mbInitialized) Then Exit Sub
        Dim madblInputArray() As Double
        Dim madblDummy() As Double
        Dim n As Integer

        For n = 0 To 1

            If (mabNetworkLoaded(n)) Then
                'UPGRADE_WARNING: 配列 madblInputArray の下限は 0 です。Visual Basic と  で添え字の下限が異なります。'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AA6B-4C22-A803-F5DF0A9CC93D"' をクリックしてください。
                ReDim madblInputArray(manInputsInNetWork(n))
                maoMP(n).Process_Natural_Data(madblInputArray, madblDummy)
            End If

        Next n

    End Sub

    ''' <summary>
    ''' nIndex selects slot 0 or 1. Every failure marks that slot unloaded and returns without
    ''' raising, so callers learn of failure only through the loaded flags and message boxes.
    ''' </summary>
    Public Sub LoadNetwork(sNetworkName As String, enuNetType As enuNetworkType, nIndex As Integer)

        ' Static, so it lasts across calls on this instance: the "could not be created" message
        ' appears at most once, whether it comes from the CLSID lookup or from the caught errors.
        Static mbMPFailure As Boolean

        Dim madblInputArray() As Double
        'UPGRADE_WARNING: 配列 madblInputArray の下限は 0 です。Visual Basic と  で添え字の下限が異なります。'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AA6B-4C22-A803-F5DF0A9CC93D"' をクリックしてください。
        ReDim madblInputArray(0)
        Dim madblDummy(0) As Double

        Dim nNetworkIndex As Integer

        Dim lStatus As Integer
        Dim CLSID_clsMP As System.Guid
        ' Checked before Initialize, so a missing registration returns before any object is
        ' created.
        If (Not VelnoMex.modTypeLibUtils.GetCLSID(msMPProgID, CLSID_clsMP)) Then
            mabNetworkLoaded(nIndex) = False
            If (Not mbMPFailure) Then
                MsgBox("The MicroPredictor object for ARM2 Release 3 could not be created. " & _
                        "Please (re-)install ARM2.", MsgBoxStyle.OkOnly, "ARM2 Failure")
                mbMPFailure = True
            End If
            Exit Sub
        End If

        Try

            Initialize()

            lStatus = maoMP(nIndex).Load_Network(sNetworkName)

            ' A nonzero status means failure; this message is not gated by mbMPFailure, so it
            ' shows on every failed load.
            If (lStatus <> 0) Then
                MsgBox("The network for ARM2 Release 3 could not be loaded " & _
                        "('" & sNetworkName & "'). " & _
                        "Please (re-)install ARM2.", MsgBoxStyle.OkOnly, "ARM2 Failure")
                mabNetworkLoaded(nIndex) = False
                Exit Sub
            Else
                mabNetworkLoaded(nIndex) = True
            End If

            ' Example: with Nbr_Inputs 4, the label array gets indices 0 to 3, filled from
            ' Input_Labels(1) through Input_Labels(4).
            manInputsInNetWork(nIndex) = maoMP(nIndex).Nbr_Inputs
            If (nIndex = 0) Then
                ReDim manInputLabel0(manInputsInNetWork(nIndex) - 1)
                For nNetworkIndex = 0 To manInputsInNetWork(nIndex) - 1
                    manInputLabel0(nNetworkIndex) = CInt(maoMP(nIndex).Input_Labels(CShort(nNetworkIndex + 1)))
                Next nNetworkIndex
            Else
                ReDim manInputLabel1(manInputsInNetWork(nIndex) - 1)
                For nNetworkIndex = 0 To manInputsInNetWork(nIndex) - 1
                    manInputLabel1(nNetworkIndex) = CInt(maoMP(nIndex).Input_Labels(CShort(nNetworkIndex + 1)))
                Next nNetworkIndex

            End If

            'UPGRADE_WARNING: 配列 madblInputArray の下限は 0 です。Visual Basic と  で添え字の下限が異なります。'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AA6B-4C22-A803-F5DF0A9CC93D"' をクリックしてください。
            ReDim madblInputArray(manInputsInNetWork(nIndex))
            ' Primes the network with a zero vector of Nbr_Inputs + 1 elements.
            maoMP(nIndex).Process_Natural_Data(madblInputArray, madblDummy)

            ' Reached only after a full successful load.
            menuNetworkType = enuNetType

        Catch ex As Exception 'errors

            ' Any exception leaves the slot unloaded. Only the three listed error numbers produce
            ' a message; every other error is dropped without notice.
            mabNetworkLoaded(nIndex) = False
            If (Err.Number = -2147024893 Or Err.Number = -2147024894 Or Err.Number = 429) Then
                Err.Clear()
                If (Not mbMPFailure) Then
                    MsgBox("The MicroPredictor object for ARM2 Release 3 could not be created. " & _
                            "Please (re-)install ARM2.", MsgBoxStyle.OkOnly, "ARM2 Failure")
                    mbMPFailure = True
                End If
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Initialize runs first so the unload calls have objects to act on.
    ''' </summary>
    Public Sub UnloadNetworks()

        Initialize()

        If (mabNetworkLoaded(0)) Then
            Call maoMP(0).Unload_Network()
            mabNetworkLoaded(0) = False
        End If

        If (mabNetworkLoaded(1)) Then
            Call maoMP(1).Unload_Network()
            mabNetworkLoaded(1) = False
        End If

        menuNetworkType = enuNetworkType.enuNetworkTypeNone

    End Sub

    ''' <summary>
    ''' Runs each loaded network on the key values chosen by its labels and passes the gains to
    ''' NetworkAnalysis.
    ''' </summary>
    Public Function MICROPREDITOR(sSystem As String, Signal As Char, nModelTerm As enuTerm, _
                                  oKeyInfo As CARM2KB.ARM2_CalcKeyOutput) As CARM2KB.ARM2_KBOutput

        Dim madblInputArray() As Double

        Dim madblGain() As Double
        Dim nNetworkIndex As Integer
        Dim lStatus As Integer
        Dim n As Integer

        'UPGRADE_WARNING: 配列 madblGain の下限は 0 です。Visual Basic と  で添え字の下限が異なります。'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AA6B-4C22-A803-F5DF0A9CC93D"' をクリックしてください。
        ReDim madblGain(10)

        Initialize()

        For n = 0 To 1

            If (mabNetworkLoaded(n)) Then
                'UPGRADE_WARNING: 配列 madblInputArray の下限は 0 です。Visual Basic と  で添え字の下限が異なります。'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="0F1C9BE1-AA6B-4C22-A803-F5DF0A9CC93D"' をクリックしてください。
                ReDim madblInputArray(manInputsInNetWork(n))
                If (n = 0) Then
                    For nNetworkIndex = 0 To manInputsInNetWork(n) - 1
                        ' Example: if slot 0's first label is 3, madblInputArray(1) = KeyValue(2);
                        ' element 0 stays zero.
                        madblInputArray(nNetworkIndex + 1) = oKeyInfo.KeyValue(manInputLabel0(nNetworkIndex) - 1)
                    Next nNetworkIndex
                Else
                    For nNetworkIndex = 0 To manInputsInNetWork(n) - 1
                        madblInputArray(nNetworkIndex + 1) = oKeyInfo.KeyValue(manInputLabel1(nNetworkIndex) - 1)
                    Next nNetworkIndex
                End If

                ' Cleared before each call, so the value read afterwards is never the previous
                ' slot's output carried over.
                madOutputArray.SetValue(0, 1)

                lStatus = maoMP(n).Process_Natural_Data(madblInputArray, madOutputArray)
                madblGain(n) = CDbl(madOutputArray.GetValue(1))
            End If

        Next n

        MICROPREDITOR = NetworkAnalysis(madblGain, sSystem, Signal, nModelTerm)

    End Function


    Public Function NetworkAnalysis(ByRef adblGain() As Double, _
                                    sSystem As String, Signal As Char, nModelTerm As enuTerm) As CARM2KB.ARM2_KBOutput

        NetworkAnalysis = New CARM2KB.ARM2_KBOutput

        Dim skbNetInfo As String

        Dim nTerm As Char
        ' Any term not listed is reported as "M".
        Select Case (nModelTerm)
            Case enuTerm.enuTermLong
                nTerm = "L"c
            Case enuTerm.enuTermMedium
                nTerm = "M"c
            Case enuTerm.enuTermShort
                nTerm = "S"c
            Case Else
                nTerm = "M"c
        End Select

        NetworkAnalysis.skbInfo = "System:" & sSystem & _
                ", Signal:" & CStr(Signal) & _
                ", Term:" & CStr(nTerm) & vbNewLine
        NetworkAnalysis.fGMean = 0
        NetworkAnalysis.nGHits = 0
        NetworkAnalysis.fGDevs = 0
        NetworkAnalysis.fLMean = 0
        NetworkAnalysis.nLHits = 0
        NetworkAnalysis.fLDevs = 0

        'One network predicts down gain for a buy in "L", the other predicts up gain for a sell in "S"
        If Signal = "L"c AndAlso (adblGain(0) > 0 And adblGain(1) < 0) Then
            skbNetInfo = "1 network: Gain=" & Format(adblGain(0), "0.00") & vbNewLine
            NetworkAnalysis.skbInfo = NetworkAnalysis.skbInfo & skbNetInfo
            NetworkAnalysis.fGMean = CSng(NetworkAnalysis.fGMean + adblGain(0))
            NetworkAnalysis.nGHits = NetworkAnalysis.nGHits + 1S
        End If

        ' This is the mirror case for a sell: gain 0 must be negative and gain 1 positive, and
        ' gain 1 is kept.
        If Signal = "S" AndAlso (adblGain(0) < 0 And adblGain(1) > 0) Then
            skbNetInfo = "2 network: Gain=" & Format(adblGain(1), "0.00") & vbNewLine
            NetworkAnalysis.skbInfo = NetworkAnalysis.skbInfo & skbNetInfo
            NetworkAnalysis.fGMean = CSng(NetworkAnalysis.fGMean + adblGain(1))
            NetworkAnalysis.nGHits = NetworkAnalysis.nGHits + 1S
        End If

        ' Signal cannot be both "L" and "S", so nGHits is 0 or 1 and the mean equals the single
        ' kept gain; the guard leaves it at 0 when nothing matched.
        If (NetworkAnalysis.nGHits <> 0) Then NetworkAnalysis.fGMean = NetworkAnalysis.fGMean / NetworkAnalysis.nGHits
        ' Nothing above adds to the L fields, so they keep the zeros set earlier, and the guard
        ' avoids dividing by zero.
        If (NetworkAnalysis.nLHits <> 0) Then NetworkAnalysis.fLMean = NetworkAnalysis.fLMean / NetworkAnalysis.nLHits

    End Function

#End Region

End Class
#End Region
