' Stand-in for the vendor's network licence server: listens on the address and port given on its
' command line, speaks the client's protocol through the library's own XProtocol code, confirms the
' client's port search, and refuses every licence request (the client reads the reply as "No
' license found on server."). It never grants a licence. Each message is reported on stdout.
Imports System.Net
Imports System.Net.Sockets

Module Program
    Private Const PortSearch As String = "6545666y54434se354gser54ge454"
    Private Const PortConfirmed As String = "A1003264Db93434fA410"
    Private Const ReturnAll As String = "09AWE4638435safa3ew409AUWEFJ"
    Private ReadOnly Protocol As New Object

    Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Parse(args(0)), CInt(args(1)))
        listener.Start()
        Report("listening " & args(1))
        Do
            Dim client = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Report(ByVal line As String)
        SyncLock Protocol
            Console.WriteLine(line)
            Console.Out.Flush()
        End SyncLock
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Try
            Dim stream = client.GetStream()
            Dim received As New List(Of Byte)
            Dim buffer(4095) As Byte
            Do
                Dim count = stream.Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                received.AddRange(buffer.Take(count))
                Dim first As New List(Of Byte), rest As New List(Of Byte)
                While XMessage.IsMessageComplete(received, first, rest)
                    Dim reply As Byte() = Nothing
                    SyncLock Protocol
                        Dim key As KeyValuePair(Of Integer, String)
                        Dim text = XMessage.FromByteArray(If(first.Count = 0, received, first).ToArray).Decrypt(key)
                        Dim response = Answer(text)
                        If response IsNot Nothing Then reply = XMessage.Encrypt(response, key).ToByteArray
                    End SyncLock
                    If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
                    received = rest
                    first = New List(Of Byte)
                    rest = New List(Of Byte)
                End While
            Loop
        Catch ex As Exception
        End Try
        client.Close()
    End Sub

    ''' <summary>
    ''' Messages start with the vendor's password, which the server does not need: the port search
    ''' and the return are known by their ending, a request by its lines (name, code, version,
    ''' computer, user).
    ''' </summary>
    Private Function Answer(ByVal text As String) As String
        If text Is Nothing Then Return Nothing
        If text.EndsWith(PortSearch) Then
            Report("search")
            Return PortConfirmed
        ElseIf text.EndsWith(ReturnAll) Then
            Report("return")
            Return Nothing
        End If
        Dim lines = text.Split({vbCrLf}, StringSplitOptions.None)
        If lines.Length < 2 Then Return Nothing
        Report("request " & lines(1))
        Return lines(0) & vbCrLf & lines(1) & vbCrLf & "-1"
    End Function
End Module
