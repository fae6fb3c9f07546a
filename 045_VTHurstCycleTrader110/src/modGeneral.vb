''' <summary>
''' Defines one public constant holding a text file name for use across the project.
''' </summary>
Module modGeneral

   Public Const VBTRACETXTFILE As String = "HurstCycleTrader.txt"
   
End Module
