''' <summary>
''' Forwards trace and debug output to the IDE form's debug window, with each write passed to
''' ShowDebugMessage and Flush passed to FlushDebugWindow. Indentation follows the base listener's
''' NeedIndent flag: the first write after a line ends is preceded by IndentLevel times IndentSize
''' spaces, and WriteLine sets the flag again. The form given to the constructor is used on every
''' call.
''' </summary>
Friend Class CListener : Inherits Diagnostics.TraceListener

    Private moFrm As frmIDE, msName As String = "VBA.CListener"

    Public Sub New(ByVal oFrm As frmIDE)

        moFrm = oFrm

    End Sub

#Region "Inherited Methods"
    Public Overrides Property Name As String
        Get
            Name = msName
        End Get
        Set(ByVal value As String)

            msName = value

        End Set
    End Property


    Public Overloads Overrides Sub Write(sMessage As String)

        If Me.NeedIndent Then Me.WriteIndent()

        moFrm.ShowDebugMessage(sMessage, True)

    End Sub

    Public Overloads Overrides Sub Write(oObj As Object)

        If Me.NeedIndent Then Me.WriteIndent()

        ' A Nothing object is written as an empty string.
        moFrm.ShowDebugMessage(Convert.ToString(oObj), True)

    End Sub

    Public Overloads Overrides Sub WriteLine(sMessage As String)

        If Me.NeedIndent Then Me.WriteIndent()

        moFrm.ShowDebugMessage(sMessage & vbCrLf, True)

        ' The next write then starts with indentation; for example, IndentLevel 2 and IndentSize 4
        ' give 8 spaces.
        Me.NeedIndent = True

    End Sub

    Public Overloads Overrides Sub WriteLine(oObj As Object)


        If Me.NeedIndent Then Me.WriteIndent()

        moFrm.ShowDebugMessage(Convert.ToString(oObj) & vbCrLf, True)

        Me.NeedIndent = True

    End Sub

    Protected Overrides Sub WriteIndent()

        moFrm.ShowDebugMessage(Space(Me.IndentLevel * Me.IndentSize), True)

        ' Clearing the flag keeps later writes on the same line from being indented again.
        Me.NeedIndent = False

    End Sub

    Public Overrides Sub Flush()

        moFrm.FlushDebugWindow()

    End Sub

#End Region

End Class
