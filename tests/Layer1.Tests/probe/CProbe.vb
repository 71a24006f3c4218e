''' <summary>
''' Passes all of standard input to CMain.exchange and prints its answer.
''' </summary>
Public Class CProbe
    Public Shared Sub Main()
        Console.Write(New mitetia.middleware.client.layer1.CMain().exchange(Console.In.ReadToEnd()))
    End Sub
End Class
