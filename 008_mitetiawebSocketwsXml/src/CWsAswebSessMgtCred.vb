' Web-session service whose only dispatched function, fMobOrder, always throws. Every call
' therefore ends in a logged and rethrown exception after the base class's Process has run.
' fCheckRes parses a reply document, turns its first error into an exception and otherwise returns
' the reply's param element.
Imports System.Xml

Public Class CWsAswebSessMgtCred
	Inherits CWsSrvAsweb


	Private Shared m_gStrUrlSp As String = ""


	Public Sub New(ByVal strNs As String, ByVal strBinding As String)

		MyBase.New(strNs, strBinding)

		m_strName = "wsAswebSessMgtCred"
		m_strVer = "0.1"
		m_strErrSrcDefault = "WS_ASWEBSESSMGTCRED (" & Environment.MachineName & ")"

	End Sub


	Protected Overrides Sub Process()

		Try

			MyBase.Process()

			Select Case m_strFunc
				Case "fMobOrder"
					fMobOrder()

				Case Else
					Throw New Exception("unknown function")

			End Select

		Catch ex As Exception

			Logging.bfLogging.Write(
				"CWsAswebSessMgtCred::Process",
				"{e}",
				"EXCEPTION " & Pki.Identity.Pi2.Common.CMisc.gEx2Str(ex, 0)
			)

			Throw

		End Try

	End Sub


	Public Sub fMobOrder()

		Throw New Exception("no longer supported")

	End Sub


	Public Function fCheckRes(ByVal str As String) As XmlElement

		Dim vXmlDoc As New XmlDocument
		vXmlDoc.LoadXml(str)

		' Replaces the inherited namespace manager so that 'a' maps to the namespace of the
		' reply's root element. Members that read m_vXmlNamespaceManager afterwards see this
		' document's name table.
		m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDoc.NameTable)
		m_vXmlNamespaceManager.AddNamespace("a", vXmlDoc.DocumentElement.NamespaceURI)

		Dim vXmlElement = CType(
			vXmlDoc.SelectSingleNode("/a:res/a:errors/a:error[1]", m_vXmlNamespaceManager),
			XmlElement
		)
		' With no error present, the param element is returned, or Nothing when the reply has no
		' param.
		If vXmlElement Is Nothing Then
			vXmlElement = CType(vXmlDoc.SelectSingleNode("/a:res/a:param", m_vXmlNamespaceManager), XmlElement)
		Else
			Throw New Exception(vXmlElement.SelectSingleNode("a:descr", m_vXmlNamespaceManager).InnerText)
		End If

		Return vXmlElement

	End Function


End Class
