''' <summary>
''' Example of 002: creates its COM-visible classes and calls them against the running engine
''' (global server 127.0.0.1:10219, session server on the port given as argument, 10220 by default).
''' CConn.gInit reads the engine's configuration through the registry value fnConfig.
''' Usage: mono mitetia.webSocket.client.example.exe [sessionPort]
''' </summary>
Module moduleExample

    Sub say(strWhat As String, f As Func(Of String))
        Try
            Console.WriteLine("{0}: {1}", strWhat, f())
        Catch ex As Exception
            Console.WriteLine("{0}: {1} {2}", strWhat, ex.GetType.Name, ex.Message)
        End Try
    End Sub

    Function req(strNs As String, strFunc As String, strParam As String) As String
        Return String.Format("<req xmlns=""http://www.mitetia.com/pki/identity/pi2/{0}"" version=""0.1"" id=""1"" func=""{1}"" dt=""{2:yyyy-MM-ddTHH:mm:ssZ}""><header host=""example""/><param>{3}</param></req>",
                             strNs, strFunc, DateTime.UtcNow, strParam)
    End Function

    Sub Main(args As String())
        Dim iPortSess As Integer = If(args.Length > 0, CInt(args(0)), 10220)
        Dim vconnGen As New connGen With {.iPort = 10219, .iTo = 5000}
        say("connGen np(*)", Function() vconnGen.np("*"))
        vconnGen.iPort = CInt(vconnGen.np("np:mitetia.example.managed"))
        say("connGen dispatcher (np:mitetia.example.managed)", Function() vconnGen.exchange("<req xmlns=""mitetia/example/managed"" version=""0.1"" id=""1"" func=""f""><header host=""example""/><param>abc</param></req>"))
        vconnGen.iPort = 10219
        say("connGen global fTcpPortGet", Function() vconnGen.exchange(req("local/asweb/glob/gen", "fTcpPortGet", "")))
        vconnGen.iPort = iPortSess
        say("connGen session fNodeCreate", Function() vconnGen.exchange(req("local/asweb/sess/msg", "fNodeCreate", "<info urn=""example.node""/>")))

        ' The session classes ask the global server for the session port (fTcpPortGet), which
        ' Mono cannot answer (SessionId 0): as they stand, their first call fails with that error.
        Dim vconnMsgA As New connMsg, vconnMsgB As New connMsg
        say("connMsg wsDump (port from the global server)", Function() vconnMsgA.wsDump("example"))
        ' For the run only: the session server's port into CConnSess's shared port.
        GetType(connMsg).Assembly.GetType("mitetia.webSocket.client.CConnSess").GetField("m_gTcpPort",
            Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, iPortSess)
        AddHandler vconnMsgA.push, Sub(str) Console.WriteLine("connMsg push: {0}", str)
        Dim strGuidUrn As String = vconnMsgA.wsSubscribeOn("example")
        say("connMsg wsPost (second object)", Function() vconnMsgB.wsPost("example.node", "hello"))
        Threading.Thread.Sleep(500)
        say("connMsg wsDump", Function() vconnMsgA.wsDump("example"))
        say("connMsg wsSubscribeOff", Function() vconnMsgA.wsSubscribeOff(strGuidUrn))

        Dim vconnMsgCloud As New connMsgCloud With {.iPort = iPortSess}
        say("connMsgCloud exchange", Function() vconnMsgCloud.exchange(req("cloud/global/msg", "fSubscribeOn", "")))

        Dim vconnContExch As New connContExch
        say("connContExch Init(-1)", Function()
                                         vconnContExch.Init(-1)
                                         Return ""
                                     End Function)
        Console.WriteLine("connContExch LastError: {0} {1}", vconnContExch.LastError, vconnContExch.LastErrorMessage)
        vconnContExch.SessionSet("example")
        say("connContExch Init/Query/Reset/Quit", Function()
                                                      vconnContExch.Init(1)
                                                      Dim str = vconnContExch.Query("<q/>")
                                                      vconnContExch.Reset()
                                                      vconnContExch.Quit()
                                                      Return str
                                                  End Function)

        ' A package answers the context queries posted on the bus.
        Dim vconnContExchPkg As New connContExchPkg, strQuery As String = Nothing
        AddHandler vconnContExchPkg.push, Sub(str) strQuery = str
        vconnMsgA.wsNodeCreate("mitetia.exchContext.response")
        vconnMsgA.wsSubscribeOn("mitetia.exchContext.response")
        vconnContExchPkg.subscribe(True)
        say("context query posted", Function() vconnMsgB.wsPost("mitetia.exchContext.query", "<r guid=""1"">query</r>"))
        Threading.Thread.Sleep(1000)
        Console.WriteLine("connContExchPkg push: {0}", strQuery)
        vconnContExchPkg.responsePost("answer to " & strQuery)
        Threading.Thread.Sleep(1000)
        vconnContExchPkg.subscribe(False)
        CConn.gTerm()
    End Sub

End Module
