Imports System.Threading

''' <summary>
''' The engine's entry: mitetia.webSocket.engine.exe -run -id &lt;id&gt; -type &lt;g|s&gt; -mode &lt;c|s&gt;.
''' -mode s runs as a service (CServiceBaseMy, under mono-service); otherwise the engine runs in
''' the console until Enter or Ctrl-C.
''' </summary>
Module moduleMain

    ''' <summary>True when started without arguments: the service then keeps its plain name.</summary>
    Public m_bNaked As Boolean

    Public Sub Main(ByVal args() As String)
        Dim strMode As String = "c"

        m_bNaked = (args.Length = 0)
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "-id" : CService.m_gId = args(i + 1)
                Case "-type" : CService.m_gType = args(i + 1)
                Case "-mode" : strMode = args(i + 1)
            End Select
        Next
        If Not m_bNaked AndAlso Array.IndexOf(args, "-run") < 0 Then
            Console.Error.WriteLine("usage: mitetia.webSocket.engine.exe -run -id <id> -type <g|s> -mode <c|s>")
            Environment.ExitCode = 2
            Return
        End If

        If strMode = "s" Then
            CServiceBaseMy.gRun(args)
            Return
        End If

        Try
            main1(args)
        Catch ex As Exception
            Console.Error.WriteLine("engine not started: {0}", ex)
            Environment.ExitCode = 1
            Return
        End Try
        Console.WriteLine("engine {0} type {1} started, pid {2}; stop with Enter or Ctrl-C", CService.m_gId, CService.m_gType, Process.GetCurrentProcess().Id)
        waitStop()
        CService.m_gvCService.term()
        Console.WriteLine("engine {0} stopped", CService.m_gId)
    End Sub

    ''' <summary>
    ''' Reads the engine's configuration (this program's .config), sets up logging from its
    ''' &lt;Logging&gt; element and creates the service, which starts the configured servers.
    ''' </summary>
    Public Sub main1(ByVal args() As String)
        Dim strFn As String = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Dim vXmlDocument As New XmlDocument

        vXmlDocument.Load(strFn)
        Dim vCLoggingEnvironment As New CLoggingEnvironment
        vCLoggingEnvironment.m_vCInfoFactory = New Mitetia.Pki.Identity.Pi2.Common.CInfoFactoryMyCons
        vCLoggingEnvironment.Init(vXmlDocument.SelectSingleNode("/configuration/Logging"))
        bfLogging.WriteFmt("moduleMain::main1", "", "B id={0} type={1} pid={2} config={3}", CService.m_gId, CService.m_gType, Process.GetCurrentProcess().Id, strFn)
        Try
            CService.m_gvCService = New CService(strFn)
        Catch ex As Exception
            bfLogging.WriteFmt("moduleMain::main1", "{e}", "{0}", ex.ToString())
            Throw
        End Try
        bfLogging.Write("moduleMain::main1", "", "E")
    End Sub

    Private Sub waitStop()
        Dim vEvent As New ManualResetEvent(False)

        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               vEvent.Set()
                                           End Sub
        ' Enter stops; a closed input (started in the background) leaves Ctrl-C.
        Dim t As New Thread(Sub()
                                If Console.ReadLine() IsNot Nothing Then vEvent.Set()
                            End Sub)
        t.IsBackground = True
        t.Start()
        vEvent.WaitOne()
    End Sub

End Module
