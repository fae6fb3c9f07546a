Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The files the library carries as embedded resources (the Resources folder).
    ''' </summary>
    Friend Module Resources

        ''' <summary>The cursor shown while a symbol is dragged over a place that takes it.</summary>
        Friend ReadOnly Property FL_DragSymbolCursor() As Byte()
            Get
                Using oStream As IO.Stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("VelnoMex.FL_DragSymbolCursor.cur")
                    Dim abData(CInt(oStream.Length) - 1) As Byte
                    oStream.Read(abData, 0, abData.Length)
                    Return abData
                End Using
            End Get
        End Property
    End Module
End Namespace
