' Small HTTP client for several request styles: a text GET through a polled WebClient, a form POST
' through HttpWebRequest with chained async callbacks, synchronous and asynchronous file
' downloads, and a HEAD query for file size. ReadURL and PostData both use msResponse as their
' completion signal. Nothing means the request is still pending, and every callback path ends by
' assigning it, using "" on failure. Because both methods reset and poll that one field,
' overlapping calls on one instance would interfere. mbErrorsOccurred accumulates failures across
' calls and is exposed as ConnectionError. Cookies in moCookies persist across PostData calls
' until ClearCookies replaces the container.
Imports System.ComponentModel
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Web
Imports System.Text
Imports System.Threading
Imports System.Threading.Thread

Public Class CInet
	Implements IDisposable

	''' <summary>
	''' Per-request state passed as AsyncState from BeginGetResponse to GetResponseCallback and then
	''' through each BeginRead to ReadResponseCallback.
	''' </summary>
	Private Class CRequestState
		Private Const BUFFER_SIZE As Integer = 1024
		Private moRequestData As StringBuilder
		''' <summary>
		''' The VB bound makes indices 0 to BUFFER_SIZE; each read asks for at most BUFFER_SIZE
		''' bytes starting at index 0.
		''' </summary>
		Private mabReadBuffer() As Byte = New Byte(BUFFER_SIZE) {}
		Private moWebRequest As WebRequest = Nothing
		Private moWebResponse As WebResponse
		Private moResponseStream As Stream = Nothing
		''' <summary>
		''' One Decoder is kept for the whole response, so a UTF-8 character split across two reads
		''' is carried over and decoded whole.
		''' </summary>
		Private moDecoder As System.Text.Decoder = Encoding.UTF8.GetDecoder()

		Public Sub New()
			moRequestData = New StringBuilder("")
		End Sub

		Public Property WebRequest() As WebRequest
			Get
				Return Me.moWebRequest
			End Get
			Set(value As WebRequest)
				Me.moWebRequest = value
			End Set
		End Property

		Public Property WebResponse() As WebResponse
			Get
				Return Me.moWebResponse
			End Get
			Set(value As WebResponse)
				Me.moWebResponse = value
			End Set
		End Property

		Public Property ResponseStream() As Stream
			Get
				Return Me.moResponseStream
			End Get
			Set(value As Stream)
				Me.moResponseStream = value
			End Set
		End Property

		Public Property ReadBuffer() As Byte()
			Get
				Return Me.mabReadBuffer
			End Get
			Set(value As Byte())
				Me.mabReadBuffer = value
			End Set
		End Property

		Public Property RequestData() As StringBuilder
			Get
				Return Me.moRequestData
			End Get
			Set(value As StringBuilder)
				Me.moRequestData = value
			End Set
		End Property

		Public ReadOnly Property BufferSize() As Integer
			Get
				Return BUFFER_SIZE
			End Get
		End Property

		''' <summary>
		''' Always 0, because each chunk is decoded before the next read refills the buffer from the
		''' start.
		''' </summary>
		Public ReadOnly Property Offset() As Integer
			Get
				Return 0
			End Get
		End Property

		Public ReadOnly Property TextDecoder() As System.Text.Decoder
			Get
				Return Me.moDecoder
			End Get
		End Property
	End Class

	''' <summary>
	''' Raised by PostData on the calling thread at each stage.
	''' </summary>
	Public Event StatusUpdate(sMsg As String)

	''' <summary>
	''' Container used by every PostData request; it lives until ClearCookies swaps in a new one.
	''' </summary>
	Private moCookies As CookieContainer
	''' <summary>
	''' Nothing while a request is pending; callbacks set it to the body or "", which ends the
	''' caller's wait loop.
	''' </summary>
	Private msResponse As String
	''' <summary>
	''' Stored by PostData so SubmitRequestCallback can build the body from it.
	''' </summary>
	Private mcolParamValues As Collections.Specialized.NameValueCollection
	''' <summary>
	''' Reset at the start of PostData and set in the Finally of each request callback.
	''' </summary>
	Private moResetEvent As ManualResetEvent
	''' <summary>
	''' Sticky failure flag; no request method clears it, only the ConnectionError setter.
	''' </summary>
	Private mbErrorsOccurred As Boolean
	''' <summary>
	''' Per-call error flag for ReadURL, set only by DownloadStringAsyncCallback.
	''' </summary>
	Private mbReadError As Boolean
	Private mnTimeout As Integer
	Private mbEncoding As Boolean
	Private mbDisableDSLCertificate As Boolean
	''' <summary>
	''' Swapped into the process-wide ServicePointManager callback during ReadURL when
	''' DisableDSLCertificate is True.
	''' </summary>
	Private sslFailureCallback As RemoteCertificateValidationCallback

	''' <summary>nTimeout: seconds a request may take; bEncoding: URL-encode the posted values.</summary>
	Public Sub New(ByVal nTimeout As Integer, ByVal bEncoding As Boolean)
		mnTimeout = nTimeout
		mbEncoding = bEncoding
		moCookies = New CookieContainer()
		moResetEvent = New ManualResetEvent(False)
	End Sub

	''' <summary>
	''' Drops references only; PostData cannot be used afterwards because moResetEvent is then
	''' Nothing.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose
		Dim sMethod As String = String.Empty
		Try
			moCookies = Nothing
			moResetEvent = Nothing
			mcolParamValues = Nothing
			GC.SuppressFinalize(Me)
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Sub

	Public Function ReadURL(sURL As String, ByRef bError As Boolean) As String
		Dim sMethod As String = String.Empty
		Try
			Dim dNow As Date
			Dim nTimeout As Integer
			Dim wc As WebClient = New WebClient()
			dNow = Now()
			' The larger of the instance and global timeouts wins; for example, 10 and 30 give 30
			' seconds.
			nTimeout = Math.Max(Me.mnTimeout, gnInternetTimeout)
			' Both flags must be cleared first, since msResponse being Nothing is the wait
			' condition.
			msResponse = Nothing
			mbReadError = False
			AddHandler wc.DownloadStringCompleted, AddressOf DownloadStringAsyncCallback
			' The validation callback is static and process-wide, so it is installed only for this
			' call, and the Finally sets it back to Nothing.
			If mbDisableDSLCertificate Then
				ServicePointManager.ServerCertificateValidationCallback = sslFailureCallback
			End If
			Try
				Try
					wc.DownloadStringAsync(New Uri(sURL))
					' Polls every 10 ms and pumps messages with DoEvents. Once the time is
					' exceeded, CancelAsync makes the completion callback run with Cancelled,
					' which sets msResponse to "". A timeout therefore returns "" with bError
					' still False.
					Do While (msResponse Is Nothing)
						Application.DoEvents()
						Sleep(10)
						If (TimeSpan.FromSeconds(nTimeout) < DateTime.Now.Subtract(dNow)) Then
							wc.CancelAsync()
						End If
					Loop
					bError = mbReadError
				Catch ex As Exception
					' A failure to start, such as a malformed URI, leaves msResponse Nothing; it
					' becomes "" below.
					Log("ReadURL failed: " + ex.Message + vbCrLf + "Error URL=" + sURL)
					bError = True
				End Try
			Finally
				If mbDisableDSLCertificate Then
					ServicePointManager.ServerCertificateValidationCallback = Nothing
				End If
			End Try
			wc.Dispose()
			RemoveHandler wc.DownloadStringCompleted, AddressOf DownloadStringAsyncCallback
			If (msResponse Is Nothing) Then
				msResponse = ""
			End If
			Return msResponse
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Function

	''' <summary>
	''' Every branch assigns msResponse to end ReadURL's loop; only a real download error sets the
	''' error flags, and cancellation does not.
	''' </summary>
	Private Sub DownloadStringAsyncCallback(sender As Object, e As DownloadStringCompletedEventArgs)
		Dim sMethod As String = String.Empty
		Try
			If e.Cancelled Then
				msResponse = ""
				Return
			End If
			If (e.Error IsNot Nothing) Then
				mbReadError = True
				mbErrorsOccurred = True
				msResponse = ""
				Return
			End If
			If (e.Result Is Nothing) Then
				msResponse = ""
			Else
				msResponse = e.Result
			End If
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, True)
		End Try
	End Sub

	''' <summary>
	''' Builds a form POST and writes its body synchronously before requesting the response
	''' asynchronously. The response is then read by the GetResponseCallback and
	''' ReadResponseCallback chain, while ResponseTimeoutCallback aborts it after mnTimeout seconds.
	''' </summary>
	Public Function PostData(sURL As String, colParamValues As Collections.Specialized.NameValueCollection) As String
		Dim sMethod As String = String.Empty
		Try
			Dim oURL As Uri
			Dim oWebRequest As HttpWebRequest
			Dim oState As CRequestState
			Dim oResult As IAsyncResult

			Try
				oURL = New Uri(sURL)
				oState = New CRequestState()
				msResponse = Nothing
				moResetEvent.Reset()

				RaiseEvent StatusUpdate("Setting up Request.")
				mcolParamValues = colParamValues
				oWebRequest = DirectCast(HttpWebRequest.Create(oURL), HttpWebRequest)
				oWebRequest.CookieContainer = moCookies
				oWebRequest.Method = "POST"
				oWebRequest.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"
				oWebRequest.ContentType = "application/x-www-form-urlencoded"

				RaiseEvent StatusUpdate("Sending Request.")
				oState.WebRequest = oWebRequest
				' Called directly here rather than as an async callback; it writes and closes the
				' body, then sets moResetEvent.
				SubmitRequestCallback(oWebRequest.GetRequestStream())

				RaiseEvent StatusUpdate("Updating Cookies.")
				' This runs before the response is requested, so it sees only cookies already in
				' the container for this URL.
				UpdateCookies(oURL, oWebRequest.CookieContainer.GetCookies(oURL))

				RaiseEvent StatusUpdate("Receiving Response.")
				oResult = oWebRequest.BeginGetResponse(New AsyncCallback(AddressOf GetResponseCallback), oState)
				' If the handle is not signalled within the timeout (for example, 30 gives 30000
				' ms), ResponseTimeoutCallback runs once with bTimedOut True.
				ThreadPool.RegisterWaitForSingleObject(oResult.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf ResponseTimeoutCallback), oWebRequest, (mnTimeout * 1000), True)

				' SubmitRequestCallback has already set the event, so WaitOne returns at once; the
				' real wait is the msResponse poll below.
				moResetEvent.WaitOne()
				While msResponse Is Nothing
					Application.DoEvents()
					Sleep(1)
				End While

				If (oState.WebResponse IsNot Nothing) Then
					oState.WebResponse.Close()
				End If

				RaiseEvent StatusUpdate("Response Received.")

				Return msResponse
			Catch ex As Exception
				msResponse = ""
				mbErrorsOccurred = True
				If Not TypeOf ex Is WebException Then
					Throw ex
				End If
				Return ""
			End Try
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Function

	''' <summary>
	''' With encoding, each pair becomes UrlEncode(key)=UrlEncode(value) joined by "&amp;", with no
	''' trailing "&amp;". For example, a="x y", b="1" gives "a=x+y&amp;b=1". Without encoding, keys
	''' are ignored and the values are concatenated as given.
	''' </summary>
	Private Sub SubmitRequestCallback(oPostStream As Stream)
		Try
			Dim abRequestData() As Byte
			Dim sRequestData As String
			Dim nParamIndex As Integer

			Try

				sRequestData = ""

				If mcolParamValues IsNot Nothing Then
					If mbEncoding Then
						For nParamIndex = 0 To mcolParamValues.Count - 1
							If nParamIndex < (mcolParamValues.Count - 1) Then
								sRequestData += BuildParam(mcolParamValues.GetKey(nParamIndex), mcolParamValues.Item(nParamIndex), False)
							Else
								sRequestData += BuildParam(mcolParamValues.GetKey(nParamIndex), mcolParamValues.Item(nParamIndex), True)
							End If
						Next
					Else
						For nParamIndex = 0 To mcolParamValues.Count - 1
							sRequestData += mcolParamValues.Item(nParamIndex)
						Next
					End If
				End If

				' Encoding.ASCII turns any non-ASCII character into "?"; encoded output is already
				' ASCII.
				abRequestData = Encoding.ASCII.GetBytes(sRequestData)

				oPostStream.Write(abRequestData, 0, sRequestData.Length)

				' Closing the request stream completes the body before BeginGetResponse is called.
				oPostStream.Close()
			Catch ex As Exception
				msResponse = ""
				mbErrorsOccurred = True
				If Not TypeOf ex Is WebException Then
					Throw ex
				End If
			End Try
		Finally
			If moResetEvent IsNot Nothing Then
				moResetEvent.Set()
			End If
		End Try
	End Sub

	''' <summary>
	''' Runs on a pool thread. EndGetResponse throws a WebException for an HTTP error or after
	''' Abort, and the "" assignment then ends PostData's poll. On success it starts the first read
	''' of the body.
	''' </summary>
	Private Sub GetResponseCallback(oResult As IAsyncResult)
		Try
			Dim oWebRequest As HttpWebRequest

			Try
				Dim oState As CRequestState = DirectCast(oResult.AsyncState, CRequestState)

				oWebRequest = DirectCast(oState.WebRequest, HttpWebRequest)

				oState.WebResponse = DirectCast(oWebRequest.EndGetResponse(oResult), HttpWebResponse)

				Dim oStream As Stream = oState.WebResponse.GetResponseStream()

				oState.ResponseStream = oStream

				Dim oAsyncRead As IAsyncResult = oStream.BeginRead(oState.ReadBuffer, 0, 1024, New AsyncCallback(AddressOf ReadResponseCallback), oState)
			Catch ex As Exception
				msResponse = ""
				mbErrorsOccurred = True
				If Not TypeOf ex Is WebException Then
					Log("GetResponseCallback failed: " + ex.Message)
				End If
			End Try
		Finally
			If moResetEvent IsNot Nothing Then
				moResetEvent.Set()
			End If
		End Try
	End Sub

	''' <summary>
	''' Decodes each chunk, appends it, and chains the next read. A read of 0 bytes marks the end,
	''' and only then is the full text published. For example, a 2500-byte body might arrive as
	''' 1024, 1024, 452 and then 0 bytes.
	''' </summary>
	Private Sub ReadResponseCallback(oResult As IAsyncResult)
		Try
			Try
				Dim oState As CRequestState = DirectCast(oResult.AsyncState, CRequestState)

				Dim oStream As Stream = oState.ResponseStream

				Dim nCount As Integer = oStream.EndRead(oResult)

				If (nCount > 0) Then
					' GetCharCount only measures, without advancing the decoder; GetChars then
					' consumes the bytes and keeps any incomplete trailing character for the next
					' chunk.
					Dim achChars(oState.TextDecoder.GetCharCount(oState.ReadBuffer, 0, nCount) - 1) As Char
					oState.TextDecoder.GetChars(oState.ReadBuffer, 0, nCount, achChars, 0)
					oState.RequestData.Append(achChars)

					Dim oAsyncRead As IAsyncResult = oStream.BeginRead(oState.ReadBuffer, oState.Offset, oState.BufferSize, New AsyncCallback(AddressOf ReadResponseCallback), oState)
				Else
					If (oState.RequestData.Length > 0) Then
						msResponse = oState.RequestData.ToString()
					Else
						msResponse = ""
					End If

					' Only the stream is closed here; PostData closes the WebResponse after its
					' wait.
					oStream.Close()
				End If
			Catch ex As Exception
				msResponse = ""
				mbErrorsOccurred = True
				If Not TypeOf ex Is WebException Then
					Log("ReadResponseCallback failed: " + ex.Message)
				End If
			End Try
		Finally
			If moResetEvent IsNot Nothing Then
				moResetEvent.Set()
			End If
		End Try
	End Sub

	''' <summary>
	''' Ignores the signalled case. On a timeout, msResponse is set to "" before Abort, so PostData
	''' returns "" immediately and the aborted request's callbacks then fail with a WebException.
	''' </summary>
	Private Sub ResponseTimeoutCallback(oState As Object, bTimedOut As Boolean)
		If (bTimedOut) Then
			Dim oWebRequest As HttpWebRequest = DirectCast(oState, HttpWebRequest)
			If (Not oWebRequest Is Nothing) Then
				msResponse = ""
				oWebRequest.Abort()
			End If
		End If
	End Sub

	''' <summary>
	''' bLast suppresses the trailing "&amp;" on the final pair.
	''' </summary>
	Private Function BuildParam(sParamName As String, sParamValue As String, bLast As Boolean) As String
		Return HttpUtility.UrlEncode(sParamName) & "=" & HttpUtility.UrlEncode(sParamValue) & CStr(IIf(bLast = False, "&", ""))
	End Function

	Public Shared Function UrlEncode(sUrl As String) As String
		Dim sMethod As String = String.Empty
		Try
			Return HttpUtility.UrlEncode(sUrl)
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try

	End Function

	''' <summary>
	''' Affects only later PostData calls; earlier requests keep the old container.
	''' </summary>
	Public Sub ClearCookies()
		Dim sMethod As String = String.Empty
		Try
			moCookies = New CookieContainer()
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Sub

	Private Sub UpdateCookies(oURI As Uri, colCookies As CookieCollection)
		Dim colAllCookies As CookieCollection = moCookies.GetCookies(oURI)
		For Each oCookie As Cookie In colCookies
			colAllCookies.Add(oCookie)
		Next
	End Sub

	''' <summary>
	''' Consulted only by ReadURL.
	''' </summary>
	Public Property DisableDSLCertificate() As Boolean
		Get
			Dim sMethod As String = String.Empty
			Try
				Return mbDisableDSLCertificate
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
			End Try
		End Get
		Set(value As Boolean)
			mbDisableDSLCertificate = value
		End Set
	End Property

	''' <summary>
	''' Stays True after any failure until the caller sets it back to False.
	''' </summary>
	Public Property ConnectionError() As Boolean
		Get
			Dim sMethod As String = String.Empty
			Try
				Return mbErrorsOccurred
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
			End Try
		End Get
		Set(value As Boolean)
			mbErrorsOccurred = value
		End Set
	End Property

	''' <summary>
	''' In seconds. PostData uses it as is, while ReadURL takes the larger of it and the global
	''' timeout.
	''' </summary>
	Public Property ConnectionTimeout() As Integer
		Get
			Dim sMethod As String = String.Empty
			Try
				Return mnTimeout
			Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
			End Try
		End Get
		Set(value As Integer)
			mnTimeout = value
		End Set
	End Property

	''' <summary>
	''' Synchronous download. Any WebException, not only a missing file, sets bNotFound True and
	''' returns False. bNotFound is never set to False here, so the caller must initialise it.
	''' </summary>
	Public Function FileDownLoad(sFileURL As String, sLocalFile As String, ByRef bNotFound As Boolean) As Boolean
		Dim sMethod As String = String.Empty
		Try
			Dim oWeb As WebClient

			oWeb = New WebClient()
			Try
				oWeb.DownloadFile(sFileURL, sLocalFile)
				Return True
			Catch ex As Exception
				mbErrorsOccurred = True
				If Not TypeOf ex Is WebException Then
					Throw ex
				End If
				bNotFound = True
				Return False
			Finally
				oWeb.Dispose()
			End Try
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Function

	''' <summary>
	''' The caller owns the returned WebClient: it stays alive with both handlers attached, so it
	''' can be cancelled and must be disposed by the caller.
	''' </summary>
	Public Function FileDownloadAsync(sFileURL As String, sLocalFile As String, oUserData As Object, oProgressDelegate As DownloadProgressChangedEventHandler, oCompletedDelegate As AsyncCompletedEventHandler) As WebClient
		' Create a new WebClient instance.
		Dim oWeb As WebClient = New WebClient()
		Try
			AddHandler oWeb.DownloadFileCompleted, oCompletedDelegate
			AddHandler oWeb.DownloadProgressChanged, oProgressDelegate
			oWeb.DownloadFileAsync(New Uri(sFileURL), sLocalFile, oUserData)
			Return oWeb
		Catch ex As Exception
			mbErrorsOccurred = True
			' Rethrows with the original stack after recording the failure flag.
			Throw
		End Try
	End Function

	''' <summary>
	''' Sends a HEAD request with the timeout in milliseconds, for example 15 becomes 15000. It
	''' returns Content-Length, or -1 when the header is absent or not a number. If GetResponse
	''' fails and LogError handles it, the function returns 0.
	''' </summary>
	Public Shared Function RemoteFileSize(sURL As String, nTimeout As Integer) As Long
		Dim sMethod As String = String.Empty
		Try
			Dim lFileSize As Long = 0
			Dim oWebRequest As WebRequest = WebRequest.Create(sURL)
			oWebRequest.Method = "HEAD"
			oWebRequest.Timeout = nTimeout * 1000

			Dim oWebResponse As WebResponse = oWebRequest.GetResponse()
			Try
				If Long.TryParse(oWebResponse.Headers.Get("Content-Length"), lFileSize) Then
					Return lFileSize
				Else
					Return -1
				End If
			Finally
				oWebResponse.Close()
			End Try
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sMethod, False)
		End Try
	End Function

End Class
