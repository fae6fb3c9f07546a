Option Strict Off
Option Explicit On

''' <summary>
''' The live broker clients are compiled in when their parts are built (the project defines
''' ELROVAN, VTMBTRADING110, VTINTERACTIVEBROKERS110 and VTDALVEDEX110 when out/Dlls holds
''' ElroVan.dll, VTMBTrading110.dll, VTInteractiveBrokers110.dll and VTDalveDex110.dll); without
''' one, that broker is not offered, as when the licence does not allow it.
''' </summary>
Module modLiveClients

    ''' <summary>The GXTrader client (031 ElroVan), which the user doesn't add as an account.</summary>
    Friend Function IsTranscendClient(ByVal oClient As IBrokerClient) As Boolean
#If ELROVAN Then
        Return TypeOf oClient Is ElroVan.CTranscendClient
#Else
        Return False
#End If
    End Function

    ''' <summary>The DalveDex client, which the user doesn't add as an account either.</summary>
    Friend Function IsDalveDexClient(ByVal oClient As IBrokerClient) As Boolean
#If VTDALVEDEX110 Then
        Return TypeOf oClient Is VTDalveDex110.CDalveDexClient
#Else
        Return False
#End If
    End Function

End Module
