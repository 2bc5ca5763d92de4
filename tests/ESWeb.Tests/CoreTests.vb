Imports Xunit
Imports ESWeb

Public Class CoreTests
    ''' <summary>The book's XML is kept encrypted in the session: each kind must come back as it went in.</summary>
    <Fact>
    Public Sub SessionDataEncryptsAndDecryptsForEveryKind()
        For Each op As publicCls.esSec_op In [Enum].GetValues(GetType(publicCls.esSec_op))
            Dim data() As Byte = publicCls.Encrypt("<rc i=""7"">Ünï</rc>", op)
            Assert.Equal("<rc i=""7"">Ünï</rc>", publicCls.Decrypt(data, op))
        Next
    End Sub

    ''' <summary>The password service's reply may come in parts: all of it is read, up to the close.</summary>
    <Fact>
    Public Sub DbPasswordReplyIsReadWholeWhenItComesInParts()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim service As Threading.Tasks.Task = Threading.Tasks.Task.Run(
            Sub()
                Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient(), stream As IO.Stream = client.GetStream()
                    stream.Read(New Byte(63) {}, 0, 64)
                    stream.Write(Text.Encoding.UTF8.GetBytes("1ab"), 0, 3)
                    Threading.Thread.Sleep(300)
                    stream.Write(Text.Encoding.UTF8.GetBytes("cd"), 0, 2)
                End Using
            End Sub)
        Dim errMsg As String = Nothing
        Assert.Equal("1abcd", mySocket.socketSendReceive("localhost", CType(listener.LocalEndpoint, Net.IPEndPoint).Port, errMsg))
        service.Wait()
        listener.Stop()
    End Sub
End Class
