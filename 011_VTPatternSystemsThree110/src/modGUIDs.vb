''' <summary>
''' Holds this assembly's fixed GUID string.
''' </summary>
Friend Module modGUIDs

' ***** GUIDs For this Assembly *****
Friend Const ASSEMBLY_GUID As String = "D2DF62EC-13E0-4C79-A425-FD8C1CC6A4F3"

End Module
