Imports Mitetia.Pki.Identity.Pi2.Common

''' <summary>J24 client side: CWsClt's check of a res (the exchanges over HTTP: AspNet.Tests).</summary>
Public Class WsCltTests

    ''' <summary>
    ''' NS is the namespace that every res below declares and that cltWith sets as the client's
    ''' expected namespace.
    ''' </summary>
    Private Const NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/wsSc2Ip"

    ''' <summary>
    ''' CWsCltTest only overrides ExchangeComm to throw, so these tests run XmlCheck on a preset res
    ''' with no network exchange.
    ''' </summary>
    Private Class CWsCltTest
        Inherits CWsClt
        Public Overrides Function ExchangeComm(strReq As String, strUrl As String) As String
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' The expected version, id and function match the res texts below. The res goes into
    ''' m_strParamOut, which XmlCheck then checks.
    ''' </summary>
    Private Shared Function cltWith(strRes As String) As CWsCltTest
        Dim v As New CWsCltTest() With {.m_strNs = NS, .m_strVer = "0.1", .m_strId = "7", .m_strFunc = "fAuth"}
        v.m_strParamOut = strRes
        Return v
    End Function

    ''' <summary>
    ''' ERR formats one error element: {0} fills objectName and {1} fills descr, and src, ctxt and
    ''' detail are fixed at ip1, auth and d.
    ''' </summary>
    Private Const ERR As String = "<error><objectName>{0}</objectName><src>ip1</src><ctxt>auth</ctxt><descr>{1}</descr><detail>d</detail></error>"

    ' J24: a body shorter than its Content-Length fails the exchange instead of reading on forever
    <Fact>
    Public Sub Exchange2aByteFailsOnABodyShorterThanItsLength()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Threading.Tasks.Task.Run(Sub()
                                     Using c = l.AcceptTcpClient(), s = c.GetStream()
                                         Dim aByte(4095) As Byte
                                         s.Read(aByte, 0, aByte.Length)
                                         ' The server announces 100 body bytes, sends only 3 and
                                         ' closes, so the client meets the end of the stream
                                         ' early.
                                         aByte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 100" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "abc")
                                         s.Write(aByte, 0, aByte.Length)
                                     End Using
                                     l.Stop()
                                 End Sub)
        Dim vTask = Threading.Tasks.Task.Run(Function() New CHttp() With {.m_dwToMsec = 10000}.Exchange2aByte("", String.Format("http://127.0.0.1:{0}/", CType(l.LocalEndpoint, Net.IPEndPoint).Port)))
        ' The 20 s wait is twice the exchange's 10000 ms timeout, so a hang fails this assertion
        ' instead of blocking the run.
        Assert.True(CType(vTask, IAsyncResult).AsyncWaitHandle.WaitOne(20000), "the exchange ends")
        ' Task.Result wraps the failure in an AggregateException. The inner message compares the 3
        ' bytes read with the 100 expected.
        Assert.Equal("length read 3 differs from length expected 100", Assert.Throws(Of AggregateException)(Function() vTask.Result).InnerException.Message)
    End Sub

    <Fact>
    Public Sub XmlCheckRaisesTheFirstErrorOfTheRes()
        Dim v = cltWith("<res xmlns=""" & NS & """ version=""0.1"" id=""7"" func=""fAuth""><header host=""h""/><errors>" &
            String.Format(ERR, "err.auth.ticket", "missing artifacts") & String.Format(ERR, "err.gen", "second") & "</errors></res>")
        ' With two errors in the res, the thrown message is the first one's descr, and the first
        ' CError keeps that error's other fields.
        Assert.Equal("missing artifacts", Assert.Throws(Of Exception)(Sub() v.XmlCheck()).Message)
        Dim ce = DirectCast(v.m_vArrayListCError(0), CError)
        Assert.Equal({"err.auth.ticket", "ip1", "auth", "d"}, {ce.m_strObjectName, ce.m_strSrc, ce.m_strCtxt, ce.m_strDetail})
    End Sub

    <Fact>
    Public Sub XmlCheckAcceptsAMatchingResAndRefusesAnotherId()
        Dim strRes = "<res xmlns=""" & NS & """ version=""0.1"" id=""7"" func=""fAuth""><header host=""ip-host""/><param><ok/></param></res>"
        Dim v = cltWith(strRes)
        v.XmlCheck()
        ' On success m_vXmlElement holds the param element and m_strHost holds the header's host
        ' attribute.
        Assert.Equal("param", v.m_vXmlElement.LocalName)
        Assert.Equal("ip-host", v.m_strHost)
        ' With False, the default namespace declaration is dropped from the output, and a space
        ' remains where it stood.
        Assert.Equal("<param ><ok /></param>", CWs.XmlElemGetWithnoDefaultNs(v.m_vXmlElement, False))
        ' Only the id differs from the accepted res, which shows that the id is compared with
        ' m_strId.
        v = cltWith(strRes.Replace("id=""7""", "id=""8"""))
        Assert.Equal("bad id", Assert.Throws(Of Exception)(Sub() v.XmlCheck()).Message)
        ' Unparseable XML is reported as bad syntax.
        Assert.Equal("bad syntax", Assert.Throws(Of Exception)(Sub() cltWith("<res").XmlCheck()).Message)
    End Sub
End Class
