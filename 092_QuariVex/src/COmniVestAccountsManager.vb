Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Threading
Imports System.Xml
Imports ZenveLor

''' <summary>
''' The OmniVest accounts saved under AppPath\OmniVest\Accounts, one folder an account
''' ("name_id") with its AccountInfo.xml: the root AccountInfo (Name, Id, Count of its orders and
''' positions, as CSymbolListManager reads it) and an element an order or position
''' (ClosingOrder, OpeningOrder, Position) with its Symbol, Strategy, Short (1/0) and State. The
''' symbol lists of the OmniVest folder show them; the account reads are guarded by one lock.
''' </summary>
Public Class COmniVestAccountsManager

    Private ReadOnly moAccountsLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

    Public Sub LockAccountsRead()
        moAccountsLock.EnterReadLock()
    End Sub

    Public Sub UnlockAccountsRead()
        moAccountsLock.ExitReadLock()
    End Sub

    Public Function GetClosingOrdersSymbols(ByVal nAccountId As Integer, ByRef atSymbols() As tSymbol, Optional ByRef asStrategies() As String = Nothing, Optional ByRef abIsShort() As Boolean = Nothing, Optional ByRef anStates() As Integer = Nothing) As Integer
        Return GetSymbols(nAccountId, "ClosingOrder", atSymbols, asStrategies, abIsShort, anStates)
    End Function

    Public Function GetOpeningOrdersSymbols(ByVal nAccountId As Integer, ByRef atSymbols() As tSymbol, Optional ByRef asStrategies() As String = Nothing, Optional ByRef abIsShort() As Boolean = Nothing, Optional ByRef anStates() As Integer = Nothing) As Integer
        Return GetSymbols(nAccountId, "OpeningOrder", atSymbols, asStrategies, abIsShort, anStates)
    End Function

    Public Function GetOpenPositionsSymbols(ByVal nAccountId As Integer, ByRef atSymbols() As tSymbol, Optional ByRef asStrategies() As String = Nothing, Optional ByRef abIsShort() As Boolean = Nothing, Optional ByRef anStates() As Integer = Nothing) As Integer
        Return GetSymbols(nAccountId, "Position", atSymbols, asStrategies, abIsShort, anStates)
    End Function

    ''' <summary>The account's elements of one kind; 0 when the account is not saved.</summary>
    Private Function GetSymbols(ByVal nAccountId As Integer, ByVal sElement As String, ByRef atSymbols() As tSymbol, Optional ByRef asStrategies() As String = Nothing, Optional ByRef abIsShort() As Boolean = Nothing, Optional ByRef anStates() As Integer = Nothing) As Integer
        Dim oSymbols As New List(Of tSymbol), oStrategies As New List(Of String), oShort As New List(Of Boolean), oStates As New List(Of Integer)
        Dim sAccountsPath As String = modAppUtils.AppPath & "\OmniVest\Accounts"

        moAccountsLock.EnterReadLock()
        Try
            If Directory.Exists(sAccountsPath) Then
                For Each sDir As String In Directory.GetDirectories(sAccountsPath, "*_" & nAccountId.ToString())
                    Dim oXml As New XmlDocument With {.XmlResolver = Nothing}
                    oXml.Load(Path.Combine(sDir, "AccountInfo.xml"))
                    For Each oNode As XmlElement In oXml.SelectNodes("/AccountInfo/" & sElement)
                        Dim tSym As New tSymbol
                        tSym.sSymbol = oNode.GetAttribute("Symbol")
                        tSym.sCountry = "US"
                        tSym.sExchange = ""
                        oSymbols.Add(tSym)
                        oStrategies.Add(oNode.GetAttribute("Strategy"))
                        oShort.Add(oNode.GetAttribute("Short") = "1")
                        oStates.Add(CInt(Val(oNode.GetAttribute("State"))))
                    Next
                Next
            End If
        Finally
            moAccountsLock.ExitReadLock()
        End Try

        atSymbols = oSymbols.ToArray()
        asStrategies = oStrategies.ToArray()
        abIsShort = oShort.ToArray()
        anStates = oStates.ToArray()
        Return oSymbols.Count
    End Function

End Class
