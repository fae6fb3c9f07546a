' Turns on strict declaration checks only in debug builds, and overrides Dispose so designer
' components are freed before the base control's cleanup runs.
#If DEBUG Then
Option Explicit On
#Else
Option Explicit Off
#End If
Imports VelnoMex
Imports ZenveLor
Imports System.Windows.Forms

Partial Public Class ctlNNSettings
    Inherits ZenveLor.ctlBase

    Private mbEditable As Boolean
    Private mbResearch As Boolean


#Region " Windows Form Designer generated code "

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Components are freed only on explicit disposal, never when disposing is False.
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

    End Sub

#End Region

    Private BLOCK As String

End Class
