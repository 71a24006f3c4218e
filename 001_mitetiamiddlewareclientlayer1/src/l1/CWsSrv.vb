Imports System.Xml
Imports System.Text
Imports Mitetia.Pki.Identity.Pi2.Common

Namespace l1
''' <summary>
''' Base for the services. Exchange parses the request and picks a service instance by root
''' namespace through the factory. Exchange1 validates the envelope and calls Process. ResBuild
''' wraps the param content or errors into the res reply.
''' </summary>
Public Class CWsSrv
    Inherits CWs

    ''' <summary>
    ''' A value of -1 logs successful exchanges' input and output in full. A non-negative value cuts
    ''' each to that many characters. Error exchanges are always logged in full.
    ''' </summary>
    Public Shared m_giLogLenMaxParam As Integer = -1

    Public m_vStringBuilderResParam As StringBuilder
    Public m_strBinding As String = "UNK"
    Public m_vdgfCreateObject As dgfCreateObject
    Public m_vObject As Object

    Public Sub New()
        Me.New("", "")
    End Sub

    Public Sub New(ByVal strNs As String, ByVal strBinding As String)
        MyBase.New(strNs)
        m_vStringBuilderRes = New StringBuilder()
        m_vStringBuilderResParam = New StringBuilder()
        m_strBinding = strBinding

    End Sub

    ''' <summary>
    ''' Runs on a dispatcher instance, while the real work happens on the instance the factory
    ''' creates. The Finally block builds the reply from that instance, or from Me if creation
    ''' failed, and copies its error list back.
    ''' </summary>
    Public Function Exchange(ByVal strXml As String, ByVal strBinding As String, ByVal vdgfCreateObject As dgfCreateObject, Optional vObject As Object = Nothing) As String
        Dim vXmlDocument As XmlDocument = New XmlDocument()
        Dim vCWsSrv As CWsSrv = Nothing

        Try
            Try
                gXmlLoadSecure(vXmlDocument, strXml)
                m_vXmlElement = vXmlDocument.DocumentElement
            Catch ex As Exception
                ' A parse failure is recorded as err.xml.syntax.
                ThrowCError(New CError("err.xml.syntax", "", "xml parsing of the request", "bad syntax", ex.Message), False, True)
            End Try

            vCWsSrv = CWsSrvFactory.m_gCWsSrvFactory.CreateCWsSrv(vXmlDocument.DocumentElement.NamespaceURI, strBinding)
            vCWsSrv.m_vXmlElement = m_vXmlElement
            vCWsSrv.m_vdgfCreateObject = vdgfCreateObject
            vCWsSrv.m_vObject = vObject

            vCWsSrv.Exchange1(vXmlDocument)
        Catch ex As Exception
            ' If the factory call failed, the error is recorded on this dispatcher instance so
            ' that Finally still has an instance to build the reply from.
            If vCWsSrv Is Nothing Then vCWsSrv = Me
            vCWsSrv.ThrowCError(New CError("", "", "processing the request", ex.Message, ""), True, False)
        Finally
            Exchange = vCWsSrv.ExchangeTerm(strXml)
            m_vArrayListCError = vCWsSrv.m_vArrayListCError
        End Try
    End Function

    Public Function ExchangeTerm(ByVal strXml As String) As String
        ResBuild()

        ExchangeTerm = m_vStringBuilderRes.ToString()

        m_strParamIn = strXml
        m_strParamOut = ExchangeTerm

        If m_vArrayListCError.Count > 0 Then
            LogExch(True)
        Else
            LogExch(False)
        End If
    End Function

    Public Overrides Sub LogExch(ByVal bErr As Boolean)
        If (bErr) Then
            CGlobal.log.WriteFmt("CWsSrvImpl::Exchange", "{e}", "WS ERROR {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]", New Object() {m_strName, m_strFunc, m_strHost, CWs.m_gstrHost, m_strParamIn, m_strParamOut})
        Else
            Dim strParamIn As String
            Dim strParamOut As String

            If m_giLogLenMaxParam = -1 Then
                strParamIn = m_strParamIn
                strParamOut = m_strParamOut
            Else
                ' For example, with a limit of 100, a 250-character input logs its first 100
                ' characters and a 40-character input logs all 40.
                strParamIn = m_strParamIn.Substring(0, Math.Min(m_strParamIn.Length, m_giLogLenMaxParam))
                strParamOut = m_strParamOut.Substring(0, Math.Min(m_strParamOut.Length, m_giLogLenMaxParam))
            End If

            CGlobal.log.WriteFmt("CWsSrvImpl::Exchange", "", "WS {0}::{1} {2} -> {3} IN=[{4}] OUT=[{5}]", New Object() {m_strName, m_strFunc, m_strHost, CWs.m_gstrHost, strParamIn, strParamOut})
        End If
    End Sub

    ''' <summary>
    ''' Checks the req root, version, id, func, header host and param. It then narrows m_vXmlElement
    ''' to the param element, so Process selects children of param with "a" bound to the service
    ''' namespace.
    ''' </summary>
    Private Function Exchange1(ByVal vXmlDocument As XmlDocument) As String
        Exchange1 = ""

        m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDocument.NameTable)
        m_vXmlNamespaceManager.AddNamespace("a", m_strNs)

        m_vCError.m_strObjectName = "err.xml.valid"
        m_vCError.m_strCtxt = "general validation of the request"
        m_vCError.m_strDescr = "the XML is not valid"

        m_vXmlElement = CType(SelectSingleNodeCheck(m_vCError, "/a:req", "", Nothing, True), XmlElement)

        Dim strVerIn As String = SelectSingleNodeCheck(m_vCError, "@version", "", Nothing, True).Value

        ' A service version of "*" accepts any request version and echoes it back. Otherwise the
        ' strings must match exactly; for example, request "0.2" against "0.1" fails as
        ' err.xml.valid.version.
        If m_strVer = "*" Then
            m_strVer = strVerIn
        ElseIf strVerIn <> m_strVer Then
            m_vCError.m_strObjectName += ".version"
            m_vCError.m_strDescr = "bad version"
            m_vCError.m_strDetail = strVerIn + " is not " + m_strVer
            ThrowCError(m_vCError, False, True)
        End If

        m_strId = SelectSingleNodeCheck(m_vCError, "@id", "", Nothing, True).Value
        m_strFunc = SelectSingleNodeCheck(m_vCError, "@func", "", Nothing, True).Value

        m_strHost = SelectSingleNodeCheck(m_vCError, "a:header/@host", "", Nothing, True).Value

        m_vXmlElement = CType(SelectSingleNodeCheck(m_vCError, "a:param", "", Nothing, True), XmlElement)
        m_strParamIn = XmlElemGetWithnoDefaultNs(m_vXmlElement, False)

        m_vStringBuilderResParam.Length = 0
        ' Clears the error template so only details set during Process count. If Process throws
        ' with no object name set, the exception goes up unchanged to Exchange.
        m_vCError.Clear()

        Try
            Process()
        Catch ex As Exception
            If m_vCError.m_strObjectName = "" Then Throw

            If m_vCError.m_strCtxt = "" Then m_vCError.m_strCtxt = "processing " + m_strFunc

            If m_vCError.m_strDescr = "" Then m_vCError.m_strDescr = ex.Message

            Me.ThrowCError(m_vCError, False, False)
        End Try
    End Function

    Protected Overridable Sub Process()
    End Sub

    Public Overridable Sub ResBuild()
        ' m_strParamOut is also what LogExch writes as OUT.
        m_strParamOut = "<param>" + m_vStringBuilderResParam.ToString() + "</param>"

        m_vStringBuilderRes.Length = 0
        m_vStringBuilderRes.Append("<?xml version=""1.0"" encoding=""utf-8"" ?>")
        m_vStringBuilderRes.AppendFormat("<res xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}"" >", m_strNs, System.Security.SecurityElement.Escape(m_strVer), System.Security.SecurityElement.Escape(m_strId), System.Security.SecurityElement.Escape(m_strFunc))

        ' The timestamp is UTC, to the second, with a trailing Z.
        m_vStringBuilderRes.Append(String.Format("<header host=""{0}"" dt=""{1:yyyy-MM-ddTHH:mm:ssZ}""/>", m_gstrHost, DateTime.UtcNow))

        ' If any error is recorded, an errors list replaces the param content.
        If m_vArrayListCError.Count > 0 Then
            ResBuildError()
        Else
            m_vStringBuilderRes.Append(m_strParamOut)
        End If

        m_vStringBuilderRes.Append("</res>")
    End Sub

    Private Sub ResBuildError()
        m_vStringBuilderRes.Append("<errors>")

        Dim vCError As CError
        For Each vCError In m_vArrayListCError
            vCError.Dump(m_vStringBuilderRes)
        Next

        m_vStringBuilderRes.Append("</errors>")
    End Sub

    ''' <summary>
    ''' Callback handed through Exchange to the service instance that handles the request.
    ''' </summary>
    Public Delegate Function dgfCreateObject(ByVal strObjectSpec As String) As Object

End Class
End Namespace
