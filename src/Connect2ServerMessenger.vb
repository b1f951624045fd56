Imports System.Net.Sockets

''' <summary>
''' Keeps one TCP connection to the parent's server, buffers text sent before the connection is up,
''' and rebuilds framed messages from the incoming byte stream.
''' </summary>
Friend Class Connect2ServerMessenger

    Private client As TcpClient
    Private received As New List(Of Byte) ' holds all received bytes 
    Private mTextMsg As String

    Public Event NewMessageReceived(ByVal Msg As String, ByVal key2reply As KeyValuePair(Of Integer, String))
    Public Event Disconnected()
    Public Event Finalized()

    Private mParent As Connect2Server
    Private mNoServer As Boolean
    Public mPortNumber As String

    Private mPendingMessages As New List(Of String)

    Public ReadOnly Property TcpClient As TcpClient
        Get
            Return client
        End Get
    End Property

    Public Sub New(parent As Connect2Server)
        mParent = parent
    End Sub

    Public ReadOnly Property LatestMessageReceived As String
        Get
            Return mTextMsg
        End Get
    End Property

    Public Sub Connect(Optional customPort As String = "")
        If customPort = "" Then customPort = mParent.PortNumber
        If mParent.ServerAddress = "" Then mParent.ServerAddress = Environment.MachineName
        ' A second call does nothing until Disconnect has cleared the client, even while the first
        ' attempt is still pending.
        If client Is Nothing Then ' if not already connected
            client = New TcpClient

            Try
                mPortNumber = customPort
                ' A non-numeric port makes CInt throw, and the catch turns that into Disconnect
                ' and the Disconnected event.
                client.BeginConnect(mParent.ServerAddress, CInt(mPortNumber), New AsyncCallback(AddressOf callback_Connect), Nothing)
            Catch ex As Exception
                Disconnect()
            End Try


        End If
    End Sub

    Private Sub callback_Connect(ByVal ar As IAsyncResult)

        ' After Disconnect the client is Nothing, so a late connect callback is ignored.
        If Not client Is Nothing Then ' if not already connected
            ' The connect is ended here, so its resources are released; a failed connect leaves the
            ' client unconnected and is handled below.
            If ar IsNot Nothing Then
                Try
                    client.EndConnect(ar)
                Catch ex As Exception
                End Try
            End If
            If client.Connected Then
                mNoServer = False
                Try
                    ' create and start asyncronous reading.
                    Dim s As NetworkStream = client.GetStream
                    ' The buffer travels as the async state so the read callback can reach the
                    ' bytes. A message may span several reads, which is why they pile up in the
                    ' received list.
                    Dim buffer(client.ReceiveBufferSize - 1) As Byte
                    s.BeginRead(buffer, 0, buffer.Length, AddressOf callback_Read, buffer)

                    ' Held under the list's lock, so a Send on another thread waits for the flush.
                    SyncLock mPendingMessages
                        If mPendingMessages.Count > 0 Then
                            For Each pending In mPendingMessages
                                Send(pending)
                            Next
                            mPendingMessages.Clear()
                        End If
                    End SyncLock


                Catch ex1 As ObjectDisposedException
                    Disconnect()
                Catch ex As Exception
                    Disconnect()
                End Try
            Else
                mNoServer = True
                Disconnect()
            End If
        End If

    End Sub

    Private Sub callback_Read(ByVal ar As IAsyncResult)
        If client Is Nothing Then
            Disconnect()
            Exit Sub
        End If

        Try
            Dim stream As NetworkStream = client.GetStream
            Dim buffer() As Byte = TryCast(ar.AsyncState, Byte())

            If buffer Is Nothing Then
                ' A read that arrives without a buffer restarts reading through the connect path.
                callback_Connect(Nothing)

            Else
                Dim bytesread As Int32 = stream.EndRead(ar)
                If bytesread > 0 Then
                    ' first append all the read data to the ever-growing list of received data
                    ' received is a List(Of Byte)
                    received.AddRange(buffer.Take(bytesread))

                    ' Then keep scanning received bytes for messages until no complete message is left.
                    Do While True
                        Dim firstMsg As New List(Of Byte)
                        Dim secondMsg As New List(Of Byte)
                        ' scan all we've received thus far, trying to see if a complete message is here
                        If XProtocol.XMessage.IsMessageComplete(received, firstMsg, secondMsg) Then
                            Dim msg As XProtocol.XMessage
                            Try

                                ' An empty first part means the whole buffer holds exactly one
                                ' message.
                                If firstMsg.Count = 0 Then
                                    msg = XProtocol.XMessage.FromByteArray(received.ToArray)
                                Else
                                    msg = XProtocol.XMessage.FromByteArray(firstMsg.ToArray)
                                End If
                            Catch ex As Exception
                                ' there are extra bytes somewhere
                                received.Clear()
                                ' An unparsable message empties the buffer, but any leftover
                                ' second part is still scanned.
                                GoTo NoMessageYet
                            End Try

                            ' got one!
                            ' remove all data upto the end of this message, 'cos we definitely won't be 
                            ' needing it anymore
                            received.Clear()

                            ' deal with the message
                            If msg.Element.Name = "TextMessage" Then
                                Dim key2reply As New KeyValuePair(Of Integer, String)
                                mTextMsg = msg.Decrypt(key2reply)
                                ' The confirmation reply is swallowed only while this messenger is
                                ' among the parent's port searchers. Otherwise it is raised like
                                ' any other text.
                                If Not mParent.mSearchersForPort Is Nothing AndAlso mParent.mSearchersForPort.Contains(Me) Then
                                    If mTextMsg = "A1003264Db93434fA410" Then
                                        mParent.SearchingForPort_Found(Me)
                                    Else
                                        RaiseEvent NewMessageReceived(mTextMsg, key2reply)
                                    End If
                                Else
                                    RaiseEvent NewMessageReceived(mTextMsg, key2reply)
                                End If
                            End If
                        Else
                            Exit Do
                        End If
