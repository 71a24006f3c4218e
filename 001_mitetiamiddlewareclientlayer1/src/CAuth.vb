' Keeps the client's authentication state in two places: a local copy (m_vCAuthPersist, stamped by
' m_dtLoc) and a shared store reached through CGlobal.m_gCGlobal.mmfGet/mmfSet. The store holds
' the state as JSON, and the text "void" marks it as empty. [set] collects office data and cookies
' from a CWsIdp, writes them to the store and stamps the local copy. fGet uses the local copy for
' up to 30 seconds, then reloads it from the store, checks its IP endpoint and can copy the stored
' cookies back into the client. Every entry point takes SyncLock on CGlobal.m_gCGlobal, and
' callers only get the cookie-free copy from CAuthPersist.fCtx.
Imports System.Net

Friend Class CAuthCtx
    ''' <summary>
    ''' location in Windows registry (HKEY_CURRENT_USER)
    ''' </summary>
    Friend Const STR_REG As String = "HKEY_CURRENT_USER\SOFTWARE\Mitetia\pki\identity\pi2\sc\mwNew"

    ''' <summary>
    ''' Time the local copy was last loaded or stored. After cleanLoc it is Nothing
    ''' (DateTime.MinValue), so the age test in fGet fails and the next call reloads.
    ''' </summary>
    Friend m_dtLoc As DateTime
    Friend m_vCAuthPersist As New CAuthPersist

    ''' <summary>
    ''' Clears both the local copy and the shared store, so every later fGet throws "empty store"
    ''' until [set] runs again.
    ''' </summary>
    Public Sub clean()
        SyncLock CGlobal.m_gCGlobal
            Me.cleanLoc()
            Me.cleanStore()
        End SyncLock
    End Sub

    Public Sub cleanLoc()
        Me.m_dtLoc = Nothing
        ' CAuthPersist.clean leaves m_strIpUrl and m_strIpHelloUrl in place, so fGet can still
        ' compare the stored endpoint against the last known one after this call.
        Me.m_vCAuthPersist.clean()
    End Sub

    Public Sub cleanStore()
        CGlobal.m_gCGlobal.lock(Sub()
                                    ' fGet looks for this exact sentinel to recognise a cleared
                                    ' store.
                                    CGlobal.m_gCGlobal.mmfSet("void")
                                End Sub)
    End Sub

    Public Function fGet(ByVal vCWsIdp As CWsIdp, ByVal bCookieUpd As Boolean, ByVal bResfreshed As Boolean) As CAuthPersist

        SyncLock CGlobal.m_gCGlobal
            Dim strAuth = ""
            Dim vCAuthPersist As CAuthPersist
            Dim vCookieCollection = New CookieCollection

            If bResfreshed Then vCWsIdp.urlRefresh()


            ' The local copy is used only if it has cookies and is under 30 s old. Stored at
            ' 10:00:00, a call at 10:00:20 uses the cache, while a call at 10:00:31 reloads.
            If (Me.m_vCAuthPersist.m_vListCookie IsNot Nothing) AndAlso (Now - Me.m_dtLoc).TotalSeconds < 30 Then

            Else
                ' file cache expired
                CGlobal.log.Write(NameOf(CAuthCtx) + "::" + NameOf(fGet), "", $"[{vCWsIdp.m_strGuid}]B store.get reason=cache.{If(Me.m_vCAuthPersist.m_vListCookie Is Nothing, "empty", $"expired dtLoc={Me.m_dtLoc:yyyyMMdd_HHmmssfff}")}")
                ' Auth fields are dropped before reading, so if anything below throws, the local
                ' copy stays empty and the next call tries the store again.
                Me.cleanLoc()
                CGlobal.m_gCGlobal.lock(Sub()
                                            strAuth = CGlobal.m_gCGlobal.mmfGet
                                        End Sub)

                If strAuth = "void" Then
                    Throw New Exception("not authenticated - empty store")
                End If
                vCAuthPersist = Newtonsoft.Json.JsonConvert.DeserializeObject(Of CAuthPersist)(strAuth)

                ' The stored state is accepted only if it was written for the same IP endpoint
                ' this process currently knows.
                If (vCAuthPersist.m_strIpUrl = Me.m_vCAuthPersist.m_strIpUrl) Then
                    Me.m_vCAuthPersist = vCAuthPersist
                Else
                    If bResfreshed Then
                        Me.clean()
                        Throw New Exception("not authenticated - mismatched store")
                    Else
                        ' The endpoint is read again from the registry, in case it changed under a
                        ' refresh. If the registry value now equals the stored endpoint, the store
                        ' is accepted; otherwise local and shared state are wiped.
                        Me.m_vCAuthPersist.url(vCWsIdp.m_strGuid, $"mismatched store")
                        If (vCAuthPersist.m_strIpUrl = Me.m_vCAuthPersist.m_strIpUrl) Then
                            ' ok, not guid reset, mismatch was due to refresh - no clean(), continue....
                            Me.m_vCAuthPersist = vCAuthPersist
                        Else
                            Me.clean()
                            Throw New Exception("not authenticated - mismatched store")
                        End If
                    End If
                End If

                Me.m_dtLoc = Now

                CGlobal.log.Write(NameOf(CAuthCtx) + "::" + NameOf(fGet), "", $"[{vCWsIdp.m_strGuid}]E store.get dtLoc={Me.m_dtLoc:yyyyMMdd_HHmmssfff}  {m_vCAuthPersist}")
            End If

            If bCookieUpd Then
                For Each vCookie In Me.m_vCAuthPersist.m_vListCookie
                    vCookieCollection.Add(vCookie)
                Next
                ' A new container replaces the old one, so the client sends exactly the stored
                ' cookies, bound to its own URL.
                vCWsIdp.m_vCWsCltSc2Ip.m_vCHttp.m_vCookieContainer = New CookieContainer()
                vCWsIdp.m_vCWsCltSc2Ip.m_vCHttp.m_vCookieContainer.Add(New Uri(vCWsIdp.m_vCWsCltSc2Ip.m_strUrl), vCookieCollection)
            End If


            ' The caller gets a new object without cookies, endpoints or store time, so the cached
            ' state cannot be changed through it.
            Return Me.m_vCAuthPersist.fCtx()
        End SyncLock
    End Function

    Public Sub [set](ByVal vCWsIdp As CWsIdp, ByVal strAuthType As String, ByVal strAuthId As String, ByVal strDescr As String)
        SyncLock CGlobal.m_gCGlobal
            CGlobal.log.Write(NameOf(CAuthCtx) + "::" + NameOf(fGet), "", $"[{vCWsIdp.m_strGuid}]B store.set")
            ' This fills m_aastrOSoUsr with office, suboffice and user triples, which the loop
            ' below turns into XML.
            vCWsIdp.m_vCWsCltSc2Ip.fOfficesSubOfficeSpGet("PI2/SP/Mitetia/Pi2/Ws")
            Me.m_vCAuthPersist.m_straOso = "<offices>"
            Dim strOffice = ""
            For Each pair In vCWsIdp.m_vCWsCltSc2Ip.m_aastrOSoUsr
                ' Only consecutive rows with the same office share one office element. For
                ' example, rows (A,s1,u1),(A,s2,u2),(B,s3,u3) give office A with s1 and s2, then
                ' office B with s3.
                If pair(0) <> strOffice Then
                    If strOffice <> "" Then
                        Me.m_vCAuthPersist.m_straOso += "</suboffices></office>"
                    End If
                    ' Escaping keeps quotes, ampersands or angle brackets in names from breaking
                    ' the attribute markup.
                    Me.m_vCAuthPersist.m_straOso += $"<office name=""{System.Security.SecurityElement.Escape(pair(0))}""><suboffices>"
                End If
                Me.m_vCAuthPersist.m_straOso += $"<suboffice name=""{System.Security.SecurityElement.Escape(pair(1))}""><usrs><usr name=""{System.Security.SecurityElement.Escape(pair(2))}""/></usrs></suboffice>"
                If strOffice = "" Then
                    ' This runs while no office name has been seen yet, so the first row's triple
                    ' is saved as office/suboffice/user under STR_REG.
                    My.Computer.Registry.SetValue(CAuthCtx.STR_REG, "oSo", $"{pair(0)}/{pair(1)}/{pair(2)}")
                End If
                strOffice = pair(0)
            Next
            If strOffice <> "" Then
                Me.m_vCAuthPersist.m_straOso += "</suboffices></office>"
            End If
            Me.m_vCAuthPersist.m_straOso += "</offices>"
            Me.m_vCAuthPersist.m_strAuthType = strAuthType
            Me.m_vCAuthPersist.m_strAuthId = strAuthId
            Me.m_vCAuthPersist.m_strAuthDescr = strDescr
            Me.m_vCAuthPersist.m_dtStore = Now

            Me.m_vCAuthPersist.m_vListCookie = New List(Of System.Net.Cookie)
            ' The cookies the client's container holds for its URL are captured, so fGet can later
            ' restore them into another client.
            For Each vCookie In vCWsIdp.m_vCWsCltSc2Ip.m_vCHttp.m_vCookieContainer.GetCookies(New Uri(vCWsIdp.m_vCWsCltSc2Ip.m_strUrl))
                Me.m_vCAuthPersist.m_vListCookie.Add(vCookie)
            Next

            CGlobal.m_gCGlobal.lock(Sub()
                                        CGlobal.m_gCGlobal.mmfSet(Newtonsoft.Json.JsonConvert.SerializeObject(Me.m_vCAuthPersist))
                                    End Sub)

            ' Stamping after the write means a fGet within the next 30 s uses the local copy
            ' without reading the store.
            Me.m_dtLoc = Now

            CGlobal.log.Write(NameOf(CAuthCtx) + "::" + NameOf(fGet), "", $"[{vCWsIdp.m_strGuid}]E store.set")
        End SyncLock
    End Sub
End Class

''' <summary>
''' Travels as JSON through the shared store, so its public properties define the stored format.
''' </summary>
Public Class CAuthPersist

    Public Property m_strIpUrl As String
    Public Property m_strIpHelloUrl As String
    Public Property m_strAuthType As String
    Public Property m_strAuthId As String
    Public Property m_strAuthDescr As String
    Public Property m_straOso As String
    Public Property m_dtStore As DateTime
    Public Property m_vListCookie As List(Of Cookie)

    ''' <summary>
    ''' Gives the JSON deserializer in CAuthCtx.fGet a parameterless constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The endpoint fields are left untouched, so CAuthCtx.fGet can still compare a reloaded store
    ''' against them.
    ''' </summary>
    Public Sub clean()
        Me.m_strAuthType = ""
        Me.m_strAuthId = ""
        Me.m_strAuthDescr = ""
        Me.m_straOso = Nothing
        Me.m_dtStore = Nothing
        Me.m_vListCookie = Nothing
    End Sub

    Public Function fCtx() As CAuthPersist
        Dim vCAuthPersist = New CAuthPersist()
        vCAuthPersist.m_strAuthType = Me.m_strAuthType
        vCAuthPersist.m_strAuthId = Me.m_strAuthId
        vCAuthPersist.m_strAuthDescr = Me.m_strAuthDescr
        vCAuthPersist.m_straOso = Me.m_straOso
        Return vCAuthPersist
    End Function

    ''' <summary>
    ''' Reloads both endpoints from the machine registry. If the main endpoint changed while cookies
    ''' are held, the global local cache is dropped so cookies for the old endpoint are not reused.
    ''' </summary>
    Public Sub url(ByVal strGuid As String, ByVal strReason As String)

        SyncLock CGlobal.m_gCGlobal
            CGlobal.log.Write(NameOf(CAuthPersist) + "::" + NameOf(url), "", $"[{strGuid}]B {strReason}")
            Dim strIpUrl = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Mitetia\Middleware\Server\Engine\AuthProxy", "IP_Url", ""))
            If strIpUrl <> Me.m_strIpUrl Then
                If Me.m_vListCookie IsNot Nothing Then
                    ' protection
                    CGlobal.authCtx.cleanLoc()
                End If
            End If
            Me.m_strIpUrl = strIpUrl
            Me.m_strIpHelloUrl = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Mitetia\Middleware\Server\Engine\AuthProxy", "IP_Url_ClientAuth", "")
            CGlobal.log.Write(NameOf(CAuthPersist) + "::" + NameOf(url), "", $"[{strGuid}]E wsEp=[{Me.m_strIpUrl}] helloEp=[{Me.m_strIpHelloUrl}]")
            ' An empty value for either endpoint throws, but only after both values have been
            ' stored and logged.
            If (Me.m_strIpUrl = "" Or Me.m_strIpHelloUrl = "") Then
                Throw New Exception("some ip EPs are empty")
            End If

        End SyncLock
    End Sub

    Public Overrides Function ToString() As String
        ' Used in the store.get log line, which prints the endpoint and the auth fields but not
        ' the cookies.
        Return $"store=[dt={Me.m_dtStore:yyyyMMdd_HHmmssfff} ep={Me.m_strIpUrl} authType={Me.m_strAuthType} authId={Me.m_strAuthId} aOso={Me.m_straOso}]"
    End Function

End Class
