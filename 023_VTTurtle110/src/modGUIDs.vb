' Declares the assembly's GUID as a string constant.
Option Strict On
Option Explicit On

Friend Module modGUIDs
    Friend Const ASSEMBLY_GUID As String = "0F064768-D9CE-4CE7-B370-A19A61428504"
End Module
