''' <summary>
''' Answers the ZenveLor.INSDisplaySettings requests for line color, style and width by reading each
''' section and item from the VelnoMex.CIni given to the constructor, passing the caller's default
''' on to LoadData. Line style is passed and returned as Integer, then cast back to enuLineStyle.
''' Dispose drops the ini reference, so every settings read must happen before Dispose.
''' </summary>
Class CNSDisplaySettings
    Implements ZenveLor.INSDisplaySettings

    Private moIni As VelnoMex.CIni

    Public Sub New(ByVal oIni As VelnoMex.CIni)
        moIni = oIni
    End Sub

    Public Sub Dispose()
        moIni = Nothing
    End Sub

    Private Function line_color(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultColor As Integer) As Integer Implements ZenveLor.INSDisplaySettings.LineColor

        Return moIni.LoadData(sSection, sItem, nDefaultColor)

    End Function

    Private Function line_style(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As ZenveLor.enuLineStyle) As ZenveLor.enuLineStyle Implements ZenveLor.INSDisplaySettings.LineStyle

        Return CType(moIni.LoadData(sSection, sItem, CType(nDefaultLineStyle, Integer)), ZenveLor.enuLineStyle)

    End Function

    Private Function line_width(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short Implements ZenveLor.INSDisplaySettings.LineWidth

        Return moIni.LoadData(sSection, sItem, nDefaultLineWidth)

    End Function
End Class
