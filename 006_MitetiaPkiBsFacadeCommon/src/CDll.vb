' Wraps one native library loaded through kernel32, resolves exported function addresses from its
' handle, and offers a realloc-style helper over CoTaskMem. The constructor either stores a valid
' handle or throws with the Win32 error, so fptr always works on a loaded module until dispose is
' called. dispose frees the handle and zeroes it, so later calls do nothing.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Mitetia.Logging
Public Class CDll
	Public m_Fn As String
	Public m_vIntPtr As IntPtr
	Public m_vCLoggingEnvironment As CLoggingEnvironment

	<DllImport("kernel32.dll", SetLastError:=True)>
	Public Shared Function FreeLibrary(hModule As IntPtr) As Boolean
	End Function

	Public Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal procName As String) As IntPtr

	<DllImport("kernel32.dll", SetLastError:=True)>
	Public Shared Function LoadLibraryEx(ByVal lpFileName As String, ByVal hFile As IntPtr, ByVal dwFlags As Integer) As IntPtr
	End Function

	<DllImport("kernel32.dll", SetLastError:=True)>
	Public Shared Function SetDllDirectory(ByVal lpFileName As String) As Boolean
	End Function

	Public Sub New(ByVal fn As String, ByVal vCLoggingEnvironment As CLoggingEnvironment)
		m_vCLoggingEnvironment = vCLoggingEnvironment
		m_Fn = fn
		m_vIntPtr = LoadLibraryEx(fn, IntPtr.Zero, 0)

		If (m_vIntPtr = IntPtr.Zero) Then
			Dim e = New Win32Exception(Marshal.GetLastWin32Error)
			Throw New Exception(String.Format("LoadLibraryEx {0} code=[{1:X8}/{2}]", m_Fn, e.ErrorCode, e.Message))
		End If
	End Sub

	Public Overridable Sub dispose()
		If (m_vIntPtr = IntPtr.Zero) Then Exit Sub
		' The handle is zeroed only after FreeLibrary succeeds, so after a failure it stays set
		' and a later call tries again.
		If (Not FreeLibrary(m_vIntPtr)) Then Throw New Win32Exception(Marshal.GetLastWin32Error)
		m_vIntPtr = IntPtr.Zero
	End Sub

	Public Function fptr(ByVal fn As String, Optional ByVal bCheck As Boolean = True) As IntPtr
		Dim vIntPtr As IntPtr = GetProcAddress(m_vIntPtr, fn)
		' With bCheck False, a missing export gives IntPtr.Zero instead of an exception, so the
		' caller must test the result.
		If (bCheck AndAlso vIntPtr = IntPtr.Zero) Then
			Dim e As New Win32Exception(Marshal.GetLastWin32Error)
			Throw New Exception(String.Format("GetProcAddress {0} in {1} code=[{2:X8}/{3}]", fn, m_Fn, e.ErrorCode, e.Message))
		End If
		Return vIntPtr
	End Function

	''' <summary>
	''' Length 0 frees the block and returns Zero. A Zero pointer gets a fresh block. Otherwise the
	''' block is resized and may move, so the caller must replace its pointer with the returned one.
	''' </summary>
	Public Shared Function g_fRealloc(ByVal vIntPtr As IntPtr, ByVal dwLen As Integer) As IntPtr
		If 0 = dwLen Then
			If Not vIntPtr = IntPtr.Zero Then Marshal.FreeCoTaskMem(vIntPtr)
			Return IntPtr.Zero
		ElseIf vIntPtr = IntPtr.Zero Then
			Return Marshal.AllocCoTaskMem(dwLen)
		Else
			Return Marshal.ReAllocCoTaskMem(vIntPtr, dwLen)
		End If
	End Function
End Class
