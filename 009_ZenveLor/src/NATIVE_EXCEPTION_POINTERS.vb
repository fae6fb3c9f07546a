Option Strict On
Option Explicit On

''' <summary>
''' The native EXCEPTION_POINTERS of an exception: its exception record and its thread context
''' (089 CyraLia's map settings handlers declare one beside their native stack text).
''' </summary>
Public Structure NATIVE_EXCEPTION_POINTERS
    Dim ExceptionRecord As IntPtr
    Dim ContextRecord As IntPtr
End Structure
