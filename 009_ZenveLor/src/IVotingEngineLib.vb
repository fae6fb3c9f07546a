' Declares one factory that builds a CIndicatorBase from an indicator name, under strict typing.
Option Explicit On
Option Strict On

<System.Runtime.InteropServices.Guid("41216C8C-CD77-4F56-85AA-5417126A0FB3")> _
Public Interface IVotingEngineLib
   Function CreateIndicatorObjectByName(ByVal sIndicatorName As String) As CIndicatorBase

End Interface
