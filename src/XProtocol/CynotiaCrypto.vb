Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace XProtocol
Class CynotiaCrypto

    Public Shared encException, decException As Exception
    Private Shared CryptoKeys() As String = {"<RSAKeyValue><Modulus>yEwvVSvjCy+g9Y94sw+wwxkr8Gda806JYLO2LDaMg60KPxaLd/0vj7JHmFjykti1e1GPNcNLOgIrbSbWXVs6p0CW/2cPel22KFoyuJojCedTYo9Iwm+t+siBWJWPWaHF+lwHR4hohaJ1+RqQhT9wpdoUL8sdS9PNATtXpNKEfUE=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>",
     "<RSAKeyValue><Modulus>yEwvVSvjCy+g9Y94sw+wwxkr8Gda806JYLO2LDaMg60KPxaLd/0vj7JHmFjykti1e1GPNcNLOgIrbSbWXVs6p0CW/2cPel22KFoyuJojCedTYo9Iwm+t+siBWJWPWaHF+lwHR4hohaJ1+RqQhT9wpdoUL8sdS9PNATtXpNKEfUE=</Modulus><Exponent>AQAB</Exponent><P>1mMdh5941elcM0cPWQSwtfz+In5G2gGTYDn2hSkPSpLLEHNQ+AtzQgCMjw74Er6mh/dAfSCWTd32D4TD6+LJgw==</P><Q>7yz1qRypMgeiMeR76C48KfYQJL4gjYb9wfz2jR5QCmFq5vNrjgbtdReXYDvgwEei+gA3ah1blUS1MbGZ2/bW6w==</Q><DP>BJbsm+mrEZFEWwiraHF0QwEeg6iGZcZg3E+BWoptfGA2Hq0JT7YXCpOubqWYY/ZW5FRDuioHbbVRvjVOaG9bdw==</DP><DQ>Uod7BS2knGTR7NFgiA9cJ0aG74bDiNJpwYReNvecutg+oQ6hsFJnoZ3QWB6RQQf3DrkAZhdXQLyCoXEdHC+inQ==</DQ><InverseQ>hmA2cbDdMl+hONzJ3wzG3QdDgepqR9Qi77KIH7DbQMFBn0G01093xvPvv5z69Y8ZlJAJCffiopFJCMDI8O3t7A==</InverseQ><D>sUWUQspj2NuflpYTWk9Rv2qA0/V1ro9c0ORdIEZrGING5U07xMell4VPDkvy7Pq1rF4j5I5i/wU6kBFmehurDRiUqOzv2OeYZ6kAYCct5FNJ824M2WidTCMsDHmVc7cXlL0GxeEcgvJ5CpiQwqj1faNST4JzhDOXXh7R4wFS9b0=</D></RSAKeyValue>",
     "<RSAKeyValue><Modulus>6dxeRv6yj3KjyvtFAriJJusGTbgzC86rdp4lqr78ZOlM353fh9SODYQuFZGbw9Df9B5vNH8pkID+alEtSTGdxJQ3qpqHUOrVn+PCAvCGFXPz7nfyeXB8EBO1Bv8IR4ZxpPqAm893Cr7BgNE37bgUpW6CHwMOOFqX5DD30aZgn+U=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>",
     "<RSAKeyValue><Modulus>6dxeRv6yj3KjyvtFAriJJusGTbgzC86rdp4lqr78ZOlM353fh9SODYQuFZGbw9Df9B5vNH8pkID+alEtSTGdxJQ3qpqHUOrVn+PCAvCGFXPz7nfyeXB8EBO1Bv8IR4ZxpPqAm893Cr7BgNE37bgUpW6CHwMOOFqX5DD30aZgn+U=</Modulus><Exponent>AQAB</Exponent><P>9VZsXxyzAtcKm0eZ0MMgq6FpN35yq+1lUXwWlsZJLd/uTJEibI+8CPuIdxC0cTczKA08pdMR+43MGYci8LViGw==</P><Q>9AZBskiHFfy+LwLPfeoswafDygn03iEUAbdBnwfq/vNuj70qBkIbhOKK19j+fq+MzUMrXxMDj4Q1lQr/l/Il/w==</Q><DP>N5dHox2bqm8Tpi/JOLaeNoWyk7KBRVfbd2VIsQ1pE44ELzFLvZGsJ9TnDSOp32WEn/Sv41s6Xee5cadfUW+oNQ==</DP><DQ>sBrTzpYI5xU/Ky4cEAKvyhIIegY1cRjuF07pTJuqO9PyNkmNynZq5buX963h/As00e1nn3VZXHlNMgJ98moOgQ==</DQ><InverseQ>zrUnWFyZt8A6lze60QlNfZXbhPveLg70mlUTd1mV+fwnL5SffcUctUXsrapbuPOM6jqTwBmugiFeIUlNWnJx5Q==</InverseQ><D>M3z2MNFQxO5ri3wo5IF2iOAD4kakznuxGouVJXOpJBqNd0pN9Zzhra4la1BEqCcrt5afy0IYB52u5f97ZfsLjdmKH0GeBMI174LG50dP8DIvlCqbDdfa1u8JXk8lfy8i/yPO1dRC9vNTjz+6M4zxNe2p+W0ZrxhblNQ6yQRVRR0=</D></RSAKeyValue>",
     "<RSAKeyValue><Modulus>7SOKrFnM/si4ECSO8W2wF0hoFUe7rSWdlDtcjxkFaALKdguO/8pt9rjqvRS0dvdAX4HZe+xy5ZbREdCd4j927RLOkAqjshZdqe0K+Z9q+AKfTKt2ROODo3qVUHfITzCxnQww94yzOpCH2p9f73nBU2nPOY4O+yZx99aaXdAVB9k=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>",
     "<RSAKeyValue><Modulus>7SOKrFnM/si4ECSO8W2wF0hoFUe7rSWdlDtcjxkFaALKdguO/8pt9rjqvRS0dvdAX4HZe+xy5ZbREdCd4j927RLOkAqjshZdqe0K+Z9q+AKfTKt2ROODo3qVUHfITzCxnQww94yzOpCH2p9f73nBU2nPOY4O+yZx99aaXdAVB9k=</Modulus><Exponent>AQAB</Exponent><P>/BGDzH1EOv8vK5FZOYe5aq+KB6jUuO+ieIn/bPhOPq9sx3hk2dOE5G5f7nVyhRhh8b0fSGK90z4xk9xVnHmKmw==</P><Q>8NZqGZuHPoYvY+DT2dg5TrDYXUVFZyWjRjCynYqN3rjo4Js3fuCkgHJ0o369Y/9g1eQFh8nSlRu5Z9NtmJ4Umw==</Q><DP>gKXPxoYIVLP4txuvlhUXJMQChnY8W0ayfSKxIkR4arXNpuBjWGkD4jIS8/ktQZB4LJCBbsg2aaHMW9KQPxQpEQ==</DP><DQ>VwnWfHy16wXJuLn3NmKri2HkQAkZ5QY4NNTCqKb7UMPY/dt6ufLr4LP8rV3PioUv9P0cdo+c+GB1qC1EDYUMAw==</DQ><InverseQ>YjCYuv50OEhaXND4WhbxP3XnBo2yIeDgO92cI8iyE57Ia1w48J2YruWwAS/1FfDRJ+HfnjuHyqJlrIlLWqC4SA==</InverseQ><D>3GhJbtH0f+ctdQuVtH4fyjQpUYYfwNoScYEPEY3PAZJ+fWNW4RZUSJosy9tftKcwtNRqwQzO6efYoHdHF8+nBv5uM8xFMf0b6EixSYTshVhD2tn9m8mTXhnJI7EqeL+3P1ylEGzuqRXqoux8dkvN3rlunSa0OERA9EnQ/iwKVmU=</D></RSAKeyValue>",
     "<RSAKeyValue><Modulus>yDj03Ctjm9J6f7ZQEKMhryZMag0RnAeGqaU5b85Tnrv7MVEgODlamih0C1vJlccNnOf05Vp9qvcrTzdLDdKKJkSIiGZxkv42XlOJQf1+nZcfO2tO93WpXwpWx+qbaw54EGg1SMGvBDZCkx3se0tfQ9fVOpgAqOrGYH3Tr98wQrU=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>",
     "<RSAKeyValue><Modulus>yDj03Ctjm9J6f7ZQEKMhryZMag0RnAeGqaU5b85Tnrv7MVEgODlamih0C1vJlccNnOf05Vp9qvcrTzdLDdKKJkSIiGZxkv42XlOJQf1+nZcfO2tO93WpXwpWx+qbaw54EGg1SMGvBDZCkx3se0tfQ9fVOpgAqOrGYH3Tr98wQrU=</Modulus><Exponent>AQAB</Exponent><P>2X1pTp0TQWf3ezrfL2l19DpV1hEUEEpSj2+WiIyH/8oR8Uy8tmXuLnnPomu/7bwMckFiHv8iTlm1mVJCxCVYAw==</P><Q>66zU96YqzzrHZ4NAjiN/9OXDH4ADOFmhTQbTqM71NHbwboyHYw9Rw8BCRjsvEO9yVT5fTukoRvff0fRx6D9I5w==</Q><DP>XbTwQ4PgAQVXlwvFj7sDrGfaBfKzz1UGf3CXzlumWSpqUqo6gOgoGHQ5ZwS/3CFyx2OucCaDVHjIirfrtnFUmw==</DP><DQ>5W6vMZySBoZJg8syOG307rwTNgJQoDYZorwnqCo6amXz8Rtb3iMWzYPIwUhyrID/BF+hN1givtwnB+V6UsfxNw==</DQ><InverseQ>ODibApxwH52yhtm0aybw9JcQYdz4YfoHkQrAM9bp2k8EZSo9IzcGRZhecX8GXE0dHet5ut1UzwyS/7aftzB8qg==</InverseQ><D>wV3odN3elDWhIsgy6O5zcJE/SUiX0iWekyZDo0wTjACmJsnfoQ0bCDi7YeDifalA52FJLVvIdB3DkPyomo/T5E2yBUqxFEphwKERPWGeA7/R4DjwCJnSWuFyh3GKYS7W7tF59PF24KqHwClvooDNOSt+MMdLw4cqhZjD2TIEYZ0=</D></RSAKeyValue>",
     "<RSAKeyValue><Modulus>xjq1/weLaD6ED9QRQBAd7pFacq/NSCP+YxjKjCNP0RFt9UNXSzYExUbzTpJPJYHV4k5AkfvLa2MYnqU0jxYjJ9gV3u8mKA/iXcpi+wwJMv31TGKQ+x0WyaM5ZCzkAnu9N0M+2fndDiuxD4q8zqTdDYtmriR3xRtxzTJpQ5HJZC0=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>",
     "<RSAKeyValue><Modulus>xjq1/weLaD6ED9QRQBAd7pFacq/NSCP+YxjKjCNP0RFt9UNXSzYExUbzTpJPJYHV4k5AkfvLa2MYnqU0jxYjJ9gV3u8mKA/iXcpi+wwJMv31TGKQ+x0WyaM5ZCzkAnu9N0M+2fndDiuxD4q8zqTdDYtmriR3xRtxzTJpQ5HJZC0=</Modulus><Exponent>AQAB</Exponent><P>8Yq9Vc3MYpEmjOEszKyxt44O9p74Z13qOtfiPJAWiOXHnssRlHBvQkwwd/eDTyUQpNO9DQQFHFidhgXQpRaAow==</P><Q>0hhFm0SET3cAunwd4n4MMvmP2GMUpkcY10fYjlpmM3QPf0PIfV14RXSdTFsuALXd/YGEZmTPxv5cuoHON7RE7w==</Q><DP>uT2yyNxE9A7npsGGTw3eWaxb822lifiviyNHwTSr4599gV2xhMrZuNmfjlHHZWpConY0lYfQt5WKcV+CTSm9yw==</DP><DQ>ON+DMEX6/zv6wYDJ4j829DGko/Ima+DBM73qPJbyJamcbFogEvfTkBHCZyIjsOOKpY6DFejiaj7/QSnUdjXhlw==</DQ><InverseQ>hpqVvzJ22Z1M+Sz1xRlpJsWab/C3w7yrMmsxuMGnwIjqbSEOyWKIezHUdGc8WIwFahcmJubLVDwL3Obs3AylyQ==</InverseQ><D>MHVnykl43enydMAd23BVMN3do42wfEM4S9dipHF5cJ13KO7mZx90eRmIHxwLNxsPQzxn8ogASWc3PIkcWSJLQ2LaVUc+aHasAolzGZMKWsp+FGGvHikuYiFUiaDG09hencFZg5CiK4sGD75GcJc4ZoAJX23FPhopDIpO4+nPGM0=</D></RSAKeyValue>"}

    Shared Sub ShowErrorMessage()
        Dim errText = ""
        If encException IsNot Nothing Then
            errText = "Encrypt Error: " & encException.Message
            If decException IsNot Nothing Then errText &= vbCrLf & "Decrypt Error: " & decException.Message
        End If
        If errText <> "" Then md_Commons.MessageBoxShow(errText, Nothing)
    End Sub

    Public Shared oldCryptoHasBeenUsed As Boolean

