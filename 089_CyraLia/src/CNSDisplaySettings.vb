' Supplies line colour, style and width for the display-settings interface by looking each one up
' in the INI object given to the constructor, passing the caller's default along to LoadData;
' Dispose only drops that reference.
Option Explicit On
Option Strict On

Friend Class CNSDisplaySettings
	Implements ZenveLor.INSDisplaySettings

	Private moIni As VelnoMex.CIni

	Public Sub New(ByVal oIni As VelnoMex.CIni)
		MyBase.New()
		moIni = oIni
	End Sub

	Public Sub Dispose()
		moIni = Nothing
	End Sub

	Private Function LineColor(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultColor As Integer) As Integer Implements ZenveLor.INSDisplaySettings.LineColor
		LineColor = moIni.LoadData(sSection, sItem, nDefaultColor)
	End Function

	Private Function LineStyle(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineStyle As ZenveLor.enuLineStyle) As ZenveLor.enuLineStyle Implements ZenveLor.INSDisplaySettings.LineStyle
		' The style is stored as an integer, so the enum default goes in through CInt and the
		' result is cast back to the enum.
		LineStyle = CType(moIni.LoadData(sSection, sItem, CInt(nDefaultLineStyle)), ZenveLor.enuLineStyle)
	End Function

	Private Function LineWidth(ByVal sSection As String, ByVal sItem As String, ByVal nDefaultLineWidth As Short) As Short Implements ZenveLor.INSDisplaySettings.LineWidth
		LineWidth = moIni.LoadData(sSection, sItem, nDefaultLineWidth)
	End Function
End Class
