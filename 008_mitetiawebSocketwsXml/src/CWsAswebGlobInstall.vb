Imports System.IO
Imports System.Xml
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports Mitetia.Pki.Identity.Pi2.Common
Imports Mitetia.Pki.BsFacade.Common
Imports Mitetia.Logging
''' <summary>
''' Serves the "fInstall" and "fPkgSwitch" web-service functions, which check, download, verify and
''' register COM components or versioned packages on the local machine. Each install step appends a
''' self-closing "&lt;step .../&gt;" entry to m_strRes, so the caller gets a trace of what was done.
''' </summary>
Public Class CWsAswebGlobInstall
Inherits CWsSrv

''' <summary>
''' Matches the native DllRegisterServer export, whose HRESULT comes back as an Integer so that
''' insComReg can pass it to Marshal.ThrowExceptionForHR.
''' </summary>
Public Delegate Function dDllRegisterServer() As Integer

''' <summary>
''' Shared by every instance: it holds the machine directories read once by init, and it is the lock
''' object that serializes extraction in download and the init itself.
''' </summary>
Private Shared m_gvCGlobal As New CGlobal

''' <summary>
''' 0 allows only checking, 2 forces one install even when check passes, and any other value
''' installs only when check reports a mismatch.
''' </summary>
Private m_byMode As Byte
Private m_strProgId As String
''' <summary>
''' Non-empty when progId carries a second comma part; it switches check and download from COM
''' registry lookups to a versioned directory under the AwSys folder.
''' </summary>
Private m_strType As String
Private m_strV As String
Private m_strUrl As String
Private m_strClsid As String
Private m_strDll As String
Private m_strDllVer As String
''' <summary>
''' Accumulated step trace, returned inside &lt;steps&gt; on success or inside CDATA in the error
''' message on failure.
''' </summary>
Private m_strRes As String
''' <summary>
''' Directory the package is extracted into; replacePh substitutes it for $SRC in manifest paths.
''' </summary>
Private m_strDirSrc As String
Private m_vXmlElementInfo As XmlElement
Private m_vXmlElementManifest As XmlElement

Public Sub New(strNs As String, strBinding As String)
MyBase.New(strNs, strBinding)
m_strName = "wsAswebGlobInstall"
m_strVer = "0.1"
m_strErrSrcDefault = "WS_ASWEBGLOBINSTALL (" & Environment.MachineName & ")"
End Sub

''' <summary>
''' m_gvCGlobal.init must run before any function because download, install and replacePh read its
''' directories. Every exception is logged here and then rethrown unchanged to the caller.
''' </summary>
Protected Overrides Sub Process()
  Try
   m_gvCGlobal.init
   m_vXmlElementInfo = m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager)
   If m_vXmlElementInfo Is Nothing Then Throw New Exception("info element expected")

   Select Case (m_strFunc)
    Case "fInstall" : fInstall
    Case "fPkgSwitch" : fPkgSwitch
    Case Else
     Throw New Exception("unknown function")
   End Select
  Catch ex As Exception
    bfLogging.Write("CWsAswebGlobInstall::Process", "{e}", String.Format("EXCEPTION {0}", CMisc.gEx2Str(ex, 0)))
   Throw
  End Try
End Sub

Public Sub fInstall()
Dim strErrAt As String = ""
Dim strAr As String()
Dim strRes As String

  m_strType = ""

  ' The attribute string is converted implicitly to Byte, so a value such as "2" selects force
  ' mode.
  m_byMode = m_vXmlElementInfo.GetAttribute("byMode")
 m_strProgId = m_vXmlElementInfo.GetAttribute("progId")
 If m_strProgId = "" Then Throw New Exception("progId empty")
  ' "A.B,pkg" gives progId "A.B" and type "pkg"; any parts after the second are ignored, and a
  ' value with no comma leaves the type empty.
  strAr = m_strProgId.Split(",")
  If strAr.Count<>1 Then
   m_strProgId = strAr(0)
   m_strType = strAr(1)
  End If
 CWsAswebSessCom.gProgIdCheck(m_strProgId)
 m_strV= m_vXmlElementInfo.GetAttribute("ver")
 CWsAswebSessCom.gPathPartCheck(m_strV)
 m_strUrl = m_vXmlElementInfo.GetAttribute("url")

 m_strRes = ""

