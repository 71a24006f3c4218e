' Runs a batch of smart-card APDU commands for a web-session request. It wraps the request's cmds
' content in a fBeidApdu request and exchanges it through the layer1 client. The cmds element of
' the response is returned as the result parameter. Process dispatches on m_strFunc and logs any
' exception before rethrowing it. A shared flag, guarded by a shared lock, lets only one exchange
' run at a time across all instances of the class.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class CWsAswebSessApdu
	Inherits Pki.Identity.Pi2.Common.CWsSrv

	''' <summary>
	''' Set and cleared only under m_gObjectLock. A second caller fails at once instead of waiting
	''' for the running exchange.
	''' </summary>
	Private Shared m_gbPending As Boolean = False
	Private Shared m_gObjectLock As Object = New Object


	Public Sub New(ByVal strNs As String, ByVal strBinding As String)

		MyBase.New(strNs, strBinding)

		m_strName = "wsAswebSessApdu"
		m_strVer = "0.1"
		m_strErrSrcDefault = "WS_ASWEBSESSAPDU (" & Environment.MachineName & ")"

	End Sub


	Protected Overrides Sub Process()

		Try

			Select Case m_strFunc
				Case "fCmdsExec"
					fCmdsExec()

				Case Else
					Throw New Exception("unknown function")

			End Select

		Catch ex As Exception

			Logging.bfLogging.Write(
				"CWsAswebSessApdu::Process",
				"{e}",
				"EXCEPTION " & Pki.Identity.Pi2.Common.CMisc.gEx2Str(ex, 0)
			)

			Throw

		End Try

	End Sub


	Public Sub fCmdsExec()

		SyncLock (m_gObjectLock)
			' The flag is claimed before the Try, so a caller rejected here never reaches the
			' Finally and cannot clear the flag that the running exchange holds.
			If Not m_gbPending Then
				m_gbPending = True
			Else
				Throw New Exception("already an operation pending")
			End If
		End SyncLock

		Try

			Dim strMsgReq = hlpXmlElemGetWithnoDefaultNs(m_vXmlElement, "a:cmds", False)

			strMsgReq = String.Format(
				"<req xmlns=""{0}"" version=""0.1"" id=""1"" func=""fBeidApdu"">" &
				"<header host=""{1}""/>" &
				"<param>{2}</param></req>",
				"http://www.mitetia.com/pki/identity/pi2/ip/wsCredentialSc2Local",
				Environment.MachineName,
				strMsgReq
			)

			Logging.bfLogging.Write("CWsAswebSessApdu", "", "will use layer1")

			Dim vCMain As New mitetia.middleware.client.layer1.CMain
			Dim strMsgRes As String = vCMain.exchange(strMsgReq)

			Dim vXmlDoc As New Xml.XmlDocument
			vXmlDoc.LoadXml(strMsgRes)

			Dim vXmlNamespaceManager As New Xml.XmlNamespaceManager(vXmlDoc.NameTable)
			vXmlNamespaceManager.AddNamespace("a", "http://www.mitetia.com/pki/identity/pi2/ip/wsCredentialSc2Local")

			Dim vXmlElement = DirectCast(
				vXmlDoc.DocumentElement.SelectSingleNode("/a:res/a:errors/a:error", vXmlNamespaceManager),
				Xml.XmlElement
			)

			If vXmlElement IsNot Nothing Then

				' The ctxt text becomes the exception message. Errors whose ctxt contains either
				' of the two CApdu::open texts are still thrown but are not logged.
				strMsgRes = vXmlElement.SelectSingleNode("a:ctxt", vXmlNamespaceManager).InnerText
				If (strMsgRes.IndexOf("SCardListReadersA in function CApdu::open") = -1) And (strMsgRes.IndexOf("2 in function CApdu::open") = -1) Then
					Logging.bfLogging.WriteFmt("CWsAswebSessApdu::fCmdsExec", "{e}", "{0}", vXmlElement.OuterXml)
				End If
				Throw New Exception(strMsgRes)
			End If

			vXmlElement = DirectCast(
				vXmlDoc.DocumentElement.SelectSingleNode("/a:res/a:param/a:cmds", vXmlNamespaceManager),
				Xml.XmlElement
			)

			' The default namespace declaration is removed from the copied markup, so the returned
			' cmds element carries no namespace of its own in the reply.
			m_vStringBuilderResParam.Append(
				vXmlElement.OuterXml.Replace(String.Format(" xmlns=""{0}""", "http://www.mitetia.com/pki/identity/pi2/ip/wsCredentialSc2Local"), "")
			)

		Finally
			SyncLock (m_gObjectLock)
				m_gbPending = False
			End SyncLock
		End Try

	End Sub


End Class
