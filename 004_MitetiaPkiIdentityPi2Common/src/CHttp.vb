' Sends one HTTP request and returns the reply as a stream, a byte array or a UTF-8 string for the
' web service clients. Exchange2Stream does the work. It closes the response kept from the
' previous call, then builds the request with cookies, user agent, proxy, client certificate and
' timeout. It posts the body if there is one and accepts only status 200 or 201. Exchange and
' Exchange2aByte read that stream to the end and close it, while m_vHttpWebResponse stays open
' until the next call. Process-wide state is set once by the first constructor: the TLS protocol
' set, the assembly version and snapshots of the default and system proxies.
Imports System.Net
Imports System.Text

Public Class CHttp

    '******************************************* propri/shared
    Public Shared m_gbTlsInit As Boolean
    ''' <summary>
    ''' Assembly version, read once and sent in every User-Agent header as
    ''' mitetiaPkiIdentityPi2Common/version.
    ''' </summary>
    Public Shared m_gstrVer As String
    ''' <summary>
    ''' When set, it replaces the request's proxy after WebRequestProcess has run, so it overrides
    ''' any proxy the hook chose.
    ''' </summary>
    Public Shared m_gWebProxy As WebProxy
    'default web Proxy
    Public Shared m_gIWebProxyDef As IWebProxy
    'system web Proxy
    Public Shared m_gIWebProxySys As IWebProxy
    'instance only default
    Public Shared m_gvCHttp As New CHttp()
    '******************************************* propri/public
    Public m_bAutoRedirect As Boolean
    ''' <summary>
    ''' After a call that sent a body, holds the UTF-8 bytes that went out.
    ''' </summary>
    Public m_aByte As Byte()
    ''' <summary>
    ''' Request timeout in milliseconds, copied to HttpWebRequest.Timeout on every call.
    ''' </summary>
    Public m_dwToMsec As Integer
    Public m_strContentType As String
    ''' <summary>
    ''' Verb used only when a body is sent, with empty meaning POST; without a body no verb is set,
    ''' so HttpWebRequest's default GET is used.
    ''' </summary>
    Public m_strVerb As String
    ''' <summary>
    ''' Raw Cookie header value, sent only when m_vCookieContainer is Nothing.
    ''' </summary>
    Public m_strSession As String
    ''' <summary>
    ''' Text of the server's error reply from the last failed call, or empty.
    ''' </summary>
    Public m_strEx As String
    ''' <summary>
    ''' Reused by Exchange for the response text and cleared at each call, so whoever shares this
    ''' builder must copy its content before calling.
    ''' </summary>
    Public m_vStringBuilder As StringBuilder
    Public m_vHttpWebResponse As HttpWebResponse
    Public m_vX509Certificate As System.Security.Cryptography.X509Certificates.X509Certificate
    ''' <summary>
    ''' One container per instance, so cookies set by the server persist across calls made through
    ''' the same instance.
    ''' </summary>
    Public m_vCookieContainer As CookieContainer

    Sub New()
        'recupera mversione and dll se necessario
        If m_gstrVer = "" Then
            m_gstrVer = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString
        End If
        ' Tested before the lock is taken; the block only assigns values, so a second run just
        ' stores the same values again.
        If m_gbTlsInit = False Then
            SyncLock GetType(CHttp)
                ' Applies to every HTTPS connection in the process, not only to requests made by
                ' this class.
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
                'default webproxy
                m_gIWebProxyDef = WebRequest.DefaultWebProxy
                'sistema webproxy
                m_gIWebProxySys = WebRequest.GetSystemWebProxy
                m_gbTlsInit = True
            End SyncLock
        End If
        ' Defaults are UTF-8 XML bodies and redirects followed automatically.
        m_strContentType = "text/xml;charset=utf-8"
        m_bAutoRedirect = True
        m_vCookieContainer = New CookieContainer()
    End Sub

    '*** le pstream locali vengono chiuse 
    '*** La vHttpWebResponse globale viene chiusa con la proxima richiesta you or you call explcitally m_vHttpWebResponse.Close()
    '*** se necessario setta m_byteTx
    '*** in caso di eccezione non mantiene aperta alcuna strema
    Public Function Exchange2aByte(ByVal strReq As String, ByVal strUrl As String) As Byte()
        Dim apbyte() As Byte
        Dim dw, dwLen As Integer
        Dim vStreamRx As IO.Stream = Nothing
        Dim vMemoryStream As IO.MemoryStream = Nothing
        Try
            vStreamRx = Exchange2Stream(strReq, strUrl)
            ' ContentLength is -1 when the server declared no length; that case and an empty body
            ' take the buffered branch instead of an exact allocation.
            If (m_vHttpWebResponse.ContentLength > 0) Then
                ' Upper bound is length minus one, e.g. a length of 10 gives an array indexed 0 to
                ' 9.
                ReDim apbyte(CInt(m_vHttpWebResponse.ContentLength - 1))
                dwLen = CInt(m_vHttpWebResponse.ContentLength)
                ' Read may return fewer bytes than asked, so the loop keeps reading until the
                ' declared length is reached.
                ' A Read of 0 is the end of the stream: a shorter body fails the check below.
                While (dw < dwLen)
                    Dim dwRead As Integer = vStreamRx.Read(apbyte, dw, dwLen - dw)
                    If (dwRead <= 0) Then Exit While
                    dw += dwRead
                End While
                If (dw <> m_vHttpWebResponse.ContentLength) Then
                    Throw New Exception(String.Format("length read {0} differs from length expected {1}", dw, m_vHttpWebResponse.ContentLength))
                End If
            Else
                ' Without a usable length, 64 KiB chunks are copied into a MemoryStream until Read
                ' returns 0; an empty body yields an empty array.
                vMemoryStream = New IO.MemoryStream
                Dim apbBuf(65535) As Byte
                Do
                    dw = vStreamRx.Read(apbBuf, 0, apbBuf.Length)
                    If (dw <= 0) Then Exit Do
                    vMemoryStream.Write(apbBuf, 0, dw)
                Loop
                apbyte = vMemoryStream.ToArray()
            End If
        Finally
            ' Runs on success and on failure, so neither stream stays open; the response object
            ' itself is closed by the next Exchange2Stream.
            If (vMemoryStream IsNot Nothing) Then vMemoryStream.Close()
            If (vStreamRx IsNot Nothing) Then vStreamRx.Close()
        End Try
        Return apbyte
    End Function

    '*** le pstream locali vengono chiuse 
    '*** La vHttpWebResponse globale viene chiusa con la proxima richiesta
    '*** se necessario setta m_byteTx
    '*** in caso di eccezione non mantiene aperta alcuna strema
    Public Function Exchange2Stream(ByVal strReq As String, ByVal strUrl As String) As IO.Stream
        Dim i As Integer
        Dim strMsg, strProxy As String
        Dim vStream As IO.Stream = Nothing
        Dim vHttpWebRequest As HttpWebRequest = Nothing
        ' Cleared first so m_strEx only ever describes this call.
        m_strEx = ""
        Try
            ' Closing the previous response here means a stream returned by the previous call must
            ' already be consumed.
            If (m_vHttpWebResponse IsNot Nothing) Then m_vHttpWebResponse.Close()
            m_vHttpWebResponse = Nothing
            'crea host richiesta with client certificate
            vHttpWebRequest = DirectCast(WebRequest.Create(strUrl), System.Net.HttpWebRequest)
            vHttpWebRequest.AllowAutoRedirect = m_bAutoRedirect
            ' The constructor always creates a container, so cookies go through it and
            ' m_strSession is ignored; the raw header is used only when a caller sets the
            ' container to Nothing.
            If (m_vCookieContainer IsNot Nothing) Then
                vHttpWebRequest.CookieContainer = m_vCookieContainer
            Else
                'legge session cookie
                If (m_strSession <> "") Then
                    vHttpWebRequest.Headers.Add("Cookie", m_strSession)
                End If
            End If
            ' Every request identifies itself with the assembly version read in the constructor.
            vHttpWebRequest.UserAgent = String.Format("mitetiaPkiIdentityPi2Common/{0}", m_gstrVer)
            ' Subclass hook, called before the shared proxy, client certificate and timeout are
            ' applied.
            WebRequestProcess(vHttpWebRequest)
            If (m_gWebProxy IsNot Nothing) Then
                vHttpWebRequest.Proxy = m_gWebProxy
            End If
            'logging ProxyInstance
            strProxy = ""
            ' Builds a log text such as "INST:x DEF:y SYS:z", where each value is the address that
            ' proxy gives for strUrl, or NONE when the proxy is Nothing.
            For i = 0 To 2
                Dim vIWebProxy As IWebProxy = Nothing
                Select Case (i)
                    Case 0 : vIWebProxy = vHttpWebRequest.Proxy
                    Case 1 : vIWebProxy = m_gIWebProxyDef
                    Case 2 : vIWebProxy = m_gIWebProxySys
                End Select
                If (vIWebProxy IsNot Nothing) Then
                    strMsg = vIWebProxy.GetProxy(New Uri(strUrl)).ToString
                Else
                    strMsg = "NONE"
                End If
                strProxy &= String.Format("{0}:{1} ", IIf(i = 0, "INST", IIf(i = 1, "DEF", "SYS")), strMsg)
            Next
            Mitetia.Logging.bfLogging.Write("CHttp::Exchange2Stream", "", String.Format("url={0} PROXY={1}", strUrl, strProxy))
            ' The certificate is offered for TLS client authentication when set; the Sc2Ip
            ' authentication callback can fill it.
            If (m_vX509Certificate IsNot Nothing) Then vHttpWebRequest.ClientCertificates.Add(m_vX509Certificate)
            vHttpWebRequest.Timeout = m_dwToMsec
            ' A body is written only for a non-empty request, so an empty strReq makes a plain
            ' request with no content.
            If (strReq.Length > 0) Then
                vHttpWebRequest.Method = IIf(m_strVerb = "", "POST", m_strVerb)
                vHttpWebRequest.ContentType = m_strContentType
                m_aByte = Encoding.UTF8.GetBytes(strReq)
                vHttpWebRequest.ContentLength = m_aByte.Length
                vStream = vHttpWebRequest.GetRequestStream()
                vStream.Write(m_aByte, 0, m_aByte.Length)
                vStream.Flush()
                vStream.Close()
                vStream = Nothing
            End If
            'crea host response
            m_vHttpWebResponse = DirectCast(vHttpWebRequest.GetResponse, System.Net.HttpWebResponse)
            'check response
            If (m_vHttpWebResponse Is Nothing OrElse (m_vHttpWebResponse.StatusCode <> HttpStatusCode.OK And
                m_vHttpWebResponse.StatusCode <> HttpStatusCode.Created)) Then
                ' GetResponse itself throws a WebException for error statuses, which the Catch
                ' handles; this branch sees the other statuses outside 200 and 201, such as 302
                ' when redirects are turned off.
                If (m_vHttpWebResponse Is Nothing) Then
                    Throw New Exception("no HTTP response received")
                Else
                    strMsg = m_vHttpWebResponse.StatusDescription
                    ' For a 302 the redirect target from Location is reported instead of the
                    ' status text.
                    If (m_vHttpWebResponse.StatusCode = HttpStatusCode.Found) Then
                        strMsg = m_vHttpWebResponse.Headers.Item("Location")
                    End If
                    Throw New Exception(String.Format("HTTP ERROR: Server={0} -- code={1} -- Msg={2}", m_vHttpWebResponse.Server, m_vHttpWebResponse.StatusCode, strMsg))
                End If
            End If
            ' The caller owns this stream and must close it; the response stays in
            ' m_vHttpWebResponse.
            Return m_vHttpWebResponse.GetResponseStream
        Catch ex As Exception
            ' Stores the server's error text in m_strEx, then logs and rethrows the original
            ' exception unchanged.
            Exchange2StreamEx(ex)
            Mitetia.Logging.bfLogging.Write("CHttp::Exchange2Stream", "{e}", String.Format("EXCEPTION {0}", CMisc.gEx2Str(ex, 0)))
            Throw
        Finally
            If (vStream IsNot Nothing) Then vStream.Close()
            If (vHttpWebRequest IsNot Nothing) Then vHttpWebRequest = Nothing
        End Try
    End Function

    'in ex place exchange error output from server
    Public Sub Exchange2StreamEx(ByVal ex As Exception)
        Dim vStream As IO.Stream = Nothing
        Dim vStreamReader As IO.StreamReader = Nothing
        Dim vWebException As WebException
        Dim vHttpWebResponse As HttpWebResponse = Nothing
        Try
            ' Only a WebException carrying an HTTP response has a reply to read; any other failure
            ' leaves m_strEx empty.
            If (Not TypeOf (ex) Is WebException) Then Exit Sub
            vWebException = DirectCast(ex, WebException)
            vHttpWebResponse = DirectCast(vWebException.Response, HttpWebResponse)
            If (vHttpWebResponse Is Nothing) Then Exit Sub
            vStream = vHttpWebResponse.GetResponseStream
            'read to the xml response
            Dim sb As StringBuilder = New StringBuilder(1024)
            sb.Length = 0
            ' The reply is decoded as UTF-8 whatever charset the server declared.
            vStreamReader = New IO.StreamReader(vStream, System.Text.Encoding.UTF8)
            sb.Append(vStreamReader.ReadToEnd)
            m_strEx = sb.ToString
        Finally
            If (vStream IsNot Nothing) Then vStream.Close()
            If (vStreamReader IsNot Nothing) Then vStreamReader.Close()
        End Try
    End Sub

    '*** METODO COMPATIBILE 1.1
    '*** le pstream locali vengono chiuse 
    '*** La vHttpWebResponse globale viene chiusa con la proxima richiesta you or you call explcitally m_vHttpWebResponse.Close()
    '*** se necessario setta m_byteTx
    '*** in caso di eccezione non mantiene aperta alcuna strema
    Public Function Exchange(ByVal strReq As String, ByVal strUrl As String) As String
        Dim vStream As IO.Stream = Nothing
        Dim vStreamReader As IO.StreamReader = Nothing
        Try
            vStream = Exchange2Stream(strReq, strUrl)
            ' Created on first use and emptied each call, so the returned string holds only this
            ' reply.
            If (m_vStringBuilder Is Nothing) Then m_vStringBuilder = New StringBuilder(4096)
            m_vStringBuilder.Length = 0
            ' Decoded as UTF-8 regardless of the response's declared charset.
            vStreamReader = New IO.StreamReader(vStream, Encoding.UTF8)
            m_vStringBuilder.Append(vStreamReader.ReadToEnd)
            Return m_vStringBuilder.ToString
        Finally
            If (vStream IsNot Nothing) Then vStream.Close()
            If (vStreamReader IsNot Nothing) Then vStreamReader.Close()
        End Try
    End Function

    'user overridable
    Public Overridable Sub WebRequestProcess(ByVal vHttpWebRequest As HttpWebRequest) : End Sub
End Class
