' Converts between .NET drawing objects (Image, Cursor, Font) and their OLE counterparts
' (IPicture, IPictureDisp, IFont, IFontDisp). Each public shared function creates a short-lived
' CAxHost in a Using block, calls its matching method and returns the result; the nested CAxHost
' derives from AxHost only to reach AxHost's protected shared conversion helpers. Exceptions
' accepted by FilterNativeException are logged and the function then returns Nothing, while the
' two IPictureDisp conversions from a cursor or an image first fall back to an empty StdPicture on
' an ExternalException. No state is kept between calls.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Class COleConvertor

#Region "IPicturedispFromPicture"
    <CLSCompliant(False)> _
    Public Shared Function IPictureDispFromPicture(ByVal oImage As System.Drawing.Image) As stdole.IPictureDisp

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            ' The result is taken before the host is disposed, so the returned picture does not
            ' depend on the host staying alive. The host is disposed even if the conversion throws.
            Using o As New CAxHost
                Dim oResult As stdole.IPictureDisp = o.IPictureDispFromPicture(oImage)
                IPictureDispFromPicture = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "IPictureDispFromCursor"
    ''' <summary>
    ''' CAxHost.IPictureDispFromCursor turns an ExternalException into an empty picture itself, so
    ''' only other exceptions reach the catch below.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function IPictureDispFromCursor(ByVal oCursor As System.Windows.Forms.Cursor) As stdole.IPictureDisp

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As stdole.IPictureDisp = o.IPictureDispFromCursor(oCursor)
                IPictureDispFromCursor = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "IPictureFromPicture"
    ''' <summary>
    ''' Unlike IPictureDispFromPicture, the CAxHost method has no ExternalException handler, so a
    ''' failed conversion reaches this catch and, if the filter accepts it, the function returns
    ''' Nothing instead of an empty picture.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function IPictureFromPicture(ByVal oImage As System.Drawing.Image) As stdole.IPicture

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As stdole.IPicture = o.IPictureFromPicture(oImage)
                IPictureFromPicture = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "PictureFromIPictureDisp"
    ''' <summary>
    ''' Both functions that return an Image hand the OLE picture to AxHost.GetPictureFromIPicture; a
    ''' failure is logged here and yields Nothing when the filter catches it.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function PictureFromIPictureDisp(ByVal oPicture As stdole.IPictureDisp) As System.Drawing.Image

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As System.Drawing.Image = o.PictureFromIPictureDisp(oPicture)
                PictureFromIPictureDisp = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "PictureFromIPicture"
    <CLSCompliant(False)> _
    Public Shared Function PictureFromIPicture(ByVal oPicture As stdole.IPicture) As System.Drawing.Image

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As System.Drawing.Image = o.PictureFromIPicture(oPicture)
                PictureFromIPicture = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "FontFromIFontDisp"
    ''' <summary>
    ''' The font wrappers have no inner handler in CAxHost: any exception goes straight to the
    ''' filtered catch, and a caught one makes the function return Nothing.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Shared Function FontFromIFontDisp(ByVal oIFont As stdole.IFontDisp) As Font

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As Font = o.FontFromIFontDisp(oIFont)
                FontFromIFontDisp = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "FontFromIFont"
    <CLSCompliant(False)> _
    Public Shared Function FontFromIFont(ByVal oIFont As stdole.IFont) As Font

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As Font = o.FontFromIFont(oIFont)
                FontFromIFont = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "IFontDispFromFont"
    <CLSCompliant(False)> _
    Public Shared Function IFontDispFromFont(ByVal oFont As Font) As stdole.IFontDisp

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As stdole.IFontDisp = o.IFontDispFromFont(oFont)
                IFontDispFromFont = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "IFontFromFont"
    <CLSCompliant(False)> _
    Public Shared Function IFontFromFont(ByVal oFont As Font) As stdole.IFont

        Dim sOleConvertor As String
        sOleConvertor = String.Empty

        Try
            Using o As New CAxHost
                Dim oResult As stdole.IFont = o.IFontFromFont(oFont)
                IFontFromFont = oResult
            End Using

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sOleConvertor)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sOleConvertor, False)
        End Try

    End Function
#End Region

#Region "CAxHost declaration"
    ''' <summary>
    ''' AxHost's picture and font conversion helpers are Protected Shared, so they can only be
    ''' called from a derived class; this Friend class exposes them as public instance methods to
    ''' the wrappers above.
    ''' </summary>
    Friend Class CAxHost
        Inherits AxHost

        ''' <summary>
        ''' AxHost's constructor needs a class id string; these instances serve only to reach the
        ''' inherited shared helpers.
        ''' </summary>
        Public Sub New()
            MyBase.New("00000000-0000-0000-0000-000000000000")
        End Sub

        Public Function IPictureDispFromCursor(ByVal oCursor As Cursor) As stdole.IPictureDisp
            ' An ExternalException from the cursor conversion yields a new, empty StdPicture, so
            ' callers receive an object instead of an exception. Mono has no OLE pictures (the
            ' conversion is not implemented): the cursor's own handle stands in, so the form that
            ' takes the picture shows the plain cursor.
            Try
                ' GetIPictureFromCursor returns Object; DirectCast needs that object to implement
                ' IPictureDisp, and an InvalidCastException is caught by neither handler here, so
                ' it goes to the wrapper's filtered catch.
                Return DirectCast(AxHost.GetIPictureFromCursor(oCursor), stdole.IPictureDisp)
            Catch ex As ExternalException
                ' Creates a new COM StdPicture and views it through IPictureDisp.
                Return DirectCast(New stdole.StdPicture, stdole.IPictureDisp)
            Catch ex As NotImplementedException
                ' The cursor size is scaled from pixels at 96 per inch to units of 2540 per inch
                ' with integer division: a 32 by 32 cursor becomes 846 by 846.
                Return New OleAut.StdPicture(oCursor.Handle.ToInt32(), OleAut.StdPicture.PictureTypeIcon, oCursor.Size.Width * 2540 \ 96, oCursor.Size.Height * 2540 \ 96)
            End Try
        End Function

        Public Function IPictureDispFromPicture(ByVal oImage As Image) As stdole.IPictureDisp
            Try
                ' Same ExternalException fallback as the cursor version, but a
                ' NotImplementedException here is not handled and reaches the wrapper's catch.
                Return DirectCast(AxHost.GetIPictureDispFromPicture(oImage), stdole.IPictureDisp)
            Catch ex As ExternalException
                Return DirectCast(New stdole.StdPicture, stdole.IPictureDisp)
            End Try
        End Function

        Public Function IPictureFromPicture(ByVal oImage As Image) As stdole.IPicture
            Return DirectCast(AxHost.GetIPictureFromPicture(oImage), stdole.IPicture)
        End Function

        Public Function PictureFromIPictureDisp(ByVal oImage As stdole.IPictureDisp) As Image
            ' DirectCast to Object only widens the reference to match the helper's Object
            ' parameter; both picture-to-Image methods call the same helper with the object they
            ' receive.
            Return AxHost.GetPictureFromIPicture(DirectCast(oImage, Object))
        End Function

        Public Function PictureFromIPicture(ByVal oImage As stdole.IPicture) As Image
            Return AxHost.GetPictureFromIPicture(DirectCast(oImage, Object))
        End Function


        Public Function IFontDispFromFont(ByVal oFont As Font) As stdole.IFontDisp
            ' AxHost's Object result is cast to the requested interface; a result lacking it
            ' raises InvalidCastException, which propagates to the wrapper's catch.
            Return DirectCast(AxHost.GetIFontDispFromFont(oFont), stdole.IFontDisp)
        End Function

        Public Function IFontFromFont(ByVal oFont As Font) As stdole.IFont
            Return DirectCast(AxHost.GetIFontFromFont(oFont), stdole.IFont)
        End Function

        Public Function FontFromIFontDisp(ByVal oIFont As stdole.IFontDisp) As Font
            ' Both font-from-OLE methods pass the interface reference as Object to the matching
            ' AxHost helper.
            Return AxHost.GetFontFromIFontDisp(DirectCast(oIFont, Object))
        End Function

        Public Function FontFromIFont(ByVal oIFont As stdole.IFont) As Font
            Return AxHost.GetFontFromIFont(DirectCast(oIFont, Object))
        End Function

    End Class
#End Region

End Class