Try
  ' check returns "" when nothing is needed. The first failing check downloads and installs once,
  ' after which m_byMode is 0, so a second failing check throws its reason. At most one install
  ' runs per call.
  While True
   strRes = check
   If strRes = "" Then Exit While
   If m_byMode = 0 Then Throw New Exception(strRes)

   m_byMode = 0
   Try
    download

    ' Typed packages need no install step: their files are extracted directly into the versioned
    ' directory.
    If m_strType = "" Then install
   Finally
    ' Only the temporary extraction directory of a COM install is removed; a typed package's
    ' directory is its installed location and is kept.
    If m_strType = "" And m_strDirSrc <> "" Then Directory.Delete(m_strDirSrc, True)
   End Try
  End While

  m_vStringBuilderResParam.Append("<info v=""" & CWsAsWeb.m_gstrVer & """/><steps>" & m_strRes & "</steps>")
 Catch ex As Exception
  ' The message carries the service version, the failure text and the steps done so far, and it is
  ' thrown only after the trace has been closed into it.
  strErrAt = CWsAsWeb.m_gstrVer & "--" & ex.Message & " [<![CDATA[" & m_strRes & "]]>]"
 End Try

 If strErrAt <> "" Then Throw New Exception(strErrAt)
End Sub

Public Sub fPkgSwitch
 m_strProgId = m_vXmlElementInfo.GetAttribute("progId")
 If m_strProgId = "" Then Throw New Exception("progId empty")

' Only "1" means true; any other non-empty value means false, and an empty value is rejected.
Dim strBGoblins As String = m_vXmlElementInfo.GetAttribute("bGoblins")
Dim bGoblins As Boolean
 If strBGoblins = "" Then Throw New Exception("bGoblins empty")
 bGoblins = strBGoblins="1"

 m_strUrl = m_vXmlElementInfo.GetAttribute("url")
Dim strBrowser As String = m_vXmlElementInfo.GetAttribute("browser")

 ' ContextClass always gets the progId; ContextClassTech gets the progId too, unless bGoblins is
 ' set, in which case it gets a fixed class and the optional browser and url values are stored
 ' beside it.
 My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "ContextClass", m_strProgId)
 If Not bGoblins Then
  My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "ContextClassTech", m_strProgId)
 Else
  My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "ContextClassTech", "mitetiaAwski.Document")

  If strBrowser <> "" Then My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowser", strBrowser)
  If m_strUrl <> "" Then My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\As2Config", "awskiPkgBrowserUrl", m_strUrl)
 End If
End Sub

''' <summary>
''' Returns "" when the requested component or version is already present, otherwise a short reason.
''' It records what it found as attributes of a "check" step.
''' </summary>
Public Function check() As String
Dim bNet As Boolean
Dim strThreadingModel As String
Dim strDirVer As String
Dim vFileVersionInfo As FileVersionInfo

 m_strRes &= "<step n=""check"""

 check = ""
 If m_byMode =2 Then
  m_strRes &= " bForce=""1""/>"
  check= "force install"
 Else If m_strType <> "" Then
  ' For typed packages the only test is whether <AwSys>\wskPkg\<progId>\v_<ver> exists.
  strDirVer = String.Format("{0}\wskPkg\{1}\v_{2}", m_gvCGlobal.m_strDirAwSys, m_strProgId, m_strV)
  If Not Directory.Exists(strDirVer) Then
   m_strRes &= "/>"
   check= "version mismatch"
  Else
   m_strRes &= "/>"
   Return "" 
  End If
 Else
  m_strClsid = My.Computer.Registry.GetValue(String.Format("HKEY_CLASSES_ROOT\{0}\Clsid", m_strProgId), "", "")

  If m_strClsid="" Then
   m_strRes &= " clsid=""NONE""/>"
   check= "clsid not registered"
  Else

  m_strDll = My.Computer.Registry.GetValue(String.Format("HKEY_CLASSES_ROOT\CLSID\{0}\InprocServer32", m_strClsid), "", "")
  If m_strDll Is Nothing Then
   m_strRes &= String.Format(" clsid=""{0}"" msg=""no InprocServer32"" />", m_strClsid)
   check= "no InprocServer32"
   Exit Function
  End If

  ' An InprocServer32 pointing at mscoree.dll marks a .NET COM class, whose real assembly path is
  ' in the CodeBase value written by regasm /codebase.
  If m_strDll.ToLower.IndexOf("mscoree.dll")>=0 Then
   bNet = true
   m_strDll = My.Computer.Registry.GetValue(String.Format("HKEY_CLASSES_ROOT\CLSID\{0}\InprocServer32", m_strClsid), "CodeBase", "")

   If m_strDll = "" Then
    m_strRes &= String.Format(" clsid=""{0}"" msg="".net COM but no CodeBase"" />", m_strClsid)
    check= ".net COM but no CodeBase"
    Exit Function
   End If

  If m_strDll.StartsWith("file:///") Then m_strDll = m_strDll.Substring(8)
  End If

  vFileVersionInfo = FileVersionInfo.GetVersionInfo(m_strDll)

  m_strDllVer = String.Format("{0}.{1}.{2}.{3}", vFileVersionInfo.FileMajorPart, vFileVersionInfo.FileMinorPart, vFileVersionInfo.ProductBuildPart, vFileVersionInfo.ProductPrivatePart)
  m_strRes &= String.Format(" clsid=""{0}"" dll=""{1}"" ver=""{2}"" bNet=""{3}""/>", m_strClsid, m_strDll, m_strDllVer, iif(bNet,1,0))

  ' The version asked, whole or its first parts, e.g. 1.2 for 1.2.3.4 but not for 1.20.0.0.
  If m_strV <> "" AndAlso Not (m_strDllVer = m_strV OrElse m_strDllVer.StartsWith(m_strV & ".")) Then
   check="version mismatch"
  Else
   ' For this one progId the InprocServer32 ThreadingModel is set to Apartment whenever it has any
   ' other value, even when the version matched.
   If m_strProgId.ToLower = "toronto_mail.mail" Then
    strThreadingModel = My.Computer.Registry.GetValue(String.Format("HKEY_CLASSES_ROOT\CLSID\{0}\InprocServer32", m_strClsid), "ThreadingModel", "")
    If strThreadingModel <> "Apartment" Then My.Computer.Registry.SetValue(String.Format("HKEY_CLASSES_ROOT\CLSID\{0}\InprocServer32", m_strClsid), "ThreadingModel", "Apartment")
   End If
  End If
  End If
 End If
End Function

''' <summary>
''' Fetches the package zip, extracts it into m_strDirSrc and checks that the manifest agrees with
''' the request and with the DLL's own version. Any mismatch throws, which leaves install unrun.
''' </summary>
Public Sub download
Dim arByte As Byte()
Dim strUrl As String
Dim vCHttp As New CHttp
Dim fs As FileStream= Nothing
Dim strProgId As String
Dim strV As String
Dim strDll As String

 m_strDirSrc = ""
 Try
  vCHttp.m_dwToMsec = 30000
  ' progId "A.B" with ver "1.2" gives "<url>/A.B_v1.2.zip"; with no version it gives
  ' "<url>/A.B.zip".
  strUrl = String.Format("{0}/{1}{2}.zip", m_strUrl, m_strProgId, iif(m_strV = "", "", "_v" & m_strV))
  m_strRes &= String.Format("<step n=""download"" url=""{0}""", strUrl)
  arByte = vCHttp.Exchange2aByte("", strUrl)
  m_strRes &= String.Format(" len=""{0}""", arByte.Count)

  If m_strType = "" Then
   ' GetTempPath ends with a separator, so no backslash is inserted before "wsk"; the GUID keeps
   ' concurrent downloads apart.
   m_strDirSrc = String.Format("{0}wsk\{1}", m_gvCGlobal.m_strDirTemp, Guid.NewGuid.ToString)
  Else
   m_strDirSrc = String.Format("{0}\wskPkg\{1}\v_{2}", m_gvCGlobal.m_strDirAwSys, m_strProgId, m_strV)
      CWsAswebSessCom.gfCreateCleanup(String.Format("{0}\wskPkg\{1}", m_gvCGlobal.m_strDirAwSys, m_strProgId), 5)
  End If

  ' The lock spans the delete, write, extract and check, so two requests never fill the same
  ' directory at once.
  SyncLock m_gvCGlobal
   ' Clearing an existing directory first stops files from an earlier extraction mixing with the
   ' new package.
   If Directory.Exists(m_strDirSrc) Then Directory.Delete(m_strDirSrc, True) 

   Directory.CreateDirectory(m_strDirSrc)

   m_strRes &= String.Format(" dirSrc=""{0}""", m_strDirSrc)

   fs = New FileStream(m_strDirSrc & "\_a.zip", FileMode.Create)
   fs.Write(arByte, 0, arByte.Count)
   fs.Flush
   fs.Close
   fs = Nothing

   ZipFile.ExtractToDirectory(m_strDirSrc & "\_a.zip", m_strDirSrc)

   Dim vXmlDocument As New XmlDocument

   vXmlDocument.Load(m_strDirSrc & "\manifest.xml")
   m_vXmlElementManifest = vXmlDocument.DocumentElement

   Dim vXmlElementMain As XmlElement = m_vXmlElementManifest.SelectSingleNode("/manifest/main")
   If vXmlElementMain Is Nothing Then Throw New Exception("no /manifest/main")

   strProgId = vXmlElementMain.GetAttribute("progId")
   ' The manifest must name the requested progId, compared without regard to case.
   If strProgId.ToLower <> m_strProgId.ToLower Then Throw New Exception(String.Format("bad progid manifest:[{0}]", strProgId))

   strV = vXmlElementMain.GetAttribute("v")
   If strV = "" Or (m_strV <> "" And strV <> m_strV) Then Throw New Exception(String.Format("bad version manifest:[{0}]", strV))

   strDll = vXmlElementMain.GetAttribute("dll") 
   If strDll = "" Then Throw New Exception(String.Format("dll manifest is empty", strV))

   Dim vFileVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(m_strDirSrc & "\" & strDll)
   ' The variable is reused to hold the DLL's version string, which must equal the manifest
   ' version exactly, all four parts.
   strProgId = String.Format("{0}.{1}.{2}.{3}", vFileVersionInfo.FileMajorPart, vFileVersionInfo.FileMinorPart, vFileVersionInfo.ProductBuildPart, vFileVersionInfo.ProductPrivatePart)
   If strProgId <> strV Then Throw New Exception(String.Format("mismatch manifest/dll version: {0}/{1}", strV, strProgId))
  End SyncLock
 Finally
  If fs IsNot Nothing Then fs.Close
  m_strRes &= "/>"
 End Try
End Sub

''' <summary>
''' Stops the caller's WebSocket engine by writing a stop lock file, then runs the manifest's ins
''' steps in document order. Afterwards it waits for an engine to listen again.
''' </summary>
Public Sub install
Dim oStreamWriter As StreamWriter= Nothing
Dim strWskSessStopLck As String = ""
Dim wskSessId As Integer = 0
Dim vXmlElementInss As XmlElement
Dim vXmlNodeListIns As XmlNodeList
Dim iTry As Integer
Dim bRes As Boolean
 Try
  m_strRes &= String.Format("<step n=""install""")
  vXmlElementInss = m_vXmlElementManifest.SelectSingleNode("/manifest/inss")
  If vXmlElementInss Is Nothing Then Throw New Exception("no /manifest/inss")

  ' bLckNo="1" skips the stop handshake, but the wait for the engine to come back below still
  ' runs.
  If vXmlElementInss.GetAttribute("bLckNo") <> "1" Then
   wskSessId = CType(m_vdgfCreateObject.Invoke("CWebSocketSession"), CWebSocketSession).m_vProcess.SessionId
   If wskSessId = 0 Then
    ' When the session object reports session 0, the session of the engine found by
    ' gfSessionEngine(0) is used instead.
    Dim vProcess As Diagnostics.Process = CWsAswebGlobGen.gfSessionEngine(0)
    If vProcess IsNot Nothing Then wskSessId = vProcess.SessionId
   End If

   If wskSessId = 0 Then Throw New Exception("caller session is 0")

   strWskSessStopLck = String.Format(m_gvCGlobal.m_strDirWsk & "\wsk.sess.stop.{0}.lck", wskSessId)

   oStreamWriter = File.CreateText(strWskSessStopLck)
   oStreamWriter.Write("{0:yyyy/MM/dd HH:mm:ss}", Date.Now)
   oStreamWriter.Flush
   oStreamWriter.Close
   oStreamWriter = Nothing
   m_strRes &= String.Format(" lck=""{0}""", strWskSessStopLck)

   Mitetia.Logging.bfLogging.Write("CWsAswebGlobInstall::install", "", String.Format("{0} notified down; waiting dead", strWskSessStopLck))
   ' Polls once a second for up to 10 seconds. iTry reaches 10 only when every pass ran without
   ' Exit For, meaning the engine never stopped.
   For iTry = 0 To 9
    Threading.Thread.Sleep(1000)
    If CWsAswebGlobGen.gfSessionEngine(wskSessId) Is Nothing Then 
     Exit For
    End If
   Next
   If iTry = 10 Then Throw New Exception("wsk session instance still running")   
  End If

  Threading.Thread.Sleep(3000)

  Mitetia.Logging.bfLogging.Write("CWsAswebGlobInstall::install", "", "installing")
  vXmlNodeListIns = vXmlElementInss.SelectNodes("ins")
  m_strRes &= String.Format(" nIns=""{0}""/>", vXmlNodeListIns.Count)

  bRes = True
  ' Steps run in order, and the first unknown code or failing step aborts the rest.
  For Each vXmlElementIns as XmlElement In vXmlNodeListIns
   Dim strInsCode As String = vXmlElementIns.GetAttribute("c")

   Select Case strInsCode 
    Case "chk" : insChk(vXmlElementIns)
    Case "comNetReg" : insComNetReg(vXmlElementIns)
    Case "comReg" : insComReg(vXmlElementIns)
    Case "cp" : insCp(vXmlElementIns)
    Case "del" : insDel(vXmlElementIns)
    Case Else
     Throw New Exception(String.Format("unknown ins code:{0}", strInsCode))
   End Select
  Next
 Finally
  If oStreamWriter IsNot Nothing Then oStreamWriter.Close
  ' Deleting the lock file is the signal that lets the engine start again, so it happens even when
  ' a step failed.
  If strWskSessStopLck <> "" Then File.Delete(strWskSessStopLck)

  If Not bRes Then m_strRes &= "/>" 
 End Try 

 Mitetia.Logging.bfLogging.Write("CWsAswebGlobInstall::install", "", String.Format("{0} notified up; waiting alive", strWskSessStopLck))
 For iTry = 0 To 9
  Threading.Thread.Sleep(1000)
  ' Same 10-second pattern: success is the first poll where gfTcpGet returns a positive value.
  If CWsAswebGlobGen.gfTcpGet(Me, False)>0 Then
   Exit For
  End If
 Next
 If iTry = 10 Then Throw New Exception("wsk session instance is not running or not listening")   
End Sub

Public Sub insChk(vXmlElement As XmlElement)
Dim strType As String

 Try
  m_strRes &= String.Format("<step n=""insChk""")
  strType = vXmlElement.GetAttribute("type")
  If strType = "" Then Throw New Exception("no type")

  m_strRes &= String.Format(" type=""{0}""", strType)
  ' Only types beginning with "key" perform a check; any other type is only recorded in the trace.
  If strType.StartsWith("key") Then
   insChkReg(vXmlElement, strType)   
  End If
 Finally
  m_strRes &= "/>"
 End Try
End Sub

Public Sub insChkReg(vXmlElement As XmlElement, strType As String)
Dim strKey As String
Dim strKeyVal As String
Dim strVal As String
Dim vRegistryKey As RegistryKey
Dim vXmlNode As XmlNode
Dim iVals As Integer
Dim bSet As Boolean

 strKeyVal = ""

 strKey = vXmlElement.GetAttribute("src")
 If strKey = "" Then Throw New Exception("no src")

 ' Paths are relative to HKEY_LOCAL_MACHINE, e.g. "$HKAW\Foo" expands under
 ' SOFTWARE\assurnet\Services\Esd\Installed\Assurnet.
 strKey = m_gvCGlobal.replacePh(strKey, Me)

 m_strRes &= String.Format(" src=""{0}""", strKey)

 If strType = "keyVal" Then
  ' For "keyVal" the last segment names the value: "X\Y\Name" opens key "X\Y" and reads "Name".
  ' Any other "key..." type reads the default value.
  iVals = strKey.LastIndexOf("\"c)
  strKeyVal = strKey.Substring(iVals + 1)
  strKey = strKey.Substring(0, iVals)
 End If

 vRegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(strKey, True)
 If vRegistryKey Is Nothing Then Throw New Exception("key does not exist")
 ' The key is closed on every way out.
 Try
  If strType = "key" Then Exit Sub

  strVal = vRegistryKey.GetValue(strKeyVal)
  vXmlNode = Nothing

  ' Without bSet, a missing or different value is an error. With bSet, the val attribute is
  ' written; an existing value is also rewritten when it already matches.
  bSet = vXmlElement.GetAttribute("bSet")="1"
  If strVal Is Nothing Then
   If Not bSet Then Throw New Exception(String.Format("val {0} does not exist", strKeyVal))
  Else
   vXmlNode = vXmlElement.Attributes("val")
   If vXmlNode Is Nothing Then Exit Sub
   If vXmlNode.Value <> strVal Then
    If Not bSet Then Throw New Exception(String.Format("val {0} does not exist", strKeyVal))
   End If
  End If
 
  If vXmlNode Is Nothing Then vXmlNode = vXmlElement.Attributes("val")
  vRegistryKey.SetValue(strKeyVal, vXmlNode.Value)
 Finally
  vRegistryKey.Close()
 End Try
End Sub

Public Sub insComNetReg(vXmlElement As XmlElement)
Dim strFile As String 
Dim vProcess As Diagnostics.Process = Nothing 
 Try
  m_strRes &= String.Format("<step n=""insComNetReg""")
  strFile = vXmlElement.GetAttribute("src")
  If strFile = "" Then Throw New Exception("no src")

  strFile = m_gvCGlobal.replacePh(strFile, Me)
  m_strRes &= String.Format(" src=""{0}""", strFile)

  vProcess = New Diagnostics.Process
  vProcess.StartInfo.FileName = "C:\Windows\\Microsoft.NET\Framework\v4.0.30319\regasm.exe"

  ' Quotes are stripped from the path so it stays one quoted argument; /codebase writes the
  ' CodeBase value that check reads back later.
  vProcess.StartInfo.Arguments = String.Format("""{0}"" /codebase /tlb", strFile.Replace("""", ""))
  vProcess.StartInfo.RedirectStandardOutput = True
  vProcess.StartInfo.RedirectStandardError = True
  vProcess.StartInfo.CreateNoWindow = True
  vProcess.StartInfo.UseShellExecute = False
  vProcess.Start

  ' Standard output is read to the end before standard error. The step fails only on a stderr line
  ' starting "RegAsm : error".
  strFile = vProcess.StandardOutput.ReadToEnd

  Do While Not vProcess.StandardError.EndOfStream
  
   strFile = vProcess.StandardError.ReadLine

   If strFile.StartsWith("RegAsm : error") Then Throw New Exception(strFile)
  Loop
 Finally
  If vProcess IsNot Nothing Then vProcess.Close
  m_strRes &= "/>"
 End Try
End Sub

Public Sub insComReg(vXmlElement As XmlElement)
Dim strFile As String
Dim vDll As CDll = Nothing
Dim pDllRegisterServer As IntPtr 
Dim vCGlobalInstallDllRegisterServer As dDllRegisterServer
 Try
  m_strRes &= String.Format("<step n=""insComReg""")
  strFile = vXmlElement.GetAttribute("src")
  If strFile = "" Then Throw New Exception("no src")

  strFile = m_gvCGlobal.replacePh(strFile, Me)
  m_strRes &= String.Format(" src=""{0}""", strFile)   
  vDll = New CDll(strFile, CLoggingEnvironment.m_gCLoggingEnvironmentDefault)


  ' Calls the DLL's own DllRegisterServer through a delegate; a failing HRESULT becomes an
  ' exception.
  pDllRegisterServer = vDll.fptr("DllRegisterServer", True)
  vCGlobalInstallDllRegisterServer = Marshal.GetDelegateForFunctionPointer(pDllRegisterServer, GetType(dDllRegisterServer))
  Marshal.ThrowExceptionForHR(vCGlobalInstallDllRegisterServer.Invoke())

 Finally
  If vDll IsNot Nothing Then vDll.dispose
  m_strRes &= "/>"
 End Try
End Sub

Public Sub insCp(vXmlElement As XmlElement)
Dim strSrc As String
 Try
  m_strRes &= String.Format("<step n=""insCp""")
  strSrc = vXmlElement.GetAttribute("src")
  If strSrc = "" Then Throw New Exception("no src")

  strSrc = m_gvCGlobal.replacePh(strSrc, Me)
  m_strRes &= String.Format(" src=""{0}""", strSrc)

  Dim strDst As String
  strDst = vXmlElement.GetAttribute("dst")
  If strDst = "" Then Throw New Exception("no dst")

  strDst = m_gvCGlobal.replacePh(strDst, Me)
  ' A destination ending in "\" receives the source file name, e.g. src "...\bin\a.dll" with dst
  ' "$AWSYS\x\" gives "<AwSys>\x\a.dll". The target directory is created, and an existing file is
  ' overwritten.
  If strDst.EndsWith("\") Then strDst &= strSrc.Substring(strSrc.LastIndexOf("\"c) + 1)

  m_strRes &= String.Format(" dst=""{0}""", strDst)

  IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strDst))
  IO.File.Copy(strSrc, strDst, True)

 Finally
  m_strRes &= "/>"
 End Try
End Sub

Public Sub insDel(vXmlElement)
Dim strSrc As String

 Try
  m_strRes &= String.Format("<step n=""insDel""")
  strSrc = vXmlElement.GetAttribute("src")
  If strSrc = "" Then Throw New Exception("no src")

  strSrc = m_gvCGlobal.replacePh(strSrc, Me)
  m_strRes &= String.Format(" src=""{0}""", strSrc)

  File.Delete(strSrc)

 Finally
  m_strRes &= "/>"
 End Try
End Sub

Public Class CGlobal
Private Const STR_REG_AW As String = "HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\Esd"

 Friend m_bInit As Boolean

 Friend m_strDirTemp As String
 Friend m_strDirAwLp As String
 Friend m_strDirAwLpc As String
 Friend m_strDirAwSys As String
 Friend m_strDirWsk As String

''' <summary>
''' Runs once per process: m_bInit is tested and set under the shared lock. Both registry
''' directories are given a trailing backslash before the System and WebSocket folders are appended.
''' </summary>
Public Sub init()
 SyncLock CWsAswebGlobInstall.m_gvCGlobal
  If m_bInit Then Exit Sub

  m_strDirTemp = Path.GetTempPath

  m_strDirAwLp = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\Esd\Settings", "LPDir", "")
  If Not m_strDirAwLp.EndsWith("\") Then m_strDirAwLp &= "\"

  m_strDirAwLpc = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\assurnet\Services\Esd\Settings", "LPCDir", "")
  If Not m_strDirAwLpc.EndsWith("\") Then m_strDirAwLpc &= "\"

  m_strDirAwSys = m_strDirAwLpc & "System"
  m_strDirWsk = m_strDirAwLp & "Assurnet\WebSocket"
   
  m_bInit = True
 End SyncLock
End Sub

''' <summary>
''' $SRC is per-instance, so the caller's instance is passed in. $HKAW and $HKCLSID expand to key
''' paths relative to HKEY_LOCAL_MACHINE, matching how insChkReg opens keys.
''' </summary>
Public Function replacePh(ByVal str As String, vCWsAswebGlobInstall As CWsAswebGlobInstall) As String
Dim strRes As String

 strRes = str
 strRes = strRes.Replace("$SRC", vCWsAswebGlobInstall.m_strDirSrc)
 strRes = strRes.Replace("$AWSYS", m_strDirAwSys)

 strRes = strRes.Replace("$HKAW", "SOFTWARE\assurnet\Services\Esd\Installed\Assurnet")
 strRes = strRes.Replace("$HKCLSID", "SOFTWARE\Classes\CLSID")

 Return strRes
End Function
End Class
End Class
