' Starts the built WMS stand-in on localhost:8080, the WMSServer in norroBex's app.config, for the
' tests of one class, and stops it after them.
Public Class WmsStubServer
    Implements IDisposable

    Public ReadOnly Root As String = AppContext.BaseDirectory
    Private ReadOnly oStub As Process

    Public Sub New()
        Do Until File.Exists(Path.Combine(Root, "norroBex.slnx"))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        oStub = Process.Start("mono", """" & Path.Combine(Root, "stubs/WmsStub/bin/Debug/net48/WmsStub.exe") & """ 8080")
        For i As Integer = 1 To 100
            Try
                Using oClient As New Net.Sockets.TcpClient("localhost", 8080)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oStub.Kill()
    End Sub
End Class
