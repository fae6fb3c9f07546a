' Holds, as one module of compile-time string constants, a class identifier and an interface
' identifier for each measure type, plus one mutable integer setting. Each identifier is a GUID in
' its 36-character hyphenated form without braces, so any code that turns one into a Guid or an
' attribute argument gets that exact text. The constants carry no behaviour and need no call
' order. The only state is the BARS_BACK field, which exists once for the whole module and is
' shared by every reader in the assembly.
#Region " Imports "

Option Strict On

#End Region

''' <summary>
''' A VB Module is implicitly shared, so its members are reached without an instance, and Friend
''' keeps each of them visible only inside this assembly.
''' </summary>
Module modGUIDs

#Region " Measures "

#Region " Acceleration "
    ''' <summary>
    ''' Each measure gets a pair of values, one for the class and one for the interface. Keep any
    ''' new value unique, because a GUID shared by two types would no longer tell them apart. Since
    ''' these are Const, the compiler copies the text into each place it is used, so nothing looks
    ''' them up by name at run time.
    ''' </summary>
    Friend Const CMeasureAccelerationClassId As String = "7D4B6E45-30F5-4428-919D-F674C6DFFA7E"
    Friend Const CMeasureAccelerationInterfaceId As String = "B200A5C8-554A-43E1-A8C0-B44F62B2AFC2"
#End Region

#Region " DirectionLT "
    Friend Const CMeasureDirectionLTClassId As String = "C04C6349-1E4C-46C2-B9BF-59FA204E81AB"
    Friend Const CMeasureDirectionLTInterfaceId As String = "4356D1AD-92C0-46EE-95C5-F7B3126852CF"
#End Region

#Region " DirectionMT "
    Friend Const CMeasureDirectionMTClassId As String = "CE040EF4-5231-4D26-8FE2-DD5E538248E0"
    Friend Const CMeasureDirectionMTInterfaceId As String = "17581BDE-F35B-4612-9BC7-6F132B99BCB5"
#End Region

#Region " DirectionST "
    Friend Const CMeasureDirectionSTClassId As String = "91C2FFCF-4D7C-4131-8F00-703706793AD8"
    Friend Const CMeasureDirectionSTInterfaceId As String = "242BDA8E-5CB0-40C1-A996-E81A6153DCB4"
#End Region

#Region " MeasureLib "
    Friend Const CMeasureLibClassId As String = "E55EB2B1-ECED-4812-B41D-967F74FA9DA3"
    Friend Const CMeasureLibInterfaceId As String = "1DC3A072-2453-4C82-8802-AC772F4DDFFC"
#End Region

#Region " NetPercentBar "
    Friend Const CMeasureNetPercentBarClassId As String = "9A71D6DD-CFD2-4DFB-8FC2-A442F1D5E804"
    Friend Const CMeasureNetPercentBarInterfaceId As String = "9F58B04B-098B-4F4F-9518-9F201428A71A"
#End Region

#Region " NetPercent "
    Friend Const CMeasureNetPercentClassId As String = "61B3B1BF-4DD4-4C3B-9121-B98E60738B43"
    Friend Const CMeasureNetPercentInterfaceId As String = "528EA474-C020-4EE3-A6FA-3931940559E9"
#End Region

#Region " NetPercentSession "
    Friend Const CMeasureNetPercentSessionClassId As String = "9F16B3D6-E51D-4878-86FB-DF5C71F99615"
    Friend Const CMeasureNetPercentSessionInterfaceId As String = "7647C61A-B8B5-49A6-AB06-4A837AECEC6F"
#End Region

#Region " ReversalLT "
    Friend Const CMeasureReversalLTClassId As String = "BE0BCBCF-A124-4723-9961-53684562A307"
    Friend Const CMeasureReversalLTInterfaceId As String = "91B0BC55-B334-4C93-92C9-14AF4199AAFD"
#End Region

#Region " ReversalMT "
    Friend Const CMeasureReversalMTClassId As String = "6B520FB9-3D6B-4C10-9AB1-590E2F98FB68"
    Friend Const CMeasureReversalMTInterfaceId As String = "B18FBCC5-0478-4097-B546-C48E13FA364E"
#End Region

#Region " ReversalST "
    Friend Const CMeasureReversalSTClassId As String = "1677CE48-CC7D-429F-8F40-1C6FF5C83DE4"
    Friend Const CMeasureReversalSTInterfaceId As String = "4051D790-D0DF-475B-B1F0-D05591ED0E3D"
#End Region

#Region " TrendLT "
    Friend Const CMeasureTrendLTClassId As String = "E527F993-B48E-4715-9088-23603FF5B456"
    Friend Const CMeasureTrendLTInterfaceId As String = "B4A1EE50-1381-4F38-8CCD-C6CF6FE0B489"
#End Region

#Region " TrendMT "
    Friend Const CMeasureTrendMTClassId As String = "2C344F9D-91BB-4314-80B8-F18C7B17CF19"
    Friend Const CMeasureTrendMTInterfaceId As String = "2D340991-89E1-4661-8E8F-5C5147AE71D9"