#Region "Using RSA"
    Private Shared Function getByteKeys(sharedSecret As String) As Byte()
        If String.IsNullOrEmpty(sharedSecret) Then Throw New ArgumentNullException("sharedSecret")
        Return Enumerable.Reverse(Encoding.ASCII.GetBytes(sharedSecret & "095d607cc8426284")).ToArray()
    End Function
    Private Shared Function CreateRSA(i As Integer) As RSACryptoServiceProvider
        Return New RSACryptoServiceProvider
    End Function

    Private Shared Function coreEncrypt(plainText As String, sharedSecret As String, msEncrypt As Stream) As Stream
        oldCryptoHasBeenUsed = False
        If String.IsNullOrEmpty(plainText) Then Throw New ArgumentNullException("plainText")
        Dim encrData() As Byte
        Dim block(), plainBytes() As Byte
        Dim msLinea As New MemoryStream
        Dim k As Integer
        plainBytes = Encoding.Unicode.GetBytes(plainText)
        msLinea.Write(plainBytes, 0, plainBytes.Length)
        Dim RSA1 As New RSACryptoServiceProvider
        Dim key As String
        Try
            k = Int(Rnd() * 20)
            k = k Mod 5
            key = CryptoKeys(k * 2)
            RSA1.FromXmlString(key)
            msLinea.Position = 0

            While True
                Dim count As Integer = Math.Min(80, msLinea.Length - msLinea.Position)
                ReDim block(count - 1)
                If msLinea.Read(block, 0, count) = 0 Then Exit While
                encrData = RSA1.Encrypt(block, True)
                Dim l As Integer = encrData.Length
                Dim dd As Byte() = BitConverter.GetBytes(l)
                msEncrypt.Write(dd, 0, dd.Length)
                msEncrypt.Write(encrData, 0, encrData.Length)
            End While
            RSA1.Dispose()
        Catch ex As Exception
        End Try
        Return msEncrypt
    End Function

    Private Shared Function coreDecrypt(msDecrypt As Stream, sharedSecret As String) As String
        Dim i As Integer
        Dim retry As Boolean
        Dim block(), allText() As Byte
        Dim key As String
        oldCryptoHasBeenUsed = False
        Try
            Dim l As Integer
            Dim dd As Byte() = BitConverter.GetBytes(l)
            Dim rsa As RSACryptoServiceProvider = Nothing
            Dim allContent As New MemoryStream
            While True
                If msDecrypt.Read(dd, 0, dd.Length) = 0 Then Exit While
                l = BitConverter.ToInt32(dd, 0)
                ReDim block(l - 1)
                If msDecrypt.Read(block, 0, l) = 0 Then Exit While
                If rsa Is Nothing Then
                    For i = 1 To CryptoKeys.Length - 1 Step 2
                        key = CryptoKeys(i)
                        Try
                            rsa = New RSACryptoServiceProvider
                            rsa.FromXmlString(key)
                            allText = rsa.Decrypt(block, True)
                            retry = True
                            Exit For
                        Catch

                        End Try
                    Next
                    If retry = False Then Throw New Exception("Invalid text")
                Else
                    allText = rsa.Decrypt(block, True)
                End If
                allContent.Write(allText, 0, allText.Length)
            End While
            ReDim allText(allContent.Length - 1)
            allContent.Position = 0
            allContent.Read(allText, 0, allContent.Length)
            rsa.Dispose()
        Catch ex As Exception
            Try
                Dim txt As String = coreDecrypt_Old(msDecrypt, sharedSecret)
                oldCryptoHasBeenUsed = True
                Return txt
            Catch ex1 As Exception

            End Try
        End Try
        Return Encoding.Unicode.GetString(allText)
    End Function

    ''' <summary>
    ''' Encrypt the given string.  The result can be decrypted using
    ''' Decrypt0().
    ''' </summary>
    ''' <param name="plainText">The text to encrypt.</param>
    ''' <param name="sharedSecret">A password used to generate a key for encryption.</param>
    Public Shared Function Encrypt0(plainText As String, sharedSecret As String) As Byte()
        If String.IsNullOrEmpty(plainText) Then Throw New ArgumentNullException("plainText")
        If String.IsNullOrEmpty(sharedSecret) Then Throw New ArgumentNullException("sharedSecret")

        Dim encrData As Byte()

        Dim msEncrypt As New MemoryStream()

        Using (msEncrypt)
            msEncrypt = coreEncrypt(plainText, sharedSecret, msEncrypt)
            encrData = msEncrypt.ToArray()
        End Using
        Return encrData
    End Function

    ''' <summary>
    ''' Decrypt the given bytes.  Assumes they were encrypted using
    ''' Encrypt0(), using an identical sharedSecret.
    ''' </summary>
    ''' <param name="bytes">The bytes to decrypt.</param>
    ''' <param name="sharedSecret">A password used to generate a key for decryption.</param>
    Public Shared Function Decrypt0(bytes() As Byte, sharedSecret As String) As String
        If bytes.Length = 0 Then Throw New ArgumentNullException("cipher bytes")
        If String.IsNullOrEmpty(sharedSecret) Then Throw New ArgumentNullException("sharedSecret")
        Dim txt As String = ""
        Using msDecrypt As New MemoryStream(bytes)
            txt = coreDecrypt(msDecrypt, sharedSecret)
        End Using
        Return txt
    End Function

    ''' <summary>
    ''' Encrypt the given string.
    ''' </summary>
    ''' <param name="plainText">The text to encrypt.</param>
    ''' <param name="sharedSecret">A password used to generate a key for encryption.</param>
    Public Shared Function Encrypt(plainText As String, sharedSecret As String) As String
        Return moreEncrypt(Convert.ToBase64String(Encrypt0(plainText, sharedSecret)))
    End Function

    ''' <summary>
    ''' Decrypt the given string.
    ''' </summary>
    ''' <param name="cipherText">The text to decrypt.</param>
    ''' <param name="sharedSecret">A password used to generate a key for decryption.</param>
    Public Shared Function Decrypt(cipherText As String, sharedSecret As String) As String
        cipherText = moreDecrypt(cipherText)
        Return Decrypt0(Convert.FromBase64String(cipherText), sharedSecret)
    End Function

    Private Shared Function moreEncrypt(ByVal strEnc As String) As String
        Dim baCharacteres() As Byte, strReturn As String = ""
        Dim byInsertedNumber As Byte, strInsertedNumber As String
        Dim c As Char, objGenerator As New Random()

        baCharacteres = System.Text.Encoding.ASCII.GetBytes(strEnc)

        For Each bytByte As Byte In baCharacteres
            byInsertedNumber = bytByte

            Select Case byInsertedNumber
                Case 10
                    byInsertedNumber = objGenerator.Next(0, 4)

                    strInsertedNumber = New String() {"Z", "Y", "X", "W", "V"}(byInsertedNumber)
                Case 50 : strInsertedNumber = "U"
                Case 60 : strInsertedNumber = "T"
                Case 70 : strInsertedNumber = "S"
                Case 80 : strInsertedNumber = "R"
                Case 90 : strInsertedNumber = "Q"
                Case 100 : strInsertedNumber = "P"
                Case 110 : strInsertedNumber = "O"
                Case 120 : strInsertedNumber = "N"
                Case 130 : strInsertedNumber = "M"
                Case 140 : strInsertedNumber = "L"
                Case 150 : strInsertedNumber = "K"
                Case 160 : strInsertedNumber = "J"
                Case 170 : strInsertedNumber = "I"
                Case 180 : strInsertedNumber = "H"
                Case 190 : strInsertedNumber = "G"

                Case Else
                    strInsertedNumber = Hex(byInsertedNumber)
                    If strInsertedNumber.Length = 1 Then
                        strInsertedNumber = "0" & strInsertedNumber
                    End If
            End Select

            strReturn &= strInsertedNumber
        Next bytByte

        Return strReturn
    End Function

    Private Shared Function moreDecrypt(strMesg As String) As String

        Dim s As String

        Dim bytMesg() As Byte = {}
        Dim i As Integer
        Dim strToProc As String
        Dim bytToProc As Byte

        On Error Resume Next

        Do
            i = i + 1
            strToProc = Mid(strMesg, i, 1)
            If Err.Number Then Exit Do
            If strToProc = "" Then Exit Do
            Select Case strToProc
                Case "Z", "Y", "X", "W", "V" : bytToProc = 10
                Case "U" : bytToProc = 50
                Case "T" : bytToProc = 60
                Case "S" : bytToProc = 70
                Case "R" : bytToProc = 80
                Case "Q" : bytToProc = 90
                Case "P" : bytToProc = 100
                Case "O" : bytToProc = 110
                Case "N" : bytToProc = 120
                Case "M" : bytToProc = 130
                Case "L" : bytToProc = 140
                Case "K" : bytToProc = 150
                Case "J" : bytToProc = 160
                Case "I" : bytToProc = 170
                Case "H" : bytToProc = 180
                Case "G" : bytToProc = 190
                Case Else
                    strToProc = Mid(strMesg, i, 2)
                    bytToProc = CByte("&H" & strToProc)
                    i = i + 1
            End Select

            ReDim Preserve bytMesg(bytMesg.Length)
            bytMesg(bytMesg.Length - 1) = bytToProc

        Loop
        s = Encoding.ASCII.GetString(bytMesg)   'http://www.cyberforum.ru/vb-net-beginners/thread178616.html
        Return s
    End Function

    ''' <summary>
    ''' Helper function to read a length-prefixed byte array from the given stream.
    ''' </summary>
    ''' <param name="s">The stream to read from.</param>
    ''' <returns>The byte array, not including the <c>byte[]</c> length prefix.</returns>
    Private Shared Function ReadByteArray(s As Stream) As Byte()
        Dim bytes() As Byte = New Byte(3) {}
        If (s.Read(bytes, 0, bytes.Length) <> bytes.Length) Then
            Throw New SystemException("Stream did not contain properly formatted byte array")
        End If

        Dim buffer(BitConverter.ToInt32(bytes, 0) - 1) As Byte
        If s.Read(buffer, 0, buffer.Length) <> buffer.Length Then
            Throw New SystemException("Did not read byte array properly")
        End If

        Return buffer
    End Function


#End Region

#Region "Encrypt/Decrypt File directly"
    ''' <summary>
    ''' File will be overwritten if it exists!  User beware!!
    ''' </summary>
    Public Shared Function Encrypt2File(plainText As String, sharedSecret As String, filePath As String) As Boolean
        Dim fileStream As New FileStream(filePath, FileMode.Create)
        Using (fileStream)
            coreEncrypt(plainText, sharedSecret, fileStream)
        End Using

        Return True
    End Function
    Public Shared Function DecryptFile(filepath As String, sharedSecret As String) As String
        Using inFile As New StreamReader(filepath)
            Return coreDecrypt(inFile.BaseStream, sharedSecret)
        End Using
    End Function

