''' <summary>
''' Field ids of the gateway protocol's packets (enuNSPacketType). Ids count per packet, so one
''' number serves several fields; the numbers of the login fields are those the distribution server
''' reads and answers too (3 account, 6 client version, 8 cookie, 10 filter cookie, 20 error).
''' </summary>
Public Enum enuNSFields As Byte
    'Login2_Req / Login2_Resp
    Login_User = 1
    Login_Password = 2
    Login_AccountID = 3
    Login_RequestedScanServices = 4
    Login_ActiveServerAddress = 5
    Login_ClientVersion = 6
    Login_ActivePortsList = 7
    Login_Cookie = 8
    Login_FilterCookie = 10
    Login_ErrorIndicator = 20
    'Ex_Logoff
    Logoff_Cookie = 1
    'Time_Update
    TimeUpdate_ServerTime = 1
    'Error_Note
    Error_Number = 1
    Error_Text = 2
End Enum