#End Region

#Region " TrendST "
    Friend Const CMeasureTrendSTClassId As String = "531E8DCA-F602-4EB2-B45C-89B72517C18E"
    Friend Const CMeasureTrendSTInterfaceId As String = "37291D57-D1FF-4321-9D47-0C411A64F472"
#End Region

#Region " Velocity "
    Friend Const CMeasureVelocityClassId As String = "31037EC7-062F-4214-AA35-1E94AF909D24"
    Friend Const CMeasureVelocityInterfaceId As String = "B1829143-F8C3-47B0-B87C-748038353816"
#End Region

#Region " VolatilityBreak "
    Friend Const CMeasureVolatilityBreakClassId As String = "B9C9B453-6B64-4A24-AE5D-69745615CACB"
    Friend Const CMeasureVolatilityBreakInterfaceId As String = "7806EDD9-5797-4D5E-BD9B-C31FF24EF08F"
#End Region

#Region " VolumeChange "
    Friend Const CMeasureVolumeChangeClassId As String = "F7EC111A-27EA-4470-B2A3-8547134FB2BE"
    Friend Const CMeasureVolumeChangeInterfaceId As String = "EDF9A7FE-7C47-4003-9EBC-A526B0E9778E"
#End Region

#End Region

#Region " CMeasures "


#Region " VTMeasure110 "


#Region " Measures "

#Region " Trend "

    ''' <summary>
    ''' This group follows the same pairing, but six of its eight interface constants spell the
    ''' suffix InterfaceID, while the two AvgVolume pairs use InterfaceId. VB identifiers are
    ''' case-insensitive, so either spelling resolves. A new name must still not clash with an
    ''' existing one when case is ignored.
    ''' </summary>
    Friend Const CMeasureTrendClassId As String = "396BBDE3-85C5-4A07-9B05-D93AA0F5E154"
    Friend Const CMeasureTrendInterfaceID As String = "9C6E50FF-BAF2-4638-8D6E-8B5C598A7DF2"
#End Region

#Region " RelativeMomentum "

    Friend Const CMeasureRelativeMomentumClassId As String = "E4E99951-28FE-4235-B6A4-A525B5B63136"
    Friend Const CMeasureRelativeMomentumInterfaceID As String = "E337024D-35E6-4C95-B6EF-8EB2D0458E90"
#End Region

#Region " MoneyFlow "

    Friend Const CMeasureMoneyFlowClassId As String = "65A96333-DCE2-4D0B-9F9D-8B7DF2884425"
    Friend Const CMeasureMoneyFlowInterfaceID As String = "5967345A-5D32-48BC-B2FB-E02E96AE8BF8"
#End Region

#Region " RSI-Short Term "

    Friend Const CMeasureRMSTClassId As String = "D02BB5B0-92E7-48A1-8199-1B4FF904DC2B"
    Friend Const CMeasureRMSTInterfaceID As String = "41D4AD50-FE35-4681-B1EF-30A47D079830"
#End Region

#Region " RSI-Medium Term "

    Friend Const CMeasureRMMTClassId As String = "7FB6DA68-B9C3-4E3F-9FC7-32336271DB98"
    Friend Const CMeasureRMMTInterfaceID As String = "485DE8DA-0D90-461C-9DCA-025D41C9639E"
#End Region

#Region " RSI-Long Term "

    Friend Const CMeasureRMLTClassId As String = "7CDB8B60-13A9-466E-B568-F5DC09C4F96D"
    Friend Const CMeasureRMLTInterfaceID As String = "B37774F5-1334-4E50-B3B2-B45578C5ED23"
#End Region

#Region " AvgVolume "

    ''' <summary>
    ''' AvgVolume and AvgVolumePrice are separate pairs with separate GUIDs, despite their similar
    ''' names, so neither can stand in for the other.
    ''' </summary>
    Friend Const CMeasureAvgVolumeClassId As String = "7087F3DA-0DC6-4E06-B7E0-29DB686390F2"
    Friend Const CMeasureAvgVolumeInterfaceId As String = "CDAE8C94-6E1D-412B-AF90-34AA92ACCA16"
#End Region

#Region " AvgVolumePrice "

    Friend Const CMeasureAvgVolumePriceClassId As String = "F6301A8F-4A63-49A6-B5B4-E0CCBED8E2BA"
    Friend Const CMeasureAvgVolumePriceInterfaceId As String = "FB640C1F-C507-4D91-BF98-DEEA407290EB"
#End Region


#End Region

#End Region

#End Region

#Region " Knotenandpassung "

    ''' <summary>
    ''' Unlike everything above, BARS_BACK is a mutable field rather than a Const, and it starts at
    ''' 1. Any code in the assembly can reassign it, and every later reader sees the new value,
    ''' since only one copy exists. The initializer runs before the module is first used, so reads
    ''' never see the Integer default of 0.
    ''' </summary>
    Friend BARS_BACK As Integer = 1

#End Region
End Module
