<ComClass("0BF84AF8-18AD-46BB-ADFE-6D6516F8D08B", "4C7F6597-07BC-4E92-88BC-8EDC7FEB6063", "64D062D5-0141-4BC2-A941-D5A9FDFF9261")>
Public Class CControlWorldGrid
    Inherits CControlBase

    Public Sub New()
        MyBase.New(IVTControls.enuControlTypes.enuControlsWorldGrid, IVTControls.enuTextureID.enuTextureWhiteSquare)
    End Sub

    ''' <summary>
    ''' Scale handle from Create3DIdentityScale, passed to EnableBuffer whenever the grid is drawn.
    ''' </summary>
    Private mlScale As Integer

    Public Overloads ReadOnly Property VTControls() As IVTControls
        Get
            Dim sNative As String = String.Empty
            Try
                VTControls = Me
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
    End Property

    Private Sub DrawWorldGrid()
        Dim nColumn As Integer
        Dim nColumnCount As Integer
        Dim fCellWidth As Single
        Dim fCellHeight As Single

        If mbVisible Then
            '// wir bereiten uns auf 3D-Rendering vor
            moPicture.EnableBuffer(mlBuffer, True, mlScale)

            fCellWidth = 150
            fCellHeight = 150

            '//creating the columns
            nColumnCount = CInt(Math.Floor(mfHeight / fCellHeight))

            For nColumn = 0 To nColumnCount
                moPicture.Line(0, mfX, mfY + nColumn * fCellHeight, mfX + mfWidth, mfY + nColumn * fCellHeight, mlForeColor)
            Next

            ' Vertical lines follow the same rule across the width.
            nColumnCount = CInt(Math.Floor(mfWidth / fCellWidth))

            For nColumn = 0 To nColumnCount
                moPicture.Line(0, mfX + nColumn * fCellWidth, mfY, mfX + nColumn * fCellWidth, mfY + mfHeight, mlForeColor)
            Next
        End If

        ' Cleared even when the grid is hidden, so showing it again requires something else to set
        ' mbDirty.
        mbDirty = False
    End Sub

    Friend Overrides Sub Initialize(ByVal oPicture As ZenveLor.IOTPicture)
        moPicture = oPicture

        mlBuffer = moPicture.CreateBuffer(Me, ZenveLor.enuZOrder.enuZOrderFront, "WorldGrid")
        mlScale = moPicture.Create3DIdentityScale()
        mbDirty = True
    End Sub

    Friend Overrides Sub Terminate()
        moPicture.DestroyBuffer(mlBuffer)
        mlBuffer = 0
        mlScale = 0
        moPicture = Nothing
    End Sub

    Friend Overrides Sub Draw(ByVal fX As Single, ByVal fY As Single, ByVal fWidth As Single, ByVal fHeight As Single)
        If mbDirty Then
            moPicture.ClearBuffer(mlBuffer)
            DrawWorldGrid()
        End If

        moPicture.DrawBuffer(mlBuffer)
    End Sub

    ''' <summary>
    ''' These empty handlers return the default False, so the grid claims no mouse input.
    ''' </summary>
    Friend Overrides Function MouseDown(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

    End Function

    Friend Overrides Function MouseMove(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

    End Function

    Friend Overrides Function MouseUp(ByVal nButton As ZenveLor.enuMouseButtons, ByVal nShift As ZenveLor.enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOriX As Single, ByVal fOriY As Single) As Boolean

    End Function

End Class
