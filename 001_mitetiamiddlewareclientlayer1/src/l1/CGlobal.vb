Imports System.IO
Imports System.Threading
Imports Mitetia.Logging

Namespace l1

''' <summary>
''' Layer 1's process-wide state. m_gCGlobal is the SyncLock object of the auth state; its lock
''' method also takes a lock that holds across processes, and mmfGet / mmfSet read and write the
''' store that all processes of the user share. A store never written holds "void".
''' The store is a file (auth.mmf) with a lock file beside it, both in the user's local
''' application data folder (Mitetia/layer1): named mutexes and named memory-mapped files are
''' not shared between processes under Mono, a byte-range file lock is (fcntl; LockFile on
''' Windows).
''' </summary>
Public Class CGlobal
    Public Shared m_gCGlobal As New CGlobal
    Friend Shared authCtx As New CAuthCtx

    Public m_bService As Boolean
    Public m_strDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mitetia", "layer1")

    Private m_vCLoggingEnvironmentOwn As New CLoggingEnvironment
    Private m_iLockDepth As Integer

    ''' <summary>the host's default logging environment, else one with no writers</summary>
    Public ReadOnly Property m_vCLoggingEnvironment As CLoggingEnvironment
        Get
            Return If(CLoggingEnvironment.m_gCLoggingEnvironmentDefault, m_vCLoggingEnvironmentOwn)
        End Get
    End Property

    Public Shared ReadOnly Property log As CLoggingEnvironment
        Get
            Return m_gCGlobal.m_vCLoggingEnvironment
        End Get
    End Property

    ''' <summary>
    ''' Runs vAction holding this object's SyncLock and the lock file's first byte; a nested call
    ''' runs inside the outer lock. Waits up to 10 seconds for another process.
    ''' </summary>
    Public Sub lock(ByVal vAction As Action)
        SyncLock Me
            If m_iLockDepth > 0 Then
                vAction()
                Return
            End If
            Directory.CreateDirectory(m_strDir)
            Using vFileStream As New FileStream(Path.Combine(m_strDir, "auth.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
                Dim dtTo As DateTime = Now.AddSeconds(10)
                Do
                    Try
                        vFileStream.Lock(0, 1)
                        Exit Do
                    Catch ex As IOException
                        If Now > dtTo Then Throw New Exception("store lock timeout", ex)
                        Thread.Sleep(20)
                    End Try
                Loop
                m_iLockDepth += 1
                Try
                    vAction()
                Finally
                    m_iLockDepth -= 1
                    vFileStream.Unlock(0, 1)
                End Try
            End Using
        End SyncLock
    End Sub

    ''' <summary>the store's text; call it inside lock</summary>
    Public Function mmfGet() As String
        Dim strFile = Path.Combine(m_strDir, "auth.mmf")
        If Not File.Exists(strFile) Then Return "void"
        Dim str = File.ReadAllText(strFile, Text.Encoding.UTF8)
        Return If(str = "", "void", str)
    End Function

    ''' <summary>replaces the store's text; call it inside lock</summary>
    Public Sub mmfSet(ByVal str As String)
        Directory.CreateDirectory(m_strDir)
        File.WriteAllText(Path.Combine(m_strDir, "auth.mmf"), str, New Text.UTF8Encoding(False))
    End Sub
End Class

End Namespace
