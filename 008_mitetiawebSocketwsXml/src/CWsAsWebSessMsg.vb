Imports System.IO.Compression
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml

Imports mitetia.webSocket.wsXml.msg
Imports Mitetia.Logging

''' <summary>
''' Routes session-message requests to the matching CNode handler, passing itself so the handler can
''' read the request.
''' </summary>
Public Class CWsAsWebSessMsg
	Inherits CWsSrvAsweb

	''' <summary>
	''' Set in Process before dispatch so the CNode handlers can read it.
	''' </summary>
	Friend m_vXmlElementInfo As XmlElement


	Public Sub New(ByVal strNs As String, ByVal strBinding As String)

		MyBase.New(strNs, strBinding)

		m_strName = "wsAswebSessMsg"
		m_strVer = "0.1"
		m_strErrSrcDefault = "WS_ASWEBSESSMSG (" & Environment.MachineName & ")"

	End Sub


	Protected Overrides Sub Process()

		' The base processing runs first, and only then are m_vXmlElement, m_vXmlNamespaceManager
		' and m_strFunc read below.
		MyBase.Process()

		' The a prefix resolves through m_vXmlNamespaceManager, and when no info child matches,
		' DirectCast yields Nothing, which the check below rejects.
		m_vXmlElementInfo = DirectCast(
			m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager),
			XmlElement
		)
		' Every function, fDump included, requires an info element.
		If m_vXmlElementInfo Is Nothing Then
			Throw New Exception("info element expected")
		End If

		' m_strFunc selects exactly one handler, and each handler receives this instance.
		Select Case m_strFunc
			Case "fDump"
				CNode.gWsDump(Me)

			Case "fMsgDelete"
				CNode.gWsMsgDelete(Me)

			Case "fNodeCreate"
				CNode.gWsNodeCreate(Me)

			Case "fNodeDelete"
				CNode.gWsNodeDelete(Me)

			Case "fPost"
				CNode.gWsPost(Me)

			Case "fPush"
				CNode.gWsPush(Me)

			Case "fReadNext"
				CNode.gWsReadNext(Me)

			Case "fSubscribeOff"
				CNode.gWsSubscribeOff(Me, "")

			Case "fSubscribeOn"
				CNode.gWsSubscribeOn(Me)

			' Any function name not listed above fails the request here.
			Case Else
				Throw New Exception("unknown function")

		End Select

	End Sub


End Class
