' Holds the assembly GUID as a compile-time string constant.
Option Explicit On
Option Strict On

Module modGUIDs

    '// Assembly GUID.

    Friend Const ASSEMBLY_GUID As String = "75EEC88D-4AB2-4BAD-8A45-E348011A8249"

End Module
