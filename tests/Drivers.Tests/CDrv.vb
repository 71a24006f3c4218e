Public Module CDrv
	Public Function fQ(strGuid As String, Optional strText As String = "") As String
		Return String.Format("<query guid=""{0}"">{1}</query>", strGuid, strText)
	End Function
End Module

''' <summary>copies of the engine's folder (this output) whose servers listen on free loopback ports,
''' started as the README starts the engine, with their own registry (MONO_REGISTRY_PATH for HKLM,
''' HOME for HKCU) and log; the processes they start are ended after</summary>
Public Class CEngine
	Implements IDisposable

	Public ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), "drivers_" & Guid.NewGuid().ToString("N"))
	Public ReadOnly m_iPortGlob As Integer = gPortFree()
	Public ReadOnly m_iPortSess As Integer = gPortFree()
	Public m_bLaunch As Boolean
	Public m_strBot As String = "drv" & Guid.NewGuid().ToString("N").Substring(0, 9)
	Private ReadOnly m_vListCEngineDir As New List(Of CEngineDir)

	''' <summary>starts the engine of a type (g or s) and returns its server's port</summary>
	Public Function fStart(strType As String) As Integer
		Dim v As New CEngineDir(Path.Combine(m_strDir, strType))
		m_vListCEngineDir.Add(v)
		v.configEdit(Function(str) str.Replace("10219", m_iPortGlob.ToString()).Replace("10220", m_iPortSess.ToString()).Replace("10230", gPortFree().ToString()).Replace("security=""Tls""", "security=""None""").
			Replace("bLaunch=""0""", If(m_bLaunch, "bLaunch=""1""", "bLaunch=""0""")))
		v.m_vDictEnv("MONO_REGISTRY_PATH") = Path.Combine(m_strDir, "reg")
		v.m_vDictEnv("HOME") = Path.Combine(m_strDir, "home")
		v.m_vDictEnv("TMPDIR") = m_strDir
		v.fStart(strType)
		Return If(strType = "g", m_iPortGlob, m_iPortSess)
	End Function

	''' <summary>the file in which Mono keeps a key's values (set before the engines start)</summary>
	Private Function fnReg(strKey As String) As String
		Dim astr = strKey.Split({"\"c}, 2)
		Dim strRoot = If(astr(0) = "HKEY_CURRENT_USER", Path.Combine(m_strDir, "home", ".mono", "registry", "CurrentUser"), Path.Combine(m_strDir, "reg", "LocalMachine"))
		Return Path.Combine(strRoot, astr(1).ToLowerInvariant().Replace("\"c, "/"c), "values.xml")
	End Function


	Public Sub regSet(strKey As String, strName As String, strVal As String)
		Dim fn = fnReg(strKey)
		Dim d = If(File.Exists(fn), XDocument.Load(fn), New XDocument(<values/>))
		d.Root.Add(<value name=<%= strName %> type="string"><%= strVal %></value>)
		Directory.CreateDirectory(Path.GetDirectoryName(fn))
		d.Save(fn)
	End Sub

	Public Function fRegGet(strKey As String, strName As String) As String
		Dim fn = fnReg(strKey)
		Return If(File.Exists(fn), XDocument.Load(fn).Root.Elements().Where(Function(x) x.@name = strName).Select(Function(x) x.Value).FirstOrDefault(), Nothing)
	End Function

	Public Function fBots() As Process()
		Return Process.GetProcessesByName(m_strBot)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		For Each v In m_vListCEngineDir
			v.Dispose()
		Next
		For Each p In fBots()
			Try
				p.Kill()
				p.WaitForExit(5000)
			Catch
			End Try
		Next
		Try
			Directory.Delete(m_strDir, True)
		Catch
		End Try
	End Sub
End Class
