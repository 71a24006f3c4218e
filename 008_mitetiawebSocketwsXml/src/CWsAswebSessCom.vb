Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml
Imports Mitetia.Logging
Imports Mitetia.Pki.Identity.Pi2.Common
Imports mitetia.webSocket.wsXml.CWsAswebGlobInstall

''' <summary>
''' Serves the session functions fCreate, fCreateExchRelease, fExch and fRelease. It creates an
''' object by progId, keeps it in the shared CWsAsWeb.m_gCGit registry under a guid, calls its
''' members with typed parameters from the request XML, and releases it by guid. m_vType and
''' m_vObjectInstance hold the object that the current call works on.
''' </summary>
Public Class CWsAswebSessCom
    Inherits CWsSrvAsweb

    ''' <summary>
    ''' Shared by every instance: it supplies m_strDirAwSys for the system package store and is the
    ''' lock that serializes package lookup and extraction in fCreate.
    ''' </summary>
    Private Shared m_gvCGlobal As New CGlobal
    Private m_vObjectInstance As Object
    Private m_vType As Type

    ''' <summary>
    ''' The error source includes the machine name, so a logged error shows which host raised it.
    ''' </summary>
    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs, strBinding)
        m_strName = "wsAswebSessCom"
        m_strVer = "0.1"
        m_strErrSrcDefault = "WS_ASWEBSESSCOM (" + System.Environment.MachineName + ")"

    End Sub

    ''' <summary>
    ''' Only the two listed names, or any name starting with "mitetia.", pass, in any letter case.
    ''' The lowercasing changes only this method's copy, so the caller keeps the original casing for
    ''' paths and the DLL name.
    ''' </summary>
    Friend Shared Sub gProgIdCheck(ByVal strProgId As String)
        strProgId = strProgId.ToLower

        ' Each name is enclosed in semicolons so that only a whole entry matches: "mail" does not
        ' match, because ";mail;" is not in the list.
        If ";Toronto_mail.Mail;eIDStudio.Application;".ToLower.IndexOf(";" & strProgId & ";") < 0 AndAlso Not strProgId.StartsWith("mitetia.") Then
            Throw New Exception(String.Format("progId {0} not supported", strProgId))
        End If
        gPathPartCheck(strProgId)

    End Sub

    ''' <summary>
    ''' A progId or version names a folder of the package store: path separators or parent steps
    ''' would lead out of it.
    ''' </summary>
    Friend Shared Sub gPathPartCheck(ByVal str As String)
        If str.IndexOfAny({"\"c, "/"c}) >= 0 OrElse str.Contains("..") Then
            Throw New Exception(String.Format("{0} is not a folder name", str))
        End If
    End Sub

    Protected Overrides Sub Process()
        Try
            ' The base Process runs first; the dispatch below then reads m_strFunc.
            MyBase.Process()
            m_gvCGlobal.init()

            Select Case m_strFunc
                Case "fCreate"
                    fCreate()
                Case "fCreateExchRelease"
                    fCreateExchRelease()
                Case "fExch"
                    fExchange()
                Case "fRelease"
                    ' Passing True removes the registry entry for the guid, which releases the
                    ' object; nothing is appended to the response.
                    fInterfaceGet("a:info/@guid", True)
                Case Else
                    Throw New Exception("unknown function")
            End Select

        Catch e As Exception
            ' The exception is logged here and rethrown, so the caller still sees the failure.
            bfLogging.Write("CWsAswebSessCom::Process", "{e}", String.Format("EXCEPTION {0}", CMisc.gEx2Str(e, 0)))
            Throw
        End Try
    End Sub

    Sub fCreate()
        'module::object
        Dim strProgId As String = ""
        Dim strObjname As String = ""
        Dim node As XmlNode

        'info node - object creation
        node = m_vXmlElement.SelectSingleNode("a:info/@progId", m_vXmlNamespaceManager)
        If Not node Is Nothing Then
            strProgId = node.Value
        End If
        If strProgId = "" Then
            Throw New Exception("empty progId")
        End If

        ' "progId$name" asks for a named object. For example, "mitetia.x.Comp$main" reuses "main"
        ' if it is already registered; more than one "$" is rejected.
        Dim aProgId() = strProgId.Split("$")

        If aProgId.Count > 1 Then
            If aProgId.Count <> 2 Then
                Throw New Exception("named object format must be progId$name")
            End If
            strProgId = aProgId(0)
            strObjname = aProgId(1)

            ' False only looks the name up, unlike fRelease, which passes True to remove the
            ' entry.
            If Not CWsAsWeb.m_gCGit.find(strObjname, False) Is Nothing Then
                'se l'oggetto con il nome indicato esiste lo uso
                GoTo MANIFEX
            End If
        End If

        fCreate(strProgId)
        ' Stores the pair {type, instance} that fExchange later unpacks. The string that add
        ' returns becomes the guid sent back.
        strObjname = CWsAsWeb.m_gCGit.add(Nothing, New Object() {m_vType, m_vObjectInstance}, String.Format("{0}_{1}", strProgId, strObjname), strObjname)
MANIFEX:
        m_vStringBuilderResParam.AppendFormat("<info guid=""{0}""/>", strObjname)
    End Sub

    ''' <summary>
    ''' strProgId has the form "progId[,Namespace.Class[,version]]". With a class name, the type is
    ''' loaded from a package DLL; without one, it is resolved through COM. Either way, m_vType and
    ''' m_vObjectInstance are set, or an exception is thrown.
    ''' </summary>
    Sub fCreate(strProgId As String)
        'strProgId può essere il
        ' - progid registrato in windows
        ' - il namespace.classname se non è registrato e quindi non è un componente .net in store
        Dim strNamespaceClassname As String = ""
        Dim strVersion As String = ""
        Dim aParam = strProgId.Split(",")

        'controllo se è stata indicata anche la classname
        If Not aParam.Count < 2 Then
            strProgId = aParam(0)
            strNamespaceClassname = aParam(1)
        End If
        If Not aParam.Count < 3 Then
            strVersion = aParam(2)
            ' The version becomes part of the folder name "v_<version>", so it must not contain
            ' separators or "..".
            gPathPartCheck(strVersion)
        End If

        gProgIdCheck(strProgId)

        If strNamespaceClassname <> "" Then
            'componente da store .net

            Dim strPathUserPkg As String
            Dim strPathVer As String
            Dim strPathSysPkg As String
            Dim strVer As String

            ' Under the lock, two sessions cannot extract the same version into the per-user
            ' folder at the same time.
            SyncLock m_gvCGlobal
                strPathUserPkg = String.Format("{0}\Mitetia\webSocket\wskPkg\{1}", System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), strProgId)
                bfLogging.Write("CWsAswebSessCom::fCreate", "", String.Format(".net binding pkgDir={0} ver={1}", strPathUserPkg, strVersion))
                ' Runs before the folder is created below. On first use, enumeration fails inside
                ' gfCreateCleanup, which logs the error and returns.
                gfCreateCleanup(strPathUserPkg, 5)
                If strVersion <> "" Then
                    strPathVer = String.Format("{0}\v_{1}", strPathUserPkg, strVersion)

                    If Directory.Exists(strPathVer) Then
                        GoTo ESTRAS
                    End If
                Else
                    Directory.CreateDirectory(strPathUserPkg)

                    For Each dir As String In Directory.EnumerateDirectories(strPathUserPkg, "v_*").OrderByDescending(Function(x) x, New CComparer)
                        strPathVer = String.Format("{0}\{1}", strPathUserPkg, Path.GetFileName(dir))
                        GoTo ESTRAS
                    Next
                End If

                ' Reached when the per-user folder lacks the requested version, or when no version
                ' was given and it has no v_* folder. The package is then copied from the system
                ' store.
                If strVersion <> "" Then
                    strVer = String.Format("v_{0}", strVersion)
                    strPathSysPkg = String.Format("{0}\wskPkg\{1}\{2}", m_gvCGlobal.m_strDirAwSys, strProgId, strVer)

                    If Not Directory.Exists(strPathSysPkg) Then
                        Throw New Exception("cannot found the requested version")
                    End If
                Else
                    'se non anc'ora scaricato cerco l'ultima versione disponbile sul filesystem
                    strPathSysPkg = String.Format("{0}\wskPkg\{1}", m_gvCGlobal.m_strDirAwSys, strProgId)

                    If Not Directory.Exists(strPathSysPkg) Then
                        Throw New Exception("cannot found the system package folder")
                    End If

                    strVer = ""
                    For Each dir As String In Directory.EnumerateDirectories(strPathSysPkg, "v_*").OrderByDescending(Function(x) x, New CComparer)
                        strVer = Path.GetFileName(dir)
                        Exit For
                    Next
                    If strVer = "" Then
                        Throw New Exception("cannot found any version")
                    End If

                    strPathSysPkg = String.Format("{0}\{1}", strPathSysPkg, strVer)
                End If

                ' The per-user copy keeps the same "v_" folder name as the system store, so a
                ' later call with the same version finds it at the Directory.Exists check above.
                strPathVer = String.Format("{0}\{1}", strPathUserPkg, strVer)
                bfLogging.Write("CWsAswebSessCom::fCreate", "", String.Format("creating directory {0}", strPathVer))
                Directory.CreateDirectory(strPathVer)
                bfLogging.Write("CWsAswebSessCom::fCreate", "", String.Format("extracting {0} to directory {1}", strPathSysPkg & "\_a.zip", strPathVer))
                ZipFile.ExtractToDirectory(strPathSysPkg & "\_a.zip", strPathVer)
                bfLogging.Write("CWsAswebSessCom::fCreate", "", "directory created and extracted to")
            End SyncLock
ESTRAS:
            ' The DLL name is the progId without its last dot segment. For example,
            ' "mitetia.abc.Comp" loads "mitetia.abc.dll" from the version folder. gProgIdCheck
            ' guarantees at least one dot.
            Dim nameDll As String = strProgId.Substring(0, strProgId.LastIndexOf("."c))
            nameDll = String.Format("{0}\{1}.dll", strPathVer, nameDll)
            bfLogging.Write("CWsAswebSessCom::fCreate", "", String.Format("loading assembly {0}", nameDll))
            Dim vAssembly = System.Reflection.Assembly.LoadFrom(nameDll)
            ' GetType returns Nothing for an unknown class name; that case is reported by the
            ' check below.
            m_vType = vAssembly.GetType(strNamespaceClassname)
        Else
            bfLogging.Write("CWsAswebSessCom::fCreate", "", String.Format("loading assembly through COM {0}", strProgId))
            Try
                m_vType = Type.GetTypeFromProgID(strProgId)
            Catch ex As NotImplementedException ' Mono has no COM activation: its CreateObject finds the class by its ProgId attribute
                m_vType = CreateObject(strProgId).GetType()
            End Try
        End If

        If m_vType Is Nothing Then
            Throw New Exception("cannot get type " & strProgId)
        End If

        ' Both paths create the object through the type's parameterless constructor.
        m_vObjectInstance = Activator.CreateInstance(m_vType)
        If m_vObjectInstance Is Nothing Then
            Throw New Exception("cannot create type " & strProgId)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the n highest v_* folders and deletes the rest. With 7 folders and n = 5, the two
    ''' lowest versions are removed. Any failure, such as a missing folder, is only logged, so
    ''' object creation goes on.
    ''' </summary>
    Shared Sub gfCreateCleanup(ByVal strPathUserPkg As String, ByVal n As Integer)
        Dim c As Integer
        Try
            Dim l As IEnumerable(Of String) = Directory.EnumerateDirectories(strPathUserPkg, "v_*")
            'cenco il numero
            If Not l.Count > n Then
                Exit Sub
            End If
            bfLogging.Write("CWsAswebSessCom::fCreateCleanup", "", String.Format("B {0}", strPathUserPkg))

            For Each dir As String In l.OrderByDescending(Function(tmp) tmp, New CComparer)
                c += 1
                If c <= n Then
                    Continue For
                End If
                bfLogging.Write("CWsAswebSessCom::fCreateCleanup", "", String.Format("B delete {0}", dir))
                Directory.Delete(dir, True)
                bfLogging.Write("CWsAswebSessCom::fCreateCleanup", "", String.Format("E delete {0}", dir))
            Next
            bfLogging.Write("CWsAswebSessCom::fCreateCleanup", "", "E")

        Catch e As Exception
            bfLogging.Write("CWsAswebSessCom::fCreateCleanup", "{e}", e.Message)
        End Try
    End Sub

    Sub fCreateExchRelease()
        'crea oggetto
        'exchange
        'crea e exchange
        'release
        Dim i As Integer
        Dim strProgId As String = ""
        Dim strEl As String
        Dim strF As String
        Dim aP() As CParam
        Dim vBindingFlags As BindingFlags
        Dim vParmod As ParameterModifier
        Dim vParmods() As ParameterModifier
        Dim aP2() As Object = Nothing
        Dim vRet As Object = Nothing
        vParmods = Nothing
        Dim node As XmlElement

        'parametri - lettura
        node = m_vXmlElement.SelectSingleNode("a:ps", m_vXmlNamespaceManager)
        If node Is Nothing Then
            Throw New Exception("ps element expected")
        End If
        ' fExchange has already set the instance, so progId is read only for a create-and-call
        ' request.
        If m_vObjectInstance Is Nothing Then
            strProgId = node.GetAttribute("progId")
            If strProgId = "" Then
                Throw New Exception("empty progId")
            End If
        End If

        strF = node.GetAttribute("f")
        If strF = "" Then
            Throw New Exception("empty f")
        End If

        Dim nodes = node.SelectNodes("a:p", m_vXmlNamespaceManager)
        If nodes.Count = 0 Then
            ' With no <p>, there is a single string slot for the return value, and the member is
            ' called without arguments.
            ReDim aP(0)
            aP(0) = New CParam
            aP(0).m_strType = "s"
            aP(0).m_strName = "_ret"
        Else
            ReDim aP(nodes.Count - 1)
            'array dei parametri
            For i = 0 To nodes.Count - 1
                aP(i) = New CParam
                node = nodes(i)

                strEl = node.GetAttribute("n")
                If strEl <> "" Then
                    aP(i).m_strName = strEl
                Else
                    ' Unnamed slots default to p0, p1, ..., except the last, which is named _ret.
                    If i = nodes.Count - 1 Then
                        aP(i).m_strName = "_ret"
                    Else
                        aP(i).m_strName = "p" & i
                    End If
                End If
                strEl = node.GetAttribute("t")
                If strEl = "" Then
                    strEl = "s"
                End If
                ' Accepted types are b (boolean), d (double), i (integer) and s (string); a
                ' missing t means s.
                If ";b;d;i;s;".IndexOf(";" & strEl & ";") = -1 Then
                    Throw New Exception("invalid type:" & strEl)
                End If
                aP(i).m_strType = strEl

                strEl = node.GetAttribute("d")
                If strEl = "o" Then
                    aP(i).m_bOut = True
                End If

                ' The setter normalizes the text. An empty value for a non-string type becomes
                ' "0", and a b value is stored as "1" or "0".
                aP(i).val = node.InnerText
            Next
        End If

        If strProgId <> "" Then
            fCreate(strProgId)
        End If

        'preparazione parametri e parametri out
        If Not aP.Length > 1 Then
            GoTo SEGNALE
        End If

        ReDim vParmods(0)
        ' Sized to the argument count. With three <p>, two arguments are passed and the third slot
        ' takes the return value; an argument marked d="o" is flagged as by-reference.
        vParmod = New ParameterModifier(aP.Length - 1)
        vParmods(0) = vParmod
        ReDim aP2(aP.Length - 2)
        For i = 0 To aP.Length - 2
            aP2(i) = aP(i).val
            If aP(i).m_bOut Then
                vParmod(i) = True
            End If
        Next

SEGNALE:
        ' A seven-character prefix selects property access. For example, "propgetName" reads the
        ' property Name, "propputName" writes it, and any other f is a method call.
        If strF.StartsWith("propget") Then
            vBindingFlags = BindingFlags.GetProperty
            strF = strF.Substring(7)
        Else
            If strF.StartsWith("propput") Then
                vBindingFlags = BindingFlags.SetProperty
                strF = strF.Substring(7)
            Else
                vBindingFlags = BindingFlags.InvokeMethod
            End If
        End If

        ' Passing Nothing as binder selects the default binder. By-reference arguments are written
        ' back into aP2, which is why the output values are read from it below.
        vRet = m_vType.InvokeMember(strF,
                                    vBindingFlags,
                                    Nothing,
                                    m_vObjectInstance,
                                    aP2,
                                    vParmods,
                                    Nothing,
                                    Nothing)
        m_vStringBuilderResParam.Append("<ps>")
        For i = 0 To aP.Length - 1
            If Not aP(i).m_bOut Then
                Continue For
            End If
            ' Argument slots take their value from aP2, and the last slot takes the member's
            ' return value. The return value is emitted only if that last slot is marked d="o".
            aP(i).val = If(i < aP.Length - 1, aP2(i), vRet)
            ' Non-empty strings are wrapped in CDATA so that markup in the value cannot break the
            ' response. Other types and empty strings are written as they are.
            m_vStringBuilderResParam.AppendFormat("<p n=""{0}"" t=""{1}"">{2}</p>", aP(i).m_strName, aP(i).m_strType, If(aP(i).m_strVal = "" Or aP(i).m_strType <> "s", aP(i).m_strVal, String.Format("<![CDATA[{0}]]>", aP(i).m_strVal)))
        Next
        m_vStringBuilderResParam.Append("</ps>")
    End Sub

    Sub fExchange()
        'exchange
        Dim av As Object()
        av = fInterfaceGet("a:ps/@guid", False)
        m_vType = av(1)(0)
        m_vObjectInstance = av(1)(1)

        fCreateExchRelease()
    End Sub

    Function fInterfaceGet(ByVal strPath As String, ByVal bDelete As Boolean) As Object()
        Dim strGuid As String = ""
        Dim node As XmlNode = m_vXmlElement.SelectSingleNode(strPath, m_vXmlNamespaceManager)
        If Not node Is Nothing Then
            strGuid = node.Value
        End If

        If strGuid = "" Then
            Throw New Exception("empty guid")
        End If

        ' The returned array holds the stored {type, instance} array at index 1, as fExchange
        ' reads it. bDelete decides whether the entry is removed.
        fInterfaceGet = CWsAsWeb.m_gCGit.find(strGuid, bDelete)

        If fInterfaceGet Is Nothing Then
            Throw New Exception("no object for the given guid")
        End If
    End Function
End Class

''' <summary>
''' Orders "v_a.b.c.d" folders by their four numbers, compared as integers from first to last. Names
''' must have exactly four integer parts after "v_", or the indexing or CInt throws.
''' </summary>
Friend Class CComparer
    Implements IComparer(Of String)

    Function Compare(x As String, y As String) As Integer Implements System.Collections.Generic.IComparer(Of String).Compare
        Dim sx() = Path.GetFileName(x).Substring(2).Split("."c)
        Dim sy() = Path.GetFileName(y).Substring(2).Split("."c)
        If CInt(sx(0)) <> CInt(sy(0)) Then
            Return CInt(sx(0)) - CInt(sy(0))
        Else
            If CInt(sx(1)) <> CInt(sy(1)) Then
                Return CInt(sx(1)) - CInt(sy(1))
            Else
                If CInt(sx(2)) <> CInt(sy(2)) Then
                    Return CInt(sx(2)) - CInt(sy(2))
                Else
                    Return CInt(sx(3)) - CInt(sy(3))
                End If
            End If
        End If
    End Function
End Class

''' <summary>
''' A parameter is kept as text in m_strVal; val converts between that text and the typed value
''' named by m_strType.
''' </summary>
Friend Class CParam
    Friend m_bOut As Boolean
    Friend m_strType As String
    Friend m_strVal As String
    Friend m_strName As String

    Public Property val As Object
        Get
            ' The string is the default, and the Select replaces it for typed slots.
            val = m_strVal
            Select Case m_strType
                Case "i"
                    val = CInt(m_strVal)
                Case "d"
                    val = CDbl(m_strVal)
                Case "b"
                    ' For b, any text other than "0" reads as True.
                    val = m_strVal <> "0"
            End Select
        End Get
        Set(ByVal value As Object)
            ' Empty or missing values for i, d and b become "0", so the getter's CInt or CDbl has
            ' a number to convert.
            If m_strType <> "s" AndAlso (value Is Nothing OrElse value.ToString = "") Then
                value = "0"
            End If

            m_strVal = value
            Select Case m_strType
                Case "b"
                    ' Booleans are normalized to "1" or "0". For example, True is stored as "1".
                    m_strVal = If(CBool(value), "1", "0")
            End Select
        End Set
    End Property
End Class