#End Region

    'http://stackoverflow.com/questions/8668825/encrypt-to-memory-stream-instead-of-file
    'http://visualbasic.ittoolbox.com/knowledge-base/d/how-to-encrypt-and-decrypt-string-using-rijndael-managed-encryption/339500
#Region "Old AES"

    ''' <summary>
    ''' Encrypt the given string using AES.  The string can be decrypted using 
    ''' coreDecrypt_Old().  The sharedSecret parameters must match.
    ''' </summary>
    ''' <param name="plainText">The text to encrypt.</param>
    ''' <param name="sharedSecret">A password used to generate a key for encryption.</param>
    Private Shared Function coreEncrypt_Old(plainText As String, sharedSecret As String, msEncrypt As Stream) As Stream
        If (CryptoConfig.AllowOnlyFipsAlgorithms) Then
            encException = New Exception("System.Security.Cryptography.CryptoConfig.AllowOnlyFipsAlgorithms: invalid encryptor")
            Throw encException
        End If
        If String.IsNullOrEmpty(plainText) Then Throw New ArgumentNullException("plainText")
        If String.IsNullOrEmpty(sharedSecret) Then Throw New ArgumentNullException("sharedSecret")

        'A salt added to sharedSecret
        Dim saltBytes = Encoding.ASCII.GetBytes(sharedSecret & "095d607cc8426284")
        saltBytes = Enumerable.Reverse(saltBytes).ToArray
        Dim rijndael As RijndaelManaged = Nothing

        Try
            ' Generate a Key based on a Password, sharedSecret and salt,
            ' such that the same Key can be provided for decryption later.
            Dim pdb = New Rfc2898DeriveBytes(sharedSecret, saltBytes)

            ' declare the RijndaelManaged object
            ' used to encrypt the data.
            rijndael = New RijndaelManaged()

            ' generate the key from the shared secret and the salt
            rijndael.Key = pdb.GetBytes(CInt(rijndael.KeySize / 8))

            ' Create a RijndaelManagedTransform object
            ' to perform the encryption.
            Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor(rijndael.Key, rijndael.IV)


            ' prepend the IV
            msEncrypt.Write(BitConverter.GetBytes(rijndael.IV.Length), 0, 4)
            msEncrypt.Write(rijndael.IV, 0, rijndael.IV.Length)

            'Create the streams used for encryption.
            Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                Using swEncrypt As New StreamWriter(csEncrypt)
                    'Write all data to the stream.
                    swEncrypt.Write(plainText)
                End Using
            End Using
            encException = Nothing
        Catch ex As Exception
        Finally
            If rijndael IsNot Nothing Then rijndael.Clear()
        End Try

        ' Return the stream holding the encrypted bytes.
        Return msEncrypt
    End Function

    ''' <summary>
    ''' Decrypt the given stream.  Assumes it was encrypted using 
    ''' coreEncrypt_Old(), using an identical sharedSecret.
    ''' </summary>
    ''' <param name="msDecrypt">The stream to decrypt.</param>
    ''' <param name="sharedSecret">A password used to generate a key for decryption.</param>
    Private Shared Function coreDecrypt_Old(msDecrypt As Stream, sharedSecret As String) As String
        If (CryptoConfig.AllowOnlyFipsAlgorithms) Then
            decException = New Exception("System.Security.Cryptography.CryptoConfig.AllowOnlyFipsAlgorithms: invalid decryptor")
            Throw decException
        End If

        'Salt added to sharedSecret
        Dim saltBytes = Encoding.ASCII.GetBytes(sharedSecret & "095d607cc8426284")
        saltBytes = Enumerable.Reverse(saltBytes).ToArray

        ' declare the string used to hold
        ' the decrypted text.
        Dim plainText As String = ""
        ' declare the RijndaelManaged object
        ' used to decrypt the data.
        Dim rijndael As RijndaelManaged = Nothing

        Try
            msDecrypt.Position = 0
            Dim pdb As New Rfc2898DeriveBytes(sharedSecret, saltBytes)

            Using msDecrypt
                Try
                    rijndael = New RijndaelManaged()
                    decException = Nothing
                Catch ex As Exception
                    decException = ex
                    Return Nothing
                End Try

                ' Set the private key
                rijndael.Key = pdb.GetBytes(CInt(rijndael.KeySize / 8))

                ' Get the initialization vector from the encrypted stream
                rijndael.IV = ReadByteArray(msDecrypt)

                ' Create a decrytor to perform the stream transform.
                Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor(rijndael.Key, rijndael.IV)

                Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                    Using srDecrypt As New StreamReader(csDecrypt)
                        ' Read the decrypted text from the decrypting stream.
                        plainText = srDecrypt.ReadToEnd()
                    End Using
                End Using
            End Using
        Catch
        Finally
            If rijndael IsNot Nothing Then rijndael.Clear()
        End Try

        Return plainText
    End Function

#End Region
End Class
End Namespace
