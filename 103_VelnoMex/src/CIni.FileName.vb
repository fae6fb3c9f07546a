''' <summary>
''' The file a CIni reads and writes: the database path it was opened on (for a caller-supplied
''' database, that database's name); empty for an in-memory CIni. 084 CBlockARM2R2 keeps one CIni
''' open on an ARM2 model file and reopens it only when the next file differs.
''' </summary>
Partial Public Class CIni

	Public ReadOnly Property FileName() As String
		Get
			Return If(msDatabasePath, String.Empty)
		End Get
	End Property

End Class
