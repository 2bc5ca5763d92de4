Imports Microsoft.VisualBasic
Imports System.Net.Sockets
Imports System.Text
Imports System.Net

Public Class mySocket
    ' 接続処理
    Private Shared Function connectSocket(ByVal server As String, ByVal port As Integer, ByRef errMsg As String) As Socket
        ' 戻り値： 接続できたSocketｵﾌﾞｼﾞｪｸﾄ。接続できなかったらNothing。
        Dim s As Socket = Nothing
        ' Returns the first socket that connects, or Nothing with errMsg set.
        Dim iphe As IPHostEntry = Nothing

        Try
            ' DNS解決
            iphe = Dns.Resolve(server)

            '　IPアドレス、ポートの指定
            For Each add As IPAddress In iphe.AddressList
                Dim ipep As New IPEndPoint(add, port)
                Dim tempSocket As New Socket(ipep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

                ' Connect throws when it fails; the error is kept in errMsg and the next address
                ' is tried.
                Try
                    tempSocket.Connect(ipep)
                Catch connectEx As SocketException
                    errMsg = connectEx.Message
                End Try
                If tempSocket.Connected Then
                    s = tempSocket
                    Exit For
                End If
                tempSocket.Close()
            Next '  For Each add As IPAddress In ie.AddressList

        Catch ex As SocketException
            errMsg = ex.Message
        Catch ex As Exception
            errMsg = ex.Message
        End Try
        Return s
    End Function

    Public Shared Function socketSendReceive(ByVal server As String, ByVal port As Integer, ByRef errMsg As String) As String
        Dim enc As Encoding = System.Text.Encoding.UTF8
        Dim sendBuffer As Byte()
        Dim receiveBuffer(255) As Byte
        Dim receiveSize As Integer
        Dim dec As Decoder = enc.GetDecoder()
        Dim charBuffer(enc.GetMaxCharCount(receiveBuffer.Length)) As Char
        Dim charCount As Integer
        Dim serverSock As Socket
        Dim strSend As String
        Dim strReceived As String = Nothing    ' サーバーから受信した文字列
        serverSock = connectSocket(server, port, errMsg)
        If serverSock Is Nothing Then
            ' "-1" means no connection; errMsg holds the reason.
            Return "-1"
        End If

        ' Fixed request text, sent as UTF-8.
        strSend = "B|" & 23 & "|" & 1111
        sendBuffer = enc.GetBytes(strSend)
        Try
        serverSock.Send(sendBuffer, sendBuffer.Length, SocketFlags.None)

        ' 応答受信処理
        receiveSize = serverSock.Receive(receiveBuffer, receiveBuffer.Length, SocketFlags.None)
        ' The first Receive blocks until the server sends data, reading at most 256 bytes at a
        ' time.
        charCount = dec.GetChars(receiveBuffer, 0, receiveSize, charBuffer, 0)
        strReceived = strReceived & New String(charBuffer, 0, charCount)

        ' 残りのデータもすべて受信し、文字列に変換する。
        Do While serverSock.Poll(1000000, SelectMode.SelectRead)
            ' Parts that arrive within a second of the last one are read too; the loop ends when
            ' the server closes the connection or sends nothing more for a second.
            receiveSize = serverSock.Receive(receiveBuffer, receiveBuffer.Length, SocketFlags.None)
            If receiveSize = 0 Then Exit Do
            charCount = dec.GetChars(receiveBuffer, 0, receiveSize, charBuffer, 0)
            strReceived = strReceived & New String(charBuffer, 0, charCount)
        Loop
        Finally
            ' ソケットを切断する
            serverSock.Close()
        End Try
        Return strReceived
    End Function

End Class
