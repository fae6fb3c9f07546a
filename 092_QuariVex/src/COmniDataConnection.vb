' Wraps one CDistributionConn for use by the pool. Initialize creates the underlying connection
' and keeps the user name. Connect drops any open link and opens a fresh one to a randomly chosen
' distribution server. Connected and Disconnect both cope with a Connection that was never
' created. Initialize must run before Connect, because Connect calls Connection.Connect with no
' Nothing check. Each member catches only exceptions for which FilterNativeException returns True
' and logs them, and any other exception passes on to the caller.
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports System
Imports System.Runtime.InteropServices

Public Class COmniDataConnection
	''' <summary>
	''' COmniDataConnectionPool sets and clears this flag so the same connection is not handed out
	''' while it is being claimed or reconnected, and this class never reads it.
	''' </summary>
	Public Property Busy As Boolean
	Public Property Connection As CDistributionConn

       Private msUser As String

       Public ReadOnly Property Connected As Boolean
           Get
               Dim lsError As String = String.Empty

               Try

                   ' Reports False instead of throwing when Initialize has not yet created the
                   ' underlying connection.
                   If Me.Connection Is Nothing Then
                       Connected = False
                   Else
                       Connected = Me.Connection.Connected
                   End If

               Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
                   LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
               End Try

           End Get
       End Property

	Public Sub Initialize(ByVal sUser As String, ByVal sPassword As String, ByVal nTimeout As Integer, ByVal nRetries As Integer, ByVal nLoginRetries As Integer)
		Dim lsError As String = String.Empty

		Try

               Me.Connection = New CDistributionConn
               msUser = sUser

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
		End Try
	End Sub

	Public Function Connect() As Boolean
		Dim lsError As String = String.Empty

           Dim success As Boolean
           Dim cookie As Integer
           Dim nPort As Integer
           Dim sServerAddress As String

           Try

               ' Closing first means each call starts a new session, even when the previous one is
               ' still open.
               Disconnect()

               GetDistributionServer(sServerAddress, nPort, cookie)

               ' If anything above throws and is caught here, success keeps its default of False,
               ' so the caller sees a failed connect.
               success = Me.Connection.Connect(sServerAddress, nPort, modCommDataFeed.enuDataMode.enuEODSymbol, msUser, TimeSpan.FromSeconds(30), cookie, False)

           Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
           End Try

           Return success
       End Function

       Public Sub Disconnect()
           Dim lsError As String = String.Empty
           Try
               If Me.Connection IsNot Nothing Then
                   If Me.Connection.Connected Then
                       Me.Connection.Disconnect(False)
                   End If
               End If
           Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), lsError)
               LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & lsError, False)
           End Try
       End Sub

       Private Sub GetDistributionServer(ByRef sServerAddress As String, ByRef nPort As Integer, ByRef nCookie As Integer)

           Dim loODD As CEODNSData = CType(goOmniDataDownload, CEODNSData)

           ' With no servers listed this throws instead of returning an unset address, and the
           ' exception goes to Connect's handler.
           If loODD.NumDistributionServers = 0 Then
               Throw New Exception("OmniData distribution server not available.")
           End If

           ' The seed is the current millisecond (0 to 999), so calls whose times share that
           ' millisecond value pick the same server. The upper bound of Next is exclusive, so with
           ' 3 servers the index is 0, 1 or 2.
           Dim rdmObj As New Random(System.DateTime.UtcNow.Millisecond)
           Dim nRandomIndex As Integer = rdmObj.Next(0, loODD.NumDistributionServers)
           loODD.GetDistributionServer(nRandomIndex, sServerAddress, nPort, nCookie)

       End Sub
   End Class
