Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Wraps a single HTTP call that sends a byte body with an optional token header, extra headers and
''' an item range, and returns the reply as a stream or as a string. It logs failures instead of
''' throwing them.
''' </summary>
Public Class clsRESTWebServiceIntegration
    'generic try call fucntion to bypass the SSL validation on self-signed certificate sites https://
    Dim _blnIgnoreSSLCertificateErrors As Boolean = False
    Dim _blnExpect100ContinueBehavior As Boolean = True


    ''' <summary>
    ''' Used by the two-argument overloads only; the other overloads take the URL, content type and
    ''' method as parameters.
    ''' </summary>
    Dim _URL As String = String.Empty
    Dim _contentType As String = String.Empty
    Dim _HTTPMethod As String = String.Empty
    ''' <summary>
    ''' Header name for the token. _sendRequestStream appends ": " to it in place, so after the
    ''' first call the property returns "Authorization: ".
    ''' </summary>
    Dim _OAuthAccessToken_KeyName As String = "Authorization"


    ''' <summary>
    ''' Chooses the clsErrorHandler action when a request fails: the EventLog_SendEmail action when
    ''' False, the EventLog action when True.
    ''' </summary>
    Dim _blnSuppressExceptionNotifications As Boolean = False
    ''' <summary>
    ''' Added to the failing exception's Data under the key "Additional Info: " before it is passed
    ''' to the error handler.
    ''' </summary>
    Dim _additionalExceptionInfo As String = String.Empty

    Public Sub New()
        'Blank Constructor
    End Sub

    ''' <summary>
    ''' Loads URL, content type, method and token header name from the named section of
    ''' clsConfigMgr. A blank token key keeps the "Authorization" default.
    ''' </summary>
    Public Sub New(ConfigSection As String)
        'Validate Configuration Section to pass Here
        Dim cfgMgr As New clsConfigMgr(ConfigSection)
        _URL = cfgMgr.GetProperty("URL", True)

        _contentType = cfgMgr.GetProperty("ContentType", True)
        _HTTPMethod = cfgMgr.GetProperty("HTTPMethod", True)

        Dim strOAuthAccessToken_KeyName As String = cfgMgr.GetProperty("OAuthAccessToken_KeyName", True)
        If Not String.IsNullOrWhiteSpace(strOAuthAccessToken_KeyName) Then
            _OAuthAccessToken_KeyName = strOAuthAccessToken_KeyName
        End If

        ' CBool throws on a missing or non-boolean value, so the catch falls back to False.
        ' Likewise, the next block falls back to True.
        Try
            _blnIgnoreSSLCertificateErrors = CBool(cfgMgr.GetProperty("IgnoreSSLCertificateErrors"))
        Catch ex As Exception
            _blnIgnoreSSLCertificateErrors = False
        End Try

        Try
            _blnExpect100ContinueBehavior = CBool(cfgMgr.GetProperty("Expect100ContinueBehavior"))
        Catch ex As Exception
            _blnExpect100ContinueBehavior = True
        End Try
    End Sub

    ''' <summary>
    ''' Leaves URL, content type and method empty, so callers must set those properties before using
    ''' the two-argument overloads; New Uri("") would throw.
    ''' </summary>
    Public Sub New(ignoreSSLCertificateErrors As Boolean, expect100ContinueBehavior As Boolean)
        _blnIgnoreSSLCertificateErrors = ignoreSSLCertificateErrors
        _blnExpect100ContinueBehavior = expect100ContinueBehavior
    End Sub

#Region "Properties"
    Property additionalExceptionInfo As String
        Get
            Return _additionalExceptionInfo
        End Get
        Set(strAdditionalExceptionInfo As String)
            _additionalExceptionInfo = strAdditionalExceptionInfo
        End Set
    End Property
    Property suppressExceptionNotifications As Boolean
        Get
            Return _blnSuppressExceptionNotifications
        End Get
        Set(blnSuppressExceptionNotifications As Boolean)
            _blnSuppressExceptionNotifications = blnSuppressExceptionNotifications
        End Set
    End Property

    Property ignoreSSLCertificateErrors As Boolean
        Get
            Return _blnIgnoreSSLCertificateErrors
        End Get
        Set(blnIgnoreSSLCertificateErrors As Boolean)
            _blnIgnoreSSLCertificateErrors = blnIgnoreSSLCertificateErrors
        End Set
    End Property
    Property expect100ContinueBehavior As Boolean
        Get
            Return _blnExpect100ContinueBehavior
        End Get
        Set(blnExpect100ContinueBehavior As Boolean)
            _blnExpect100ContinueBehavior = blnExpect100ContinueBehavior
        End Set
    End Property
    Property URL As String
        Get
            Return _URL
        End Get
        Set(URL As String)
            _URL = URL
        End Set
    End Property
    Property ContentType As String
        Get
            Return _contentType
        End Get
        Set(contentType As String)
            _contentType = contentType
        End Set
    End Property
    Property HTTPMethod As String
        Get
            Return _HTTPMethod
        End Get
        Set(HTTPMethod As String)
            _HTTPMethod = HTTPMethod
        End Set
    End Property
    Property OAuthAccessToken_KeyName As String
        Get
            Return _OAuthAccessToken_KeyName
        End Get
        Set(OAuthAccessToken_KeyName As String)
            _OAuthAccessToken_KeyName = OAuthAccessToken_KeyName
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Sends to the given Uri with no extra headers and no range. The result is Nothing when the
    ''' call fails.
    ''' </summary>
    Public Function sendRequest_Stream(ByRef uri As Uri, bodyDataByteArray As Byte(), contentType As String, HTTPMethod As String, OAuthAccessToken As String) As Stream
        Dim pPageRange As PageRange = Nothing
        Return _sendRequestStream(uri, bodyDataByteArray, contentType, HTTPMethod, OAuthAccessToken, Nothing, pPageRange)
    End Function

    Public Function sendRequest(ByRef uri As Uri, bodyDataByteArray As Byte(), contentType As String, HTTPMethod As String, OAuthAccessToken As String) As String
        Dim pPageRange As PageRange = Nothing
        Return _sendRequest(uri, bodyDataByteArray, contentType, HTTPMethod, OAuthAccessToken, Nothing, pPageRange)
    End Function

    ''' <summary>
    ''' Builds the request from the instance URL, ContentType and HTTPMethod, which must already be
    ''' set by the config constructor or the properties.
    ''' </summary>
    Public Function sendRequest_Stream(bodyData As String, OAuthAccessToken As String) As Stream
        Dim uri As New Uri(_URL)
        Dim bodyDataByteArray As Byte() = _byteArray(bodyData)
        Dim pPageRange As PageRange = Nothing
        Return _sendRequestStream(uri, bodyDataByteArray, _contentType, _HTTPMethod, OAuthAccessToken, Nothing, pPageRange)
    End Function

    Public Function sendRequest(bodyData As String, OAuthAccessToken As String) As String
        Dim uri As New Uri(_URL)
        Dim bodyDataByteArray As Byte() = _byteArray(bodyData)
        Dim pPageRange As PageRange = Nothing
        Return _sendRequest(uri, bodyDataByteArray, _contentType, _HTTPMethod, OAuthAccessToken, Nothing, pPageRange)
    End Function

    ''' <summary>
    ''' Encodes the body as UTF-8, for example "é" becomes 2 bytes. An empty string gives a
    ''' zero-length array, and a Nothing body throws on .Length.
    ''' </summary>
    Private Function _byteArray(bodyData As String) As Byte()
        Dim bodyDataBytes As Byte()
        If bodyData.Length = 0 Then
            bodyDataBytes = {}
        Else
            bodyDataBytes = System.Text.Encoding.UTF8.GetBytes(bodyData)
        End If
        Return bodyDataBytes
    End Function

    Public Function sendRequest_Stream(ByRef URL As String, bodyData As String, contentType As String, HTTPMethod As String, OAuthAccessToken As String) As Stream
        Dim uri As New Uri(URL)
        Dim bodyDataByteArray As Byte() = _byteArray(bodyData)

        Dim pPageRange As PageRange = Nothing
        Return _sendRequestStream(uri, bodyDataByteArray, contentType, HTTPMethod, OAuthAccessToken, Nothing, pPageRange)
    End Function

    Public Function sendRequest(ByRef URL As String, bodyData As String, contentType As String, HTTPMethod As String, OAuthAccessToken As String) As String
        Dim uri As New Uri(URL)
        Dim bodyDataByteArray As Byte() = _byteArray(bodyData)

        Dim pPageRange As PageRange = Nothing
        Return _sendRequest(uri, bodyDataByteArray, contentType, HTTPMethod, OAuthAccessToken, Nothing, pPageRange)
    End Function

    ''' <summary>
    ''' If the reply carries an Item-Range header, pPageRange is created when needed and filled from
    ''' it. Because it is ByRef, the caller sees the server's range and count afterwards.
    ''' </summary>
    Public Function sendRequest_Stream(ByRef URL As String, bodyData As String, contentType As String, HTTPMethod As String, OAuthAccessToken As String, HeaderDictionary As Dictionary(Of String, String), Optional ByRef pPageRange As PageRange = Nothing) As Stream
        Dim uri As New Uri(URL)
        Dim bodyDataByteArray As Byte() = _byteArray(bodyData)
        Return _sendRequestStream(uri, bodyDataByteArray, contentType, HTTPMethod, OAuthAccessToken, HeaderDictionary, pPageRange)
    End Function

    Public Function sendRequest(ByRef URL As String, bodyData As String, contentType As String, HTTPMethod As String, OAuthAccessToken As String, HeaderDictionary As Dictionary(Of String, String), Optional ByRef pPageRange As PageRange = Nothing) As String
        Dim uri As New Uri(URL)
        Dim bodyDataByteArray As Byte() = _byteArray(bodyData)
        Return _sendRequest(uri, bodyDataByteArray, contentType, HTTPMethod, OAuthAccessToken, HeaderDictionary, pPageRange)
    End Function

    ''' <summary>
    ''' Core sender used by every public overload. The caller owns the returned stream and should
    ''' close it. Any exception is logged and Nothing is returned.
    ''' </summary>
    Private Function _sendRequestStream(ByRef uri As Uri, bodyDataBytes As Byte(), contentType As String, method As String, OAuthAccessToken As String, Optional HeaderDictionary As Dictionary(Of String, String) = Nothing, Optional ByRef pPageRange As PageRange = Nothing) As Stream
        Dim strException As String = String.Empty
        Dim stream As Stream = Nothing

        Dim webResp As WebResponse
        Dim contentRangeString As String
        Try
            ' ServicePointManager settings are shared by the whole process, so each call
            ' overwrites the value that other code in the process sees.
            If _blnExpect100ContinueBehavior Then
                System.Net.ServicePointManager.Expect100Continue = True
            Else
                System.Net.ServicePointManager.Expect100Continue = False
            End If


            ' Allows TLS 1.0 and 1.2 only for connections opened after this point, again for the
            ' whole process.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls12


            Dim request As HttpWebRequest = HttpWebRequest.CreateHttp(uri)
            ' Set on this request only, so the ignore flag never reaches other connections.
            request.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf _SSLResult)

            ' Timeout is in milliseconds: 120000 is two minutes.
            request.Timeout = 120000


            request.ContentType = contentType 'application/xml


            ' Header name and value are joined as "Name: value", which the single-string
            ' Headers.Add parses. The check stops a second ": " from being appended on later
            ' calls.
            If Not _OAuthAccessToken_KeyName.EndsWith(": ") Then
                _OAuthAccessToken_KeyName = String.Format("{0}: ", _OAuthAccessToken_KeyName)
            End If

            ' An empty token sends no auth header. A Nothing token throws here and ends in the
            ' general catch.
            If OAuthAccessToken.Length > 0 Then
                request.Headers.Add(_OAuthAccessToken_KeyName & OAuthAccessToken)
            End If

            request.Method = method
            ' Set for every method, but the body bytes are written only for POST, PATCH and PUT.
            request.ContentLength = bodyDataBytes.Length

            ' Adds a Range header with the custom unit in Specifier, for example Specifier
            ' "items", 0 and 24 give "items=0-24".
            If Not IsNothing(pPageRange) Then
                request.AddRange(pPageRange.Specifier, pPageRange.LowRange, pPageRange.HighRange)
            End If

            If Not IsNothing(HeaderDictionary) Then
                For Each singleEntry In HeaderDictionary
                    request.Headers.Add(singleEntry.Key, singleEntry.Value)
                Next
            End If

            ' Comparison is case-insensitive. Any other verb, such as DELETE, sends no body even
            ' when bytes were given.
            If method.ToUpper() = "POST" Or method.ToUpper() = "PATCH" Or method.ToUpper() = "PUT" Then
                Using oStream As Stream = request.GetRequestStream()
                    oStream.Write(bodyDataBytes, 0, bodyDataBytes.Length)
                    oStream.Close()
                End Using
            End If

            webResp = request.GetResponse()
            ' A malformed Item-Range value can make ExtractItemString throw. That lands in the
            ' general catch, so the whole call returns Nothing even though the server replied.
            contentRangeString = webResp.Headers.Item("Item-Range")
            If Not String.IsNullOrWhiteSpace(contentRangeString) Then
                If IsNothing(pPageRange) Then
                    pPageRange = New PageRange
                End If
                pPageRange.ExtractItemString(contentRangeString)
            End If

            ' The stream keeps the response open until the caller closes it.
            stream = webResp.GetResponseStream()


        Catch ex As System.Net.WebException
            ' HTTP error statuses arrive here with a response. Its body, usually the server's
            ' error text, becomes the detail passed to the error handler.
            Dim exResp As WebResponse = ex.Response

            If Not IsNothing(exResp) Then
                Using sr As IO.Stream = exResp.GetResponseStream()
                    Dim s As New IO.StreamReader(sr)
                    strException = s.ReadToEnd()
                    s.Close()
                End Using
            Else
                ' With no response, as with DNS or TLS failures, the detail falls back to the
                ' inner exception's message, or stays empty.
                If ex.InnerException IsNot Nothing Then
                    strException = ex.InnerException.Message
                End If
            End If
            ex.Data.Add("Additional Info: ", _additionalExceptionInfo)
            Dim objError As New clsErrorHandler
            If _blnSuppressExceptionNotifications = False Then
                objError.ProcessError(clsErrorHandler.Action.EventLog_SendEmail, ex, strException)
            Else
                'Let's just log it to the event log.
                objError.ProcessError(clsErrorHandler.Action.EventLog, ex, strException)
            End If
            objError = Nothing
        Catch oException As System.Exception
            If oException.InnerException IsNot Nothing Then
                strException = oException.InnerException.Message
            End If
            oException.Data.Add("Additional Info: ", _additionalExceptionInfo)
            Dim objError As New clsErrorHandler
            If _blnSuppressExceptionNotifications = False Then
                objError.ProcessError(clsErrorHandler.Action.EventLog_SendEmail, oException, strException)
            Else
                'Let's just log it to the event log.
                objError.ProcessError(clsErrorHandler.Action.EventLog, oException, strException)
            End If
            objError = Nothing
        End Try
        ' Still Nothing after either catch, since the assignment comes only after GetResponse
        ' succeeds.
        Return stream

    End Function

    Private Function _sendRequest(ByRef uri As Uri, bodyDataBytes As Byte(), contentType As String, method As String, OAuthAccessToken As String, Optional HeaderDictionary As Dictionary(Of String, String) = Nothing, Optional ByRef pPageRange As PageRange = Nothing) As String
        ' A failed request or read returns Nothing, as the stream version does; "" is an empty reply.
        Dim strResults As String = Nothing
        ' All sending, header handling and range updates happen in the stream version. This method
        ' only turns the stream into text.
        Dim stream As Stream = _sendRequestStream(uri, bodyDataBytes, contentType, method, OAuthAccessToken, HeaderDictionary, pPageRange)
        Try
            If Not IsNothing(stream) Then
                ' StreamReader defaults to UTF-8 with byte-order-mark detection. Closing the
                ' reader also closes the response stream.
                Using sr As StreamReader = New StreamReader(stream)
                    strResults = sr.ReadToEnd()
                    sr.Close()
                    stream.Close()
                End Using
            End If
        Catch oException As System.Exception

        End Try
        Return strResults
    End Function

    ''' <summary>
    ''' Certificate check attached to each request. With the ignore flag set, every certificate is
    ''' accepted. Otherwise a handshake passes only when the policy errors are None.
    ''' </summary>
    Private Function _SSLResult(ByVal sender As Object, ByVal c As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        If _blnIgnoreSSLCertificateErrors Then
            Return True
        End If

        If sslPolicyErrors <> SslPolicyErrors.None Then
            Return False
        End If

        Return True
    End Function


End Class


''' <summary>
''' Range of items requested through the Range header and, after a reply, the range and total
''' reported by the server's Item-Range header.
''' </summary>
Public Class PageRange
    ''' <summary>
    ''' Sent as the range unit but never changed by ExtractItemString.
    ''' </summary>
    Public Specifier As String
    Public LowRange As Integer
    Public HighRange As Integer
    Public ItemCount As Integer
    Sub New()

    End Sub
    ''' <summary>
    ''' Parses a value such as "items 0-24/100": text up to the first space is skipped, then low,
    ''' high and count are read. That gives LowRange 0, HighRange 24 and ItemCount 100.
    ''' </summary>
    Sub ExtractItemString(ItemRange As String)
        Dim strLowRange As String = String.Empty
        Dim strHighRange As String = String.Empty
        Dim strItemCount As String = String.Empty
        ' The parser moves through the states start, low, high and count in order, each triggered
        ' by the first space, the "-" and the "/".
        Dim strState As String = "start"
        For i As Integer = 0 To (Len(ItemRange) - 1)
            Select Case strState
                Case "start"
                    Select Case ItemRange.Chars(i)
                        Case " " 'starting white space
                            strState = "low"
                    End Select
                Case "low"
                    Select Case ItemRange.Chars(i)
                        ' "*" means no items. Low and high become 0 and the loop stops, so
                        ' ItemCount is 0 whatever follows the "*".
                        Case "*"
                            LowRange = 0 'beginning of the dataset
                            HighRange = 0
                            strItemCount = "0"
                            Exit For
                        Case "-"
                            strState = "high"
                            ' The value is converted before the "-" is appended, so the trailing
                            ' separator never reaches CInt. The same holds for the "/" in the high
                            ' state.
                            LowRange = CInt(strLowRange)
                    End Select
                    strLowRange += ItemRange.Chars(i)
                Case "high"
                    Select Case ItemRange.Chars(i)
                        Case "/"
                            strState = "count"
                            HighRange = CInt(strHighRange)
                    End Select
                    strHighRange += ItemRange.Chars(i)
                Case "count"
                    strItemCount += ItemRange.Chars(i)
            End Select
        Next i
        ' If no space or "/" was seen, strItemCount is still empty and CInt("") throws
        ' InvalidCastException. The sender catches and logs that.
        ItemCount = CInt(strItemCount)
    End Sub
End Class
