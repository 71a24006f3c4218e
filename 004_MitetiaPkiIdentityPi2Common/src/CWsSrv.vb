' Implements the server side of an XML request/response web service. Exchange parses the request
' string and asks CWsSrvFactory.m_gCWsSrvFactory for a concrete CWsSrv that matches the root
' element's namespace and the binding. It copies the parsed root element, the creation delegate
' and the caller's object onto that instance, then runs the template Exchange1. Exchange1
' validates the req envelope, reads its version, id, func, header host and param, and calls the
' overridable Process, which writes the reply body into m_vStringBuilderResParam. In the Finally
' step, ExchangeTerm on whichever instance was reached builds the res document, either the param
' body or the list of recorded errors, and logs the exchange.
Imports Mitetia.Logging
Imports System.Text
Imports System.Xml

Public Class CWsSrv
  Inherits CWs

#Region "types"
  ''' <summary>
  ''' Callback type that turns an object specification string into an object; Exchange hands it to
  ''' the concrete server for XML requests.
  ''' </summary>
  Public Delegate Function dgfCreateObject(
    ByVal strObjectSpec As String) As Object

#End Region

#Region "config static members"
  '-1=no limits
  Public Shared m_giLogLenMaxParam As Integer = -1

#End Region

#Region "members"

  ''' <summary>
  ''' Body of the reply's param element; Exchange1 empties it before Process runs, and ResBuild
  ''' wraps it in a param element.
  ''' </summary>
  Public m_vStringBuilderResParam As StringBuilder

  ''' <summary>
  ''' Stays "UNK" only if no constructor sets it; the parameterless constructor passes "", so it
  ''' becomes "".
  ''' </summary>
  Public m_strBinding As String = "UNK"

  'used for XML requests
  Public m_vdgfCreateObject As CWsSrv.dgfCreateObject

  ''' <summary>
  ''' Optional caller object passed through Exchange; it is Nothing when the argument is omitted.
  ''' </summary>
  Public m_vObject As Object

#End Region

#Region "constructors"

  Public Sub New()
    Me.New("", "")
  End Sub

  ''' <summary>
  ''' Both builders are created here because ResBuild and Exchange1 use them without null checks.
  ''' </summary>
  Public Sub New(ByVal strNs As String,
    ByVal strBinding As String)

    MyBase.New(strNs)
    m_strBinding = strBinding
    m_vStringBuilderRes = New StringBuilder()
    m_vStringBuilderResParam = New StringBuilder()

  End Sub

#End Region

#Region "methods"

  'exchange: get an instance based on target namespace 
  'and delegate to this instance

  Public Function Exchange(ByVal strXml As String,
    ByVal strBinding As String,
    ByVal vdgfCreateObject As dgfCreateObject,
    Optional ByVal vObject As Object = Nothing) As String

#Region "locals"
    Dim cWsSrvBase As CWsSrv
    Dim vXmlDocumentL As New XmlDocument()

