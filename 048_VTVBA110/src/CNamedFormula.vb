' Holds one named formula with its text, description, symbol and permission flags, and renders it
' as text. FormulaDisplayText flattens the formula to one line for display. FormulaFileText marks
' every line break as a VB line continuation, and CreateFileText wraps that text in the script
' directive, comment headers and a Return statement to give file content. Each member logs
' exceptions accepted by FilterNativeException; when that happens a String result is left as
' Nothing.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CNamedFormula

    Public FilePath As String
    Public FormulaName As String
    Public FormulaText As String
    Public Description As String
    Public Symbol As String

    Public IsEditable As Boolean
    Public IsDeletable As Boolean
    Public IsClonable As Boolean
    Public IsTechnical As Boolean

    Public ReadOnly Property FormulaDisplayText As String
        Get

            Dim sEntryPoint As String = String.Empty

Try_Again:
            Try

                Dim sText As String = FormulaText
                ' Continuations are removed before plain breaks; otherwise the underscore would
                ' stay. For example, "A + _" & vbCrLf & "B" becomes "A + B".
                sText = Replace(sText, " _" & vbCrLf, " ")

                ' CrLf pairs go first so that each pair yields one space, not two.
                sText = Replace(sText, vbCrLf, " ")
                sText = Replace(sText, vbCr, " ")
                sText = Replace(sText, vbLf, " ")
                sText = Replace(sText, vbTab, " ")

                FormulaDisplayText = sText

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEntryPoint)

                ' Only exceptions accepted by the filter reach here; the property then returns
                ' Nothing because no value was assigned.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEntryPoint, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property FormulaFileText As String
        Get

            Dim sEntryPoint As String = String.Empty

Try_Again:
            Try

                Dim sText As String = FormulaText
                ' Existing continuations are reduced to plain breaks first so the next step does
                ' not double them. "A _" & vbCrLf & "B" becomes "A" & vbCrLf & "B" and then "A _"
                ' & vbCrLf & "B" again. Lone vbCr or vbLf are left unchanged.
                sText = Replace(sText, " _" & vbCrLf, vbCrLf)
                sText = Replace(sText, vbCrLf, " _" & vbCrLf)

                FormulaFileText = sText

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEntryPoint)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEntryPoint, False)

            End Try

        End Get
    End Property

    Public Function CreateFileText() As String

        Dim sEntryPoint As String = String.Empty

Try_Again:
        Try

            Dim sText As String = CIDE.GetScriptDirective(enumVBAScriptType.enuNamedFormulas)
            sText &= vbCrLf
            sText &= "'#Description: " & Me.Description
            sText &= vbCrLf
            sText &= "'#Symbol: " & Me.Symbol
            sText &= vbCrLf
            ' Because FormulaFileText joins all lines with continuations, the whole formula forms
            ' the single expression after Return.
            sText &= "Return " & Me.FormulaFileText

            CreateFileText = sText

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEntryPoint)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEntryPoint, False)

        End Try
    End Function

    ''' <summary>
    ''' Copies the text, description and flags only; the target keeps its own FilePath, FormulaName
    ''' and Symbol.
    ''' </summary>
    Public Sub CopyTo(ByRef oNamedFormula As CNamedFormula)

        Dim sEntryPoint As String = String.Empty

Try_Again:
        Try

            With oNamedFormula
                .FormulaText = FormulaText
                .Description = Description
                .IsEditable = IsEditable
                .IsDeletable = IsDeletable
                .IsClonable = IsClonable
                .IsTechnical = IsTechnical
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEntryPoint)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEntryPoint, False)

        End Try
    End Sub

End Class
