' Holds per-method line styling for an equity curve drawing, one color, line width and line style
' per method index, plus periodicity, compression, exchange and chart zone. The three arrays run
' in parallel and are indexed by method number; the indexed properties read and write them, and
' mnNumMethods counts the valid entries. FromBinary sizes the arrays from the stored count, and
' ToBinary writes exactly that many entries. The arrays must therefore hold at least mnNumMethods
' items before saving.
Imports ZenveLor
Imports VelnoMex

Public Class CDrawSettingsEquityCurve
    Inherits CDrawSettingsBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Public nPeriodicity As enuPeriodicity
    Public nCompression As Short
    Public sTPExchange As String
    Public nChartZone As enuPCDChartZone
    ''' <summary>
    ''' Number of array entries that are valid and written out; it starts at 0, so a new instance
    ''' writes no method entries.
    ''' </summary>
    Private mnNumMethods As Integer
    Private manColor As Integer()
    Private manLineWidth As Short()
    Private manLineStyle As enuLineStyle()
    '==================================================================


    Private Function DefaultColor(ByVal nMethod As Integer) As Integer
        Select Case nMethod
            Case 0
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.Blue.ToArgb)
            Case 1
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.Fuchsia.ToArgb)
            Case 2
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.Maroon.ToArgb)
            Case 3
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.DarkGreen.ToArgb)
            Case 4
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.Crimson.ToArgb)
            Case 5
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.Orange.ToArgb)
            Case 6
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.FromArgb(-8339408).ToArgb)
            Case Else
                DefaultColor = CGDIPlus.ReverseColor(System.Drawing.Color.Black.ToArgb)
        End Select
    End Function
    ''' <summary>
    ''' Default property, so an instance can be indexed directly by method number to get or set that
    ''' method's color.
    ''' </summary>
    Default Public Property Color(ByVal nMethod As Int32) As Integer
        Get
            Dim sStackCopy As String = String.Empty
            Try
                ' An index outside the array, or arrays not yet allocated, raises an error here.
                ' If FilterNativeException accepts it, the error is logged and 0 is returned.
                Color = manColor(nMethod)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackCopy)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackCopy, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' The setter has no handler, so an index beyond the allocated arrays throws to the
            ' caller.
            manColor(nMethod) = Value
        End Set
    End Property

    Public Property LineWidth(ByVal nMethod As Integer) As Short
        Get
            Dim sStackCopy As String = String.Empty
            Try
                LineWidth = manLineWidth(nMethod)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackCopy)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackCopy, False)
            End Try
        End Get
        Set(ByVal nLineWidth As Short)
            manLineWidth(nMethod) = nLineWidth
        End Set
    End Property

    Public Property LineStyle(ByVal nMethod As Integer) As enuLineStyle
        Get
            Dim sStackCopy As String = String.Empty
            Try
                LineStyle = manLineStyle(nMethod)
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackCopy)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackCopy, False)
            End Try
        End Get
        Set(ByVal nLineStyle As enuLineStyle)
            manLineStyle(nMethod) = nLineStyle
        End Set
    End Property


    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        Dim nNumMethods As Integer
        nNumMethods = oReader.ReadInt32()
        nChartZone = oReader.ReadInt32
        ' Periodicity is stored as a full Int32 here, not through the one-byte conversion that the
        ' line-based settings use.
        nPeriodicity = oReader.ReadInt32
        nCompression = oReader.ReadInt16()
        sTPExchange = oReader.ReadString

        ' Arrays only grow. With a saved count of 3 after an earlier load of 5, the five-slot
        ' arrays are reused, only slots 0 to 2 are overwritten, and the count becomes 3. With a
        ' saved count of 0, no entries are read.
        If nNumMethods > mnNumMethods Then
            ReDim manColor(nNumMethods - 1)
            ReDim manLineWidth(nNumMethods - 1)
            ReDim manLineStyle(nNumMethods - 1)
        End If
        Dim nMethod As Integer
        ' Each method entry is read as color, style, then width, matching ToBinary's order.
        For nMethod = 0 To nNumMethods - 1
            manColor(nMethod) = oReader.ReadInt32()
            manLineStyle(nMethod) = oReader.ReadInt32()
            manLineWidth(nMethod) = oReader.ReadInt16()
            ' A stored width of 0 loads as 1, so a saved zero does not survive a round trip.
            If manLineWidth(nMethod) = 0 Then
                manLineWidth(nMethod) = 1
            End If
        Next nMethod
        ' Set after the loop so that the count matches the entries just read.
        mnNumMethods = nNumMethods
    End Sub

    ' ===============================================================
    ' Purpose: Write the object's data to a binary stream.
    ' In: stream to which to write data.
    ' ===============================================================
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        Dim nMethod As Integer
        MyBase.ToBinary(oWriter)
        oWriter.Write(mnNumMethods)
        oWriter.Write(nChartZone)
        oWriter.Write(nPeriodicity)
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)

        For nMethod = 0 To mnNumMethods - 1
            oWriter.Write(manColor(nMethod))
            oWriter.Write(manLineStyle(nMethod))
            oWriter.Write(manLineWidth(nMethod))
        Next nMethod
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeEquityCurve)
    End Function


End Class
