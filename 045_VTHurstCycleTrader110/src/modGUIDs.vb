''' <summary>
''' Holds one fixed GUID string as a constant that other project code can reference.
''' </summary>
Friend Module modGUIDs
   
   Friend Const ASSEMBLY_GUID = "278124F7-3B9C-4E61-9A4C-2D53939AAC4F"
   
End Module 'modGUIDs
