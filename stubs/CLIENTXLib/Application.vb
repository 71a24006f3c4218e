' Stand-in for CLIENTXLib, the COM library of the local smart-card middleware (a device host not to
' be had here). It answers the wsCredentialSc2Local req documents layer 1 sends, from the req and
' this machine: fMachineIdGet (machine and user ids), fEnumerate (the certificates of the user's
' personal store as PKI containers), fBeidApdu (each APDU answered by a card model with no files:
' SELECT 6A82, GET CHALLENGE random bytes 9000, others 6D00; a command under 4 bytes 6700).
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Namespace CLIENTXLib

    ''' <summary>
    ''' Application hands out a CWsCredentialSc2Local, whose Exchange parses the req, picks one of
    ''' three writers by the func attribute and lets it fill a StringBuilder. The writers read the
    ''' a: prefix through the namespace manager that Exchange sets at the start of each call. Any
    ''' exception, including XML that does not parse, becomes one err.gen error holding only its
    ''' message. Either way the answer is a res document that echoes the version, id and func that
    ''' were read, with empty values for any read that had not happened yet.
    ''' </summary>
    Public Interface IWsCredentialSc2Local
        Function Exchange(ByVal strReq As String) As String
    End Interface

    Public Class Application
        Public Function IWsCredentialSc2LocalCreate() As IWsCredentialSc2Local
            Return New CWsCredentialSc2Local()
        End Function
    End Class

    Friend Class CWsCredentialSc2Local
        Implements IWsCredentialSc2Local

        Friend Const STR_NS As String = "http://www.mitetia.com/pki/identity/pi2/ip/wsCredentialSc2Local"

        Private m_vXmlNamespaceManager As XmlNamespaceManager

        Public Function Exchange(ByVal strReq As String) As String Implements IWsCredentialSc2Local.Exchange
            Dim vXmlDocument As New XmlDocument()
            Dim strVer = "0.1", strId = "", strFunc = ""
            Dim vStringBuilder As New StringBuilder()
            Dim strErr As String = Nothing
            Try
                vXmlDocument.LoadXml(strReq)
                m_vXmlNamespaceManager = New XmlNamespaceManager(vXmlDocument.NameTable)
                m_vXmlNamespaceManager.AddNamespace("a", STR_NS)
                Dim vXmlElement = CType(vXmlDocument.SelectSingleNode("/a:req", m_vXmlNamespaceManager), XmlElement)
                If vXmlElement Is Nothing Then Throw New Exception("no req element in " & STR_NS)
                strVer = vXmlElement.GetAttribute("version")
                strId = vXmlElement.GetAttribute("id")
                strFunc = vXmlElement.GetAttribute("func")
                Dim vXmlElementParam = CType(vXmlElement.SelectSingleNode("a:param", m_vXmlNamespaceManager), XmlElement)
                Select Case strFunc
                    Case "fMachineIdGet" : machineIdGet(vStringBuilder)
                    Case "fEnumerate" : enumerate(vXmlElementParam, vStringBuilder)
                    Case "fBeidApdu" : beidApdu(vXmlElementParam, vStringBuilder)
                    Case Else : Throw New Exception("unknown function " & strFunc)
                End Select
            Catch ex As Exception
                strErr = ex.Message
            End Try

            Dim vStringBuilderRes As New StringBuilder()
            vStringBuilderRes.AppendFormat("<?xml version=""1.0"" encoding=""utf-8"" ?><res xmlns=""{0}"" version=""{1}"" id=""{2}"" func=""{3}""><header host=""{4}""/>",
                                           STR_NS, esc(strVer), esc(strId), esc(strFunc), esc(Environment.MachineName))
            If strErr Is Nothing Then
                vStringBuilderRes.Append("<param>").Append(vStringBuilder.ToString()).Append("</param>")
            Else
                vStringBuilderRes.AppendFormat("<errors><error><objectName>err.gen</objectName><src>CLIENTXLib ({0})</src><ctxt>processing {1}</ctxt><descr>{2}</descr><detail/></error></errors>",
                                               esc(Environment.MachineName), esc(strFunc), esc(strErr))
            End If
            Return vStringBuilderRes.Append("</res>").ToString()
        End Function

        ' machine id: a digest of the machine name; sid: the user
        Private Sub machineIdGet(ByVal vStringBuilder As StringBuilder)
            Dim aByte As Byte()
            Using vSHA1 = SHA1.Create()
                aByte = vSHA1.ComputeHash(Encoding.UTF8.GetBytes(Environment.MachineName.ToUpperInvariant()))
            End Using
            vStringBuilder.AppendFormat("<mid>{0}</mid><sid>{1}</sid>", BitConverter.ToString(aByte).Replace("-", ""), esc(Environment.UserName))
        End Sub

        ' one cont a certificate of CurrentUser\My; certh is its SHA-1 thumbprint in base64
        Private Sub enumerate(ByVal vXmlElementParam As XmlElement, ByVal vStringBuilder As StringBuilder)
            Dim vXmlNode = vXmlElementParam.SelectSingleNode("a:env", m_vXmlNamespaceManager)
            Dim vX509Store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
            vX509Store.Open(OpenFlags.ReadOnly)
            Try
                vStringBuilder.AppendFormat("<conts env=""{0}"">", esc(If(vXmlNode Is Nothing, "", vXmlNode.InnerText)))
                For Each vX509Certificate2 In vX509Store.Certificates
                    Dim aByte(19) As Byte
                    For i = 0 To 19
                        aByte(i) = Convert.ToByte(vX509Certificate2.Thumbprint.Substring(i * 2, 2), 16)
                    Next
                    vStringBuilder.AppendFormat("<cont type=""PKI[pi2/p12.can]"" subject=""{0}""><digest><certh>{1}</certh></digest></cont>",
                                                esc(vX509Certificate2.Subject), Convert.ToBase64String(aByte))
                Next
                vStringBuilder.Append("</conts>")
            Finally
                vX509Store.Close()
            End Try
        End Sub

        ' each cmd's text is an APDU in hex; the answer is set as its res attribute
        Private Sub beidApdu(ByVal vXmlElementParam As XmlElement, ByVal vStringBuilder As StringBuilder)
            Dim vXmlElementCmds = CType(vXmlElementParam.SelectSingleNode("a:cmds", m_vXmlNamespaceManager), XmlElement)
            If vXmlElementCmds Is Nothing Then Throw New Exception("no cmds")
            For Each vXmlElement As XmlElement In vXmlElementCmds.SelectNodes("a:cmd", m_vXmlNamespaceManager)
                vXmlElement.SetAttribute("res", apdu(vXmlElement.InnerText.Trim().Replace(" ", "")))
            Next
            vStringBuilder.Append(vXmlElementCmds.OuterXml.Replace(String.Format(" xmlns=""{0}""", STR_NS), ""))
        End Sub

        Private Function apdu(ByVal strHex As String) As String
            If strHex.Length < 8 Then Return "6700"
            Select Case strHex.Substring(2, 2).ToUpperInvariant()
                Case "A4" : Return "6A82"
                Case "84"
                    Dim iLe = If(strHex.Length >= 10, Convert.ToInt32(strHex.Substring(8, 2), 16), 8)
                    Dim aByte(If(iLe = 0, 256, iLe) - 1) As Byte
                    Using vRNG = RandomNumberGenerator.Create()
                        vRNG.GetBytes(aByte)
                    End Using
                    Return BitConverter.ToString(aByte).Replace("-", "") & "9000"
                Case Else : Return "6D00"
            End Select
        End Function

        Private Shared Function esc(ByVal str As String) As String
            Return Security.SecurityElement.Escape(If(str, ""))
        End Function
    End Class

End Namespace