NoMessageYet:
                        ' Bytes left after the first complete message become the new buffer and
                        ' are scanned again, so two messages in one read are both handled.
                        If secondMsg Is Nothing OrElse secondMsg.Count = 0 Then Exit Do
                        received = secondMsg
                    Loop
                    ' Starts the next read with a fresh buffer and sends any held messages.
                    ' Without this call no further data is ever received.
                    callback_Connect(Nothing)
                Else
                    ' bytesread = 0  ==> we've been disconnected.
                    Disconnect()
                End If
            End If
        Catch ex As Exception
            Disconnect()
        End Try
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Disconnect client if connected
    ''' </summary>
    Public Sub Disconnect()
        Try
            If Not client Is Nothing Then
                client.Close()
                client = Nothing
            End If
        Catch ex As Exception
            'faild to disconnected.Close() generates exception
        End Try
        ' This is raised on every call, even with no client or a failed Close, so listeners may
        ' see it more than once.
        RaiseEvent Disconnected()

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Return true if connected
    ''' </summary>
    Public ReadOnly Property Connected As Boolean
        Get
            Return Not client Is Nothing AndAlso client.Connected
        End Get
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Send a Text Message object
    ''' </summary>
    ''' <param name="TextMsg">Text message to send</param>
    Public Sub Send(ByVal TextMsg As String, Optional encKey As KeyValuePair(Of Integer, String) = Nothing)

        ' construct a text message object
        If Connected Then
            ' The password prefix is added here at send time. Held messages are stored without it,
            ' so it is applied only once.
            Dim s As NetworkStream = client.GetStream

            ' create a byte array from the text message object
            Dim buffer() As Byte = XProtocol.XMessage.Encrypt(mParent.mconst_Password() & TextMsg, encKey, 0).ToByteArray

            ' just send immediately and return right away
            Try
                ' There is no completion callback, so write errors after this point go unseen, and
                ' a failed start drops the message.
                s.BeginWrite(buffer, 0, buffer.Length, Nothing, Nothing)
            Catch ex As IO.IOException

            Catch ex As ObjectDisposedException

            Catch ex As Exception
                ' can't send message
            End Try
        Else
            ' save it up until it connected
            SyncLock mPendingMessages
                mPendingMessages.Add(TextMsg)
            End SyncLock
        End If
    End Sub

    Public Function NoServer() As Boolean
        Return mNoServer
    End Function
End Class
