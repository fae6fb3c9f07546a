''' <summary>
''' Holds the GUID strings for the graph library, in pairs of a class identifier and an interface
''' identifier for each drawing, plot or library type named. Because every constant is Friend, only
''' code in this assembly can see them. Each value is written without braces, as a bare hyphenated
''' string. A new graph type needs a new pair of unique values here, and any existing value that
''' changes stops matching whatever already refers to it.
''' </summary>
Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "853BDD78-0DC5-4F43-8DFD-AC1B8FA2D0CF"  'not really a com assembly
    Friend Const CDrawAlertClassId As String = "9C2538A2-CC0B-48ED-838F-674340800513"
    Friend Const CDrawAlertInterfaceId As String = "0B888792-E1A4-4BCB-A7E5-06EAA7FC06C4"
    Friend Const CDrawEightsClassId As String = "DA1AEC12-F32B-45B1-BD19-0288D1AADB42"
    Friend Const CDrawEightsInterfaceId As String = "8988CF57-0D7E-4A29-8E68-7FF17CDBAAC9"
    Friend Const CDrawEquityCurveClassId As String = "A6B1D8FE-524E-4F3C-8633-9158D4B34BF7"
    Friend Const CDrawEquityCurveInterfaceId As String = "AA6CC8AF-75AC-4D72-94FF-EE61545D8830"
    Friend Const CDrawFulcrumClassId As String = "BC63A963-CFB2-406B-9422-600A157D3CEB"
    Friend Const CDrawFulcrumInterfaceId As String = "42D3EE66-64F4-4D64-9F99-09DE8EAC9A4C"
    Friend Const CDrawRewardRiskClassId As String = "77EB8381-F0A1-4A40-955D-33059B307B3E"
    Friend Const CDrawRewardRiskInterfaceId As String = "7C67D5D2-175D-4D2F-B76B-15A3D602881C"
    Friend Const CDrawSignalClassId As String = "CC5B85FB-90B8-4A41-8ED0-C508F52D9B0B"
    Friend Const CDrawSignalInterfaceId As String = "81B7EE79-8DC7-4673-B0D4-6912F0095B1A"
    Friend Const CDrawTrendlineClassId As String = "D2C55E02-F9B5-48CE-93A8-A0DF3A508931"
    Friend Const CDrawTrendlineInterfaceId As String = "8DB43B83-08D8-4087-BF53-EF55DC1BE831"

    Friend Const COTGraphsLibClassId As String = "89F15C0B-B75D-4313-9135-32346C92B479"
    Friend Const COTGraphsLibInterfaceId As String = "FE8B4354-C2DB-4BC8-8EB0-370D04363066"
    Friend Const CSystemPlotClassId As String = "D66BFC0A-72A1-407D-AED6-B854FB6F4ADF"
    Friend Const CSystemPlotInterfaceId As String = "56777952-06B7-4360-81C7-680A6381BDE5"
    Friend Const CSystemPlotObjClassId As String = "B585FF47-EF53-4BF7-AA51-2C3E9BA750E5"
    Friend Const CSystemPlotObjInterfaceId As String = "4C02DBC7-F67B-4C8C-822C-FC1DECC1641A"

    Friend Const CDrawOutsideRangeClassID As String = "C657152F-CCE2-482A-87F7-5503DB3FFE32"
    Friend Const CDrawOutsideRangeInterfaceID As String = "447095D2-5745-4ABB-BB6F-EBBAC8EF347A"
    Friend Const CDrawTargetClassID As String = "4FC3C078-9DFB-41CC-B755-3B46640EB8FB"
    Friend Const CDrawTargetInterfaceID As String = "7F0A9539-EC5D-4705-92B6-D0B735004B74"

    'classes used by the OT6 charting web control that are compatible with the legacy VT graph commands
    Friend Const CDrawRectangleClassID As String = "02CC0DC0-A2D7-4BED-992F-A72C8B010DD8"
    Friend Const CDrawRectangleInterfaceID As String = "E1A26B87-1AE9-49A4-9E67-A07538FA7E3F"
    Friend Const CDrawArrowClassId As String = "3847F1B0-D6F6-4CFD-9229-51D4EEC62C42"
    Friend Const CDrawArrowInterfaceId As String = "E36F43D9-B59C-4784-993C-7AE7A49211C1"
    Friend Const CDrawCycleLinesClassID As String = "A814F1AB-0B33-445B-8FD3-D073560A1C6D"
    Friend Const CDrawCycleLinesInterfaceId As String = "2ADE0D41-446F-49C0-A58E-683040B2383B"
    Friend Const CDrawEllipseClassID As String = "2FE77BEB-64C9-4480-8B36-CE7C056115DF"
    Friend Const CDrawEllipseInterfaceID As String = "306D191C-F456-4CAA-9F31-EB3F7E77D13E"
    Friend Const CDrawFibonacciArcClassID As String = "E94BF583-4158-4D0E-92E3-6E6B2C938FCC"
    Friend Const CDrawFibonacciArcInterfaceID As String = "EE1EC338-D0C6-4682-96B0-82D349905664"
    Friend Const CDrawFibonacciExtClassiD As String = "98D5EB9D-4DCE-4F2B-8835-A3473C25B864"
    Friend Const CDrawFibonacciExtInterfaceID As String = "1E3D7274-E637-4215-B6AC-222A0E272CD0"
    Friend Const CDrawGannFanClassId As String = "232EA21A-771E-40F1-BA05-404076109B5B"
    Friend Const CDrawGannFanInterfaceId As String = "9AEEB77E-CA9C-4FFF-AFBC-93F16E52114E"
    Friend Const CDrawParallelLinesClassID As String = "3794C61F-4485-4716-96D7-FF07E41CCE21"
    Friend Const CDrawParallelLinesInterfaceID As String = "D6BF2177-F3A9-436B-8BEA-B4C802CB9FF6"
    Friend Const CDrawPitchforkClassId As String = "52CC9DF5-D713-47C3-9519-6B7982F6346F"
    Friend Const CDrawPitchforkInterfaceId As String = "9E3EB2AD-F618-4D7E-88E7-FCAEDB9A3866"
    Friend Const CDrawRegressChannelClassID As String = "0691BB95-F810-4D7F-B0C6-172D07F2E252"
    Friend Const CDrawRegressChannelInterfaceID As String = "87DB8D7A-596A-4FC6-A0B3-ABF9F612BB3A"
    Friend Const CDrawStrategyFinderCurveClassId As String = "31BFB158-66C6-4744-899B-A81AC2615CCB"
    Friend Const CDrawStrategyFinderCurveInterfaceId As String = "C5D1CE1E-BC8B-4490-87DF-9A6386D6F2CA"
    Friend Const CDrawTironeLevelsClassID As String = "A13442A4-06F5-4B1B-AC0C-A5EC1ACA2D0B"
    Friend Const CDrawTironeLevelsInterfaceID As String = "04D44E76-F618-468C-B8EA-BE64465BEF3D"
    Friend Const CDrawVLineClassID As String = "BDB49778-3243-4DB2-845C-62F3E5E20057"
    Friend Const CDrawVLineInterfaceID As String = "EEC574D5-815F-4578-88F5-8DD212291C60"

    Friend Const CDrawSineWaveClassID As String = "2D727F82-290F-4F46-8F85-6CD4BCE2D236"
    Friend Const CDrawSineWaveInterfaceID As String = "B9EADB90-455F-4D83-831F-C3B67E6A16BC"

End Module
