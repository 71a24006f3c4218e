' Makes sure a helper process, the bot, is running in the caller's Windows session, and starts it
' from a registry-configured command line if it is not. It then records the caller's user details
' in a per-user JSON list kept in the registry. Detection and launch settings come from
' HKEY_LOCAL_MACHINE. The users list is read from and written back to HKEY_CURRENT_USER, so each
' Windows user keeps a separate list. CUsers and CUser are the JSON shapes of that list, and
' Process accepts only fUserSet.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class CWsAswebSessBot
	Inherits Pki.Identity.Pi2.Common.CWsSrv


	Private Shared m_gObjectLock As Object = New Object
	Private Shared m_gbPending As Boolean = False

	Public Sub New(ByVal strNs As String, ByVal strBinding As String)

		MyBase.New(strNs, strBinding)

		m_strName = "wsAswebSessBot"
		m_strVer = "0.1"
		m_strErrSrcDefault = "WS_ASWEBSESSBOT (" & Environment.MachineName & ")"

	End Sub


	Protected Overrides Sub Process()

		Select Case m_strFunc
			Case "fUserSet"
				fUserSet()

			Case Else
				Throw New Exception("unknown function")

		End Select

	End Sub


	Public Sub fUserSet()

		Dim iDetectWaitMs As Integer = CInt(
			My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Mitetia\Middleware\3rdParty\bot", "detectWaitMs", "300"))
		Dim i As Integer

		Dim strBotPs As String

		strBotPs = CStr(
			My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Mitetia\Middleware\3rdParty\bot", "detect", ""))
		If strBotPs = "" Then Throw New Exception("bot\detect is empty")

		' The detect value must hold exactly two parts separated by ';'. Only the second part is
		' used, as the process name to search for.
		Dim vAstrBotPs() = strBotPs.Split(";")
		If vAstrBotPs.Length <> 2 Then Throw New Exception("length of bot\cmd is not 2")

		Dim strBotPname = vAstrBotPs(1)

		Dim strBotCmd As String = CStr(My.Computer.Registry.GetValue(
			"HKEY_LOCAL_MACHINE\SOFTWARE\Mitetia\Middleware\3rdParty\bot", "cmd", ""))
		If strBotCmd = "" Then Throw New Exception("bot\cmd is empty")
		strBotCmd = Environment.ExpandEnvironmentVariables(strBotCmd)

		' Splits the expanded command into an executable and its arguments. For the command "C:\x
		' y\b.exe" -q, with the quotes included, the closing quote sits at index 13, so i = 14.
		' The executable is the quoted text and the arguments are " -q", leading space kept. An
		' unquoted command with no space is all executable.
		Dim strBotArgs = ""
		If strBotCmd.StartsWith("""") Then
			i = strBotCmd.IndexOf("""", 1) + 1
		Else
			i = strBotCmd.IndexOf(" ", 0)
			If i < 0 Then i = strBotCmd.Length
		End If
		If i < strBotCmd.Length Then strBotArgs = strBotCmd.Substring(i)
		Dim strBotExeFilespec As String = strBotCmd.Substring(0, i)

		Dim vProcessCurrent As Diagnostics.Process = Diagnostics.Process.GetCurrentProcess()
		' Six checks at most, iDetectWaitMs apart. The bot is started once, when the first check
		' finds it absent. The jump to lblFound skips the i = 6 test, so the throw happens only when none
		' of the six checks found it.
		For i = 0 To 5
			Dim l = Diagnostics.Process.GetProcessesByName(strBotPname)
			For Each pp In l
				' Only a process in the same Windows session as this service process counts as
				' found.
				If pp.SessionId = vProcessCurrent.SessionId Then GoTo lblFound
			Next
			If i = 0 Then Diagnostics.Process.Start(strBotExeFilespec, strBotArgs)
			If i < 5 Then Threading.Thread.Sleep(iDetectWaitMs)
		Next
lblFound:
		If i = 6 Then Throw New Exception(String.Format("the bot run by [{0}] cannot be detected", strBotPname))

		Dim strUsers As String = CStr(My.Computer.Registry.GetValue(
			"HKEY_CURRENT_USER\SOFTWARE\Mitetia\Middleware\3rdParty\bot", "users", ""))

		' An absent users value reads as an empty string, which starts a fresh list.
		Dim vCUsers = If(
			( strUsers = "" ),
				New CUsers,
				JsonConvert.DeserializeObject(Of CUsers)(strUsers)
		)

		Dim dtNow = Date.Now
		Dim vCUser As New CUser

		vCUser.dt = dtNow
		With DirectCast(m_vXmlElement.SelectSingleNode("a:info", m_vXmlNamespaceManager), Xml.XmlElement)
			vCUser.o = .GetAttribute("o")
			vCUser.so = .GetAttribute("so")
			If vCUser.o = "" Then
				Throw New Exception("o expected")
			End If

			' Entries are keyed by the (o, so) pair. When none matches, vCUser itself is appended,
			' so the assignments below fill in that new entry.
			Dim vCUserEntry As CUser = Nothing
			For Each vCUser_i In vCUsers.users
				If vCUser_i.o = vCUser.o And vCUser_i.so = vCUser.so Then
					vCUserEntry = vCUser_i
					Exit For
				End If
			Next
			If vCUserEntry Is Nothing Then
				vCUserEntry = vCUser
				vCUsers.users.Add(vCUserEntry)
			End If

			' GetAttribute yields an empty string for a missing attribute. An absent pkgId,
			' pkgUser or lang therefore overwrites the stored value with empty text, including the
			' default lang of "1".
			vCUserEntry.pkgId = .GetAttribute("pkgId")
			vCUserEntry.pkgUser = .GetAttribute("pkgUser")
			vCUserEntry.lang = .GetAttribute("lang")

			vCUsers.dtModif = dtNow

			vCUserEntry.dt = dtNow
		End With

		' Dates are stored as yyyy/MM/dd HH:mm:ss, so fractions of a second are dropped.
		strUsers = JsonConvert.SerializeObject(
			vCUsers,
			New JsonSerializerSettings With {.DateFormatString = "yyyy/MM/dd HH:mm:ss"}
		)

		My.Computer.Registry.SetValue(
			"HKEY_CURRENT_USER\SOFTWARE\Mitetia\Middleware\3rdParty\bot",
			"users",
			strUsers
		)

	End Sub


End Class


Friend Class CUsers

	''' <summary>
	''' When the list is deserialized, a stored dtCreate replaces this construction time.
	''' </summary>
	Public dtCreate As Date = Date.Now
	Public dtModif As Date

	Public users As New List(Of CUser)

End Class


Friend Class CUser

	Public o As String
	Public so As String

	Public pkgId As String = ""
	Public pkgUser As String = ""
	Public lang As String = "1"

	Public dt As Date

End Class
