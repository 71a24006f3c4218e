Imports System.Threading
Imports System.Windows.Forms
Imports AS2COMCONTEXTLib
Imports System.Runtime.InteropServices
Public Class CWork
    ''' <summary>
    ''' Builds a fixed query, initialises an As2Context with 0 and calls QueryEx on it. A message
    ''' box before the call shows the calling thread's apartment state, and one after it shows the
    ''' return value, error code, error text and result. Any exception is written to the console,
    ''' which then waits for a line of input so the message stays visible.
    ''' </summary>
    Public Shared Sub exch()
        Try
            Dim i As Integer
            Dim iErr As Integer
            Dim strQuery As String
            Dim strRes As String
            Dim strErr As String
            ' The apartment state is captured so the first message box can show whether the COM
            ' object is being used from an MTA or an STA thread.
            Dim ts As ApartmentState = Thread.CurrentThread.GetApartmentState()
            strQuery = "XGH+1+0039+88040'XEH+01+2+0103+++05'XRH+1'PTY+003'NME+001'ADR+002'ADR+007'DTM+001'RFF+008'RFF+020'ATT+5321'ATT+A10C'ATT+A124'ATT+A131'XRH+2'DOC+003'DTM+010'ATT+A192'XRT+2'XRT+1'XRH+1'PTY+018'NME+001'ADR+002'XRT+1'XET+1'XGT+1'"
            strRes = ""
            strErr = ""
            Dim ctx As New As2Context
            ctx.Init(0)
            MessageBox.Show($"QueryEx B TH={ts}")
            i = ctx.QueryEx(strQuery, strRes, iErr, strErr)
            MessageBox.Show($"QueryEx E i={i} iErr={iErr} strErr={strErr} strRes={strRes}")
        Catch ex As Exception
            Console.Out.WriteLine($"QueryEx ERROR ex={ex.Message}")
            Console.In.ReadLine()
        End Try
    End Sub
    ''' <summary>
    ''' Runs exch on a new thread in the multithreaded apartment and blocks until it ends, so the
    ''' COM calls happen in an MTA whatever the caller's apartment is.
    ''' </summary>
    Public Shared Sub exchSync()
        Dim t As Thread = New Thread(New ThreadStart(AddressOf exch))
        ' The apartment state can only be set before Start; SetApartmentState fails once the
        ' thread is running.
        t.SetApartmentState(ApartmentState.MTA)
        t.Start()
        t.Join()
    End Sub
End Class
