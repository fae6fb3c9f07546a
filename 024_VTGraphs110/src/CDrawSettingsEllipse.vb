' Holds the saved settings of an ellipse drawing that can also be an arc, and writes them after
' the base line settings. The Arc property keeps the private arc flag and the graph type code in
' step. CheckGraphType uses that flag to decide which type code is valid. The flag itself is not
' among the fields that ToBinary writes.
Imports ZenveLor

Public Class CDrawSettingsEllipse
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Int32
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    ''' <summary>
    ''' Changed only through the Arc setter in this class, which also updates the graph type.
    ''' </summary>
    Private mbArc As Boolean
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeEllipse
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
    End Sub


    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16
        sTPExchange = oReader.ReadString
        bShowAcrossTimeframes = (oReader.ReadInt16 <> 0)
    End Sub


    ' ===============================================================
    ' Purpose: Write the object's data to a binary stream.
    ' In: stream to which to write data.
    ' ===============================================================
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(nChartZone)
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        ' The expected type depends on the arc flag, so changing mnGraphType directly without
        ' going through Arc can make this check fail.
        If mbArc Then 'arc
            Return (mnGraphType = enuGraphType.enuGraphTypeArc)
        Else 'ellipse
            Return (mnGraphType = enuGraphType.enuGraphTypeEllipse)
        End If
    End Function

    ''' <summary>
    ''' Setting True also switches the graph type to grEllipseArc, and setting False switches it
    ''' back to grEllipse.
    ''' </summary>
    Public Property Arc As Boolean
        Get
            Dim sStackCopy As String = String.Empty
            Try
                ' Assigning to the property name inside its own getter sets the return value; it
                ' does not call the setter.
                Arc = mbArc
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sStackCopy)
                ' Runs only when FilterNativeException accepted the exception. The getter then
                ' returns False, because no value was assigned before the failure.
                LogError(
                    ex,
                    Err.Number,
                    Err.Description,
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackCopy,
                    False)
            End Try
        End Get
        Set(value As Boolean)
            mbArc = value
            If mbArc Then
                mnGraphType = enuGraphType.enuGraphTypeArc
            Else
                mnGraphType = enuGraphType.enuGraphTypeEllipse
            End If
        End Set
    End Property


End Class