#End Region

    ' Starts as Nothing so the Catch can tell whether the factory produced a concrete server.
    cWsSrvBase = Nothing

    Try
      Try
        'parse xml
        CWs.gXmlLoadSecure(vXmlDocumentL, strXml)

        ' The root is stored on this instance first, then copied to the concrete server below.
        m_vXmlElement = vXmlDocumentL.DocumentElement

      Catch exL As Exception
        'xml syntax err
        ThrowCError(New CError("err.xml.syntax",
          "", "xml parsing of the request",
          "bad syntax", exL.Message), False, True)

      End Try

      'create the r.a.
      cWsSrvBase = CWsSrvFactory.m_gCWsSrvFactory.CreateCWsSrv(
        vXmlDocumentL.DocumentElement.NamespaceURI, strBinding)

      'r.o
      cWsSrvBase.m_vXmlElement = m_vXmlElement
      cWsSrvBase.m_vdgfCreateObject = vdgfCreateObject
      cWsSrvBase.m_vObject = vObject

      ' The return value is discarded; the reply comes only from the builders, through
      ' ExchangeTerm.
      cWsSrvBase.Exchange1(vXmlDocumentL)

    Catch ex As Exception
      'concrete class exception
      If (cWsSrvBase Is Nothing) Then
        ' If parsing or the factory failed, this instance records the error and builds the reply
        ' itself.
        cWsSrvBase = Me

      End If
      cWsSrvBase.ThrowCError(New CError("",
        "", "processing the request",
        ex.Message, ""), True, False)

    Finally
      ' The reply text and the log line come from the instance that did the work, so its
      ' namespace, version, id and func appear in the res element.
      Exchange = cWsSrvBase.ExchangeTerm(strXml)
      ' Shares the error list object with the concrete server, so the caller of Exchange sees the
      ' errors that server recorded.
      Me.m_vArrayListCError = cWsSrvBase.m_vArrayListCError

    End Try

  End Function


  ''' <summary>
  ''' Builds the reply, then overwrites m_strParamIn and m_strParamOut with the whole request and
  ''' the whole reply, so that the log shows the full exchange rather than just the param parts.
  ''' </summary>
  Function ExchangeTerm(ByVal strXml As String) As String

    ResBuild()

    'result
    ExchangeTerm = m_vStringBuilderRes.ToString()

    'parameters
    m_strParamIn = strXml
    m_strParamOut = ExchangeTerm

    If (Me.m_vArrayListCError.Count > 0) Then
      LogExch(True)

    Else
      LogExch(False)

    End If

  End Function

  ''' <summary>
  ''' The error branch logs IN and OUT in full. The success branch cuts each one to
  ''' m_giLogLenMaxParam characters: with a limit of 200 and a reply of 1500 characters, the first
  ''' 200 are logged, and with -1 both are logged whole.
  ''' </summary>
  Public Overrides Sub LogExch(ByVal bErr As Boolean)

#Region "locals"
    Dim strParamIn As String
    Dim strParamOut As String

#End Region

    If bErr Then
      bfLogging.WriteFmt("CWsSrvImpl::Exchange", "{e}",
        "WS ERROR {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]",
        Me.m_strName, Me.m_strFunc, Me.m_strHost,
        CWs.m_gstrHost,
        Me.m_strParamIn, Me.m_strParamOut)

    Else
      If m_giLogLenMaxParam = -1 Then
        'no limits
        strParamIn = Me.m_strParamIn
        strParamOut = Me.m_strParamOut
      Else
        ' Math.Min keeps Substring in range when the text is shorter than the limit.
        strParamIn = Me.m_strParamIn.Substring(0, Math.Min(Me.m_strParamIn.Length, m_giLogLenMaxParam))
        strParamOut = Me.m_strParamOut.Substring(0, Math.Min(Me.m_strParamOut.Length, m_giLogLenMaxParam))
      End If
      bfLogging.WriteFmt("CWsSrvImpl::Exchange", "",
        "WS {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]",
        Me.m_strName, Me.m_strFunc, Me.m_strHost,
        CWs.m_gstrHost,
        strParamIn, strParamOut)

    End If

  End Sub

  'template routine


  Private Function Exchange1(ByVal vXmlDocument As XmlDocument) As String

#Region "locals"
    Dim strRes As String = ""

#End Region

    ' Prefix "a" is bound to this server's namespace, so "/a:req" matches only a root in that
    ' namespace.
    m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDocument.NameTable)
    m_vXmlNamespaceManager.AddNamespace("a", m_strNs)

    'root check
    m_vCError.m_strObjectName = "err.xml.valid"
    m_vCError.m_strCtxt = "general validation of the request"
    ' m_vCError is the error template passed to every lookup below.
    m_vCError.m_strDescr = "the XML is not valid"

    m_vXmlElement = SelectSingleNodeCheck(m_vCError,
      "/a:req", "", Nothing, True)

    'version
    Dim strVer As String = SelectSingleNodeCheck(m_vCError,
      "@version", "", Nothing, True).Value
    ' A version of "*" accepts any request version and adopts it, so the reply echoes it.
    ' Otherwise the strings must match exactly: a server at "1.0" receiving "1.1" fails with
    ' err.xml.valid.version and the detail "1.1 is not 1.0".
    If m_strVer = "*" Then
      m_strVer = strVer

    ElseIf strVer <> m_strVer Then
      m_vCError.m_strObjectName += ".version"
      m_vCError.m_strDescr = "bad version"
      m_vCError.m_strDetail = (strVer + " is not " + m_strVer)
      ThrowCError(m_vCError, False, True)

    End If

    'id
    m_strId = SelectSingleNodeCheck(m_vCError,
      "@id", "", Nothing, True).Value

    'func
    m_strFunc = SelectSingleNodeCheck(m_vCError,
      "@func", "", Nothing, True).Value

    'header host
    m_strHost = SelectSingleNodeCheck(m_vCError,
      "a:header/@host", "", Nothing, True).Value

    m_vXmlElement = SelectSingleNodeCheck(m_vCError,
      "a:param", "", Nothing, True)
    m_strParamIn = CWs.XmlElemGetWithnoDefaultNs(m_vXmlElement, False)

    'ojo el particular
    m_vStringBuilderResParam.Length = 0

    ' Cleared so that a non-empty object name after a failure means the concrete Process filled it
    ' in. An empty name means the error was already recorded, so the exception is rethrown as it
    ' is.
    m_vCError.Clear()

    Try
      Process()

    Catch ex As Exception
      If m_vCError.m_strObjectName = "" Then
        'already completed by the called routines
        Throw
      End If

      If m_vCError.m_strCtxt = "" Then
        ' For example, func "getUser" gives the context "processing getUser".
        m_vCError.m_strCtxt = "processing " + m_strFunc
      End If

      If m_vCError.m_strDescr = "" Then
        m_vCError.m_strDescr = ex.Message
      End If

      ThrowCError(m_vCError, False, False)
    End Try

    Exchange1 = strRes

  End Function

  ''' <summary>
  ''' Hook for concrete servers; here it does nothing, so the reply carries an empty param element.
  ''' </summary>
  Protected Overridable Sub Process()
  End Sub

  Private Sub ResBuild()

    'result
    m_strParamOut = "<param>" + m_vStringBuilderResParam.ToString() +
      "</param>"

    ' Resetting Length lets the same builder be reused on each exchange.
    m_vStringBuilderRes.Length = 0

    m_vStringBuilderRes.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>")
    m_vStringBuilderRes.AppendFormat(
      "<res xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}"" >",
      m_strNs, System.Security.SecurityElement.Escape(m_strVer),
      System.Security.SecurityElement.Escape(m_strId), System.Security.SecurityElement.Escape(m_strFunc))
    ' In this format T and Z are copied literally around a UTC time.
    m_vStringBuilderRes.Append(
      String.Format("<header host=""{0}"" dt=""{1:yyyy-MM-ddTHH:mm:ssZ}""/>",
      CWs.m_gstrHost, DateTime.UtcNow))

    ' Any recorded error replaces the param body completely, even if Process wrote output.
    If (Me.m_vArrayListCError.Count > 0) Then
      ResBuildError()

    Else
      m_vStringBuilderRes.Append(m_strParamOut)

    End If
    m_vStringBuilderRes.Append(
      "</res>")

  End Sub

  ''' <summary>
  ''' Each CError writes its own XML into the errors element through Dump.
  ''' </summary>
  Private Sub ResBuildError()

    m_vStringBuilderRes.Append("<errors>")
    For Each vCError As CError In
        Me.m_vArrayListCError
      vCError.Dump(m_vStringBuilderRes)

    Next

    m_vStringBuilderRes.Append("</errors>")

  End Sub

#End Region

End Class
