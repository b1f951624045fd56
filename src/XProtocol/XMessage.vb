Namespace XProtocol
''' <summary>
''' Wraps one XML element for transport. A frame is SOH, then a 4-byte payload length, then the
''' UTF-8 XML, then EOT. Text is encrypted so that each message carries a fresh one-time key for its
''' reply.
''' </summary>
Friend Class XMessage
    Const SOH As Byte = &H1
    Const EOT As Byte = &H4

    Private _Element As XElement
    Property Element As XElement
        Get
            Return _Element
        End Get
        Set(value As XElement)
            _Element = value
        End Set
    End Property
    Public NoEncryptWithSharedKey As Boolean

    Const mSeparator As String = vbCrLf
    Const mHeader As String = "OIPAE09I233R0IASEFKLAW"
    ''' <summary>
    ''' Shared by all instances, this maps a message id to the reply key generated for it. Encrypt
    ''' adds an entry and Decrypt removes it when a reply names that id.
    ''' </summary>
    Shared mKeys As New Dictionary(Of Integer, KeyValuePair(Of Integer, String))
    Shared mNextKey As Long = 0

    ''' <summary>
    ''' The length is read from bytes 1 to 4 in machine byte order. Example: a 10-byte payload makes
    ''' a 16-byte frame, l = 10 = 16 - 6, so the result is True.
    ''' </summary>
    Public Shared Function IsMessageComplete(data As IEnumerable(Of Byte), Optional ByRef fixeddata As List(Of Byte) = Nothing, Optional ByRef dataleft As List(Of Byte) = Nothing) As Boolean
        Dim count As Integer = data.Count
        If count > 5 AndAlso
                data(0) = SOH AndAlso
                data(count - 1) = EOT Then

            Dim l = BitConverter.ToInt32(data.ToArray, 1)
            If l = count - 6 Then
                'message ok
                Return True
            Else
                ' This handles a complete frame followed by the start of another. Example: with l
                ' = 10 and 30 bytes, data(15) must be EOT and data(16) SOH. The first 16 bytes go
                ' to fixeddata and the bytes from 16 on go to dataleft. A trailing partial frame
                ' fails the EOT test above.
                If l + 6 <= count - 1 AndAlso (data(4 + l + 1) = EOT And data(4 + l + 2) = SOH) Then
                    If fixeddata IsNot Nothing Then fixeddata.AddRange(data.Take(5 + l + 1))
                    If dataleft IsNot Nothing Then
                        dataleft.AddRange(data)
                        dataleft.RemoveRange(0, 6 + l)
                    End If
                    Return True
                Else
                    Return l = count - 6

                End If

            End If

        Else
            Return False
        End If
    End Function

    Public Shared Function FromByteArray(data As Byte()) As XMessage
        ' This expects exactly one frame: it skips the SOH and length bytes and drops the final
        ' EOT.
        Dim s = Text.Encoding.UTF8.GetString(data, 5, data.Length - 6)
        Dim o = XElement.Parse(s)
        Return New XMessage(o)

    End Function

    Public Function ToByteArray() As Byte()
        Dim resp As New List(Of Byte)
        Dim payload() As Byte = Text.Encoding.UTF8.GetBytes(Element.ToString)
        resp.Add(SOH)
        resp.AddRange(BitConverter.GetBytes(payload.Length))
        resp.AddRange(payload)
        resp.Add(EOT)
        Return resp.ToArray()
    End Function

    Public Sub New(xml As XElement)
        Element = xml
    End Sub

    Public Shared ReadOnly Property sharedKey As String
        Get
            Return "<SHARED_KEY>"
        End Get
    End Property
    ''' <summary>
    ''' text1 holds the key id, CRLF, then the payload. Id -1 selects the shared key. Any other id
    ''' must match a key created by an earlier Encrypt, and that key is consumed. An unknown id
    ''' throws, and the method returns Nothing.
    ''' </summary>
    Public Function Decrypt(Optional ByRef keyforreply As KeyValuePair(Of Integer, String) = Nothing) As String
        Dim text As String = ""
        Dim key As String = ""

        text = Element.@text1
        Try
            Dim ki = Integer.Parse(text.Substring(0, text.IndexOf(mSeparator)))
            If ki = -1 Then
                key = sharedKey
            Else
                key = mKeys(ki).Value
                mKeys.Remove(ki)
            End If
            text = text.Substring(text.IndexOf(mSeparator) + mSeparator.Length)
            If key <> "" Then
                text = CynotiaCrypto.Decrypt0(Convert.FromBase64String(text), key)
            End If
            ' Plaintext without the header is rejected with Nothing.
            If text.Substring(0, mHeader.Length) = mHeader Then
                text = text.Substring(mHeader.Length)

                ' LastIndexOf lets the body itself contain CRLF. The tail "id|key" becomes
                ' keyforreply.
                Dim cutpos = text.LastIndexOf(mSeparator)
                key = text.Substring(cutpos + mSeparator.Length)
                ki = Integer.Parse(key.Substring(0, key.IndexOf("|")))
                key = key.Substring(key.IndexOf("|") + 1)
                keyforreply = New KeyValuePair(Of Integer, String)(ki, key)

                text = text.Substring(0, cutpos)


                Return text
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each call uses a new id and a GUID reply key. Example: the first call stores id 1, and "hi"
    ''' becomes header &amp; "hi" &amp; CRLF &amp; "1|" &amp; guid. A default enckey has a Nothing
    ''' value, which equals "" in VB, so the shared key with id -1 is used.
    ''' </summary>
    Public Shared Function Encrypt(text As String, Optional enckey As KeyValuePair(Of Integer, String) = Nothing, Optional Index As Integer = 0) As XMessage
        Dim resp As String
        Dim newID As Integer = CInt(mNextKey + 1)
        mNextKey += 1
        resp = Guid.NewGuid.ToString
        mKeys.Add(newID, New KeyValuePair(Of Integer, String)(newID, resp))

        Dim key As String = enckey.Value
        Dim idkey As Integer = enckey.Key

        If key = "" Then
            key = sharedKey
            idkey = -1
        End If

        text = mHeader & text & mSeparator & newID.ToString & "|" & resp


        Try
            text = idkey.ToString & mSeparator & Convert.ToBase64String(CynotiaCrypto.Encrypt0(text, key))
        Catch ex As Exception
            ' If encryption fails, the unused reply key is removed and the message is sent with an
            ' empty text1.
            mKeys.Remove(newID)
            text = ""
        End Try


        Dim newxmsg As New XElement("TextMessage")
        newxmsg.Add(New XAttribute("text1", text))
        newxmsg.Add(New XAttribute("index", Index))
        Return New XMessage(newxmsg)

    End Function
End Class
End Namespace
