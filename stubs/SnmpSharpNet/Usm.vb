' SnmpSharpNet replacement: the User-based Security Model (RFC 3414) and its privacy protocols.
' AuthenticationDigests/PrivacyProtocols (numbers are stored in the database: keep them stable),
' SecureAgentParameters (the client's user and the discovered engine), and the Friend UsmCrypto:
' password-to-key and localization (RFC 3414 A.2), HMAC-MD5-96/HMAC-SHA-96, DES-CBC (RFC 3414 8),
' AES-CFB128 (RFC 3826; 192/256-bit keys extended as Kul || H(Kul), the common practice) and
' 3DES-EDE-CBC (key extended by a second password-to-key run over the localized key).

Namespace SnmpSharpNet

    ''' <summary>
    ''' A v3 user's name, protocols and pass phrases are kept here with the engine ID, boots and
    ''' time that SetEngine records, and the time sent grows by the seconds since that call.
    ''' Security hands these to MakeSecurity, which turns each pass phrase into a key localized to
    ''' the engine ID, reuses cached pass-phrase hashes, and lengthens the privacy key until the
    ''' cipher's key length is met. Encrypt takes its salt from a counter that starts at a random
    ''' value and is advanced with Interlocked. DES and 3DES pad the plain text with zeros to a
    ''' multiple of 8 octets. AES runs CFB by encrypting the feedback in ECB mode, so a short last
    ''' block needs no padding. Decrypt undoes either cipher given the 8-octet salt.
    ''' </summary>
    Public Enum AuthenticationDigests
        None = 0
        MD5 = 1
        SHA1 = 2
    End Enum

    Public Enum PrivacyProtocols
        None = 0
        DES = 1
        AES128 = 2
        AES192 = 3
        AES256 = 4
        TripleDES = 5
    End Enum

    ''' <summary>The v3 user (name, protocols, pass phrases), the context, and what discovery
    ''' learned about the agent's engine (ID, boots, time).</summary>
    Public Class SecureAgentParameters
        Public Property SecurityName As New OctetString()
        Public Property Authentication As AuthenticationDigests = AuthenticationDigests.None
        Public Property AuthenticationSecret As New OctetString()
        Public Property Privacy As PrivacyProtocols = PrivacyProtocols.None
        Public Property PrivacySecret As New OctetString()
        Public Property ContextName As New OctetString()
        Public Property ContextEngineId As New OctetString()
        Public Property EngineId As New OctetString()
        Public Property EngineBoots As Integer
        Public Property EngineTime As Integer

        ''' <summary>When EngineTime was learned; the time sent is EngineTime plus the seconds since.</summary>
        Friend TimeStamp As DateTime = DateTime.UtcNow

        Public Sub New()
        End Sub

        ''' <summary>Sets user and protocols; the discovered engine values are kept. A None digest
        ''' gives noAuthNoPriv, a None privacy protocol authNoPriv.</summary>
        Public Sub authPriv(userName As String, authenticationProtocol As AuthenticationDigests, authenticationSecret As String,
                            privacyProtocol As PrivacyProtocols, privacySecret As String)
            SecurityName.Set(userName)
            Authentication = authenticationProtocol
            Me.AuthenticationSecret.Set(authenticationSecret)
            Privacy = If(authenticationProtocol = AuthenticationDigests.None, PrivacyProtocols.None, privacyProtocol)
            Me.PrivacySecret.Set(privacySecret)
        End Sub

        Friend Sub SetEngine(engineId As Byte(), boots As Integer, time As Integer)
            Me.EngineId = New OctetString(engineId)
            EngineBoots = boots
            EngineTime = time
            TimeStamp = DateTime.UtcNow
        End Sub

        Friend Function CurrentEngineTime() As Integer
            Dim t As Long = EngineTime + CLng(Math.Floor((DateTime.UtcNow - TimeStamp).TotalSeconds))
            Return CInt(Math.Min(t, Integer.MaxValue))
        End Function

        Friend Function Flags() As MsgFlags
            Return New MsgFlags(Authentication <> AuthenticationDigests.None,
                                Authentication <> AuthenticationDigests.None AndAlso Privacy <> PrivacyProtocols.None, True)
        End Function

        Friend Function Security() As UsmSecurity
            Return UsmCrypto.MakeSecurity(SecurityName.ToArray(), Authentication, AuthenticationSecret.ToArray(),
                                          Privacy, PrivacySecret.ToArray(), EngineId.ToArray())
        End Function
    End Class

    ''' <summary>A user's localized keys for one engine.</summary>
    Friend Class UsmSecurity
        Friend UserName As Byte()
        Friend Auth As AuthenticationDigests
        Friend AuthKey As Byte()
        Friend Priv As PrivacyProtocols
        Friend PrivKey As Byte()
    End Class

    Friend Module UsmCrypto
        Private ReadOnly KuCache As New Dictionary(Of String, Byte())
        Private ReadOnly Rng As RandomNumberGenerator = RandomNumberGenerator.Create()
        Private _desSalt As Integer = RandomInt()
        Private _aesSalt As Long = CLng(RandomInt() And &H3FFFFFFF) * 4294967296L + RandomInt()

        Friend Function RandomInt() As Integer
            Dim b(3) As Byte
            SyncLock Rng
                Rng.GetBytes(b)
            End SyncLock
            Return BitConverter.ToInt32(b, 0) And &H7FFFFFFF
        End Function

        Friend Function NewHash(proto As AuthenticationDigests) As HashAlgorithm
            Select Case proto
                Case AuthenticationDigests.MD5 : Return MD5.Create()
                Case AuthenticationDigests.SHA1 : Return SHA1.Create()
                Case Else : Throw New SnmpException("No authentication protocol")
            End Select
        End Function

        ''' <summary>RFC 3414 A.2: hash of 1 MiB made by repeating the pass phrase.</summary>
        Friend Function PasswordToKey(proto As AuthenticationDigests, password As Byte()) As Byte()
            If password Is Nothing OrElse password.Length = 0 Then Throw New SnmpException("USM: empty pass phrase")
            Dim cacheKey As String = CInt(proto).ToString() & ":" & Convert.ToBase64String(password)
            SyncLock KuCache
                Dim cached As Byte() = Nothing
                If KuCache.TryGetValue(cacheKey, cached) Then Return cached
            End SyncLock
            Dim big(1048575) As Byte
            For i As Integer = 0 To big.Length - 1
                big(i) = password(i Mod password.Length)
            Next
            Dim ku As Byte()
            Using h As HashAlgorithm = NewHash(proto)
                ku = h.ComputeHash(big)
            End Using
            SyncLock KuCache
                KuCache(cacheKey) = ku
            End SyncLock
            Return ku
        End Function

        ''' <summary>RFC 3414 A.2: Kul = H(Ku || engineID || Ku).</summary>
        Friend Function Localize(proto As AuthenticationDigests, ku As Byte(), engineId As Byte()) As Byte()
            Using h As HashAlgorithm = NewHash(proto)
                Return h.ComputeHash(Ber.Concat(ku, engineId, ku))
            End Using
        End Function

        Friend Function PrivKeyLength(priv As PrivacyProtocols) As Integer
            Select Case priv
                Case PrivacyProtocols.DES, PrivacyProtocols.AES128 : Return 16
                Case PrivacyProtocols.AES192 : Return 24
                Case PrivacyProtocols.AES256, PrivacyProtocols.TripleDES : Return 32
                Case Else : Return 0
            End Select
        End Function

        Friend Function MakeSecurity(userName As Byte(), auth As AuthenticationDigests, authPassword As Byte(),
                                     priv As PrivacyProtocols, privPassword As Byte(), engineId As Byte()) As UsmSecurity
            Dim s As New UsmSecurity With {.UserName = userName, .Auth = auth, .Priv = PrivacyProtocols.None}
            If auth = AuthenticationDigests.None Then Return s
            s.AuthKey = Localize(auth, PasswordToKey(auth, authPassword), engineId)
            If priv <> PrivacyProtocols.None Then
                s.Priv = priv
                Dim key As Byte() = Localize(auth, PasswordToKey(auth, privPassword), engineId)
                Dim need As Integer = PrivKeyLength(priv)
                While key.Length < need
                    If priv = PrivacyProtocols.TripleDES Then
                        key = Ber.Concat(key, Localize(auth, PasswordToKey(auth, key), engineId))
                    Else
                        Using h As HashAlgorithm = NewHash(auth)
                            key = Ber.Concat(key, h.ComputeHash(key))
                        End Using
                    End If
                End While
                s.PrivKey = key.Take(need).ToArray()
            End If
            Return s
        End Function

        ''' <summary>HMAC-MD5-96 / HMAC-SHA-96: the first 12 octets of the HMAC of the message.</summary>
        Friend Function Hmac96(proto As AuthenticationDigests, key As Byte(), message As Byte()) As Byte()
            Dim mac As HMAC
            If proto = AuthenticationDigests.MD5 Then
                mac = New HMACMD5(key)
            Else
                mac = New HMACSHA1(key)
            End If
            Using mac
                Return mac.ComputeHash(message).Take(12).ToArray()
            End Using
        End Function

        Private Function BigEndian(value As Long) As Byte()
            Return New Byte() {CByte((value >> 24) And &HFF), CByte((value >> 16) And &HFF), CByte((value >> 8) And &HFF), CByte(value And &HFF)}
        End Function

        ''' <summary>Encrypts a scoped PDU; privParams receives the salt to send.</summary>
        Friend Function Encrypt(s As UsmSecurity, boots As Integer, time As Integer, plain As Byte(), ByRef privParams As Byte()) As Byte()
            Select Case s.Priv
                Case PrivacyProtocols.DES, PrivacyProtocols.TripleDES
                    Dim counter As Integer = Threading.Interlocked.Increment(_desSalt)
                    privParams = Ber.Concat(BigEndian(boots), BigEndian(counter))
                    Dim padded(((plain.Length + 7) \ 8) * 8 - 1) As Byte
                    Buffer.BlockCopy(plain, 0, padded, 0, plain.Length)
                    Return CbcCipher(s, privParams, padded, True)
                Case PrivacyProtocols.AES128, PrivacyProtocols.AES192, PrivacyProtocols.AES256
                    Dim counter As Long = Threading.Interlocked.Increment(_aesSalt)
                    privParams = Ber.Concat(BigEndian(counter >> 32), BigEndian(counter))
                    Return AesCfb(s, boots, time, privParams, plain, True)
                Case Else
                    Throw New SnmpException("No privacy protocol")
            End Select
        End Function

        Friend Function Decrypt(s As UsmSecurity, boots As Integer, time As Integer, privParams As Byte(), cipher As Byte()) As Byte()
            If privParams Is Nothing OrElse privParams.Length <> 8 Then Throw New SnmpException("USM: bad privacy parameters")
            Select Case s.Priv
                Case PrivacyProtocols.DES, PrivacyProtocols.TripleDES
                    If cipher.Length Mod 8 <> 0 Then Throw New SnmpException("USM: cipher text is not a multiple of 8 octets")
                    Return CbcCipher(s, privParams, cipher, False)
                Case PrivacyProtocols.AES128, PrivacyProtocols.AES192, PrivacyProtocols.AES256
                    Return AesCfb(s, boots, time, privParams, cipher, False)
                Case Else
                    Throw New SnmpException("No privacy protocol")
            End Select
        End Function

        ''' <summary>DES-CBC (key = octets 0..7, pre-IV 8..15) or 3DES-EDE-CBC (key 0..23, pre-IV 24..31);
        ''' IV = pre-IV XOR salt.</summary>
        Private Function CbcCipher(s As UsmSecurity, salt As Byte(), data As Byte(), encrypting As Boolean) As Byte()
            Dim keyLen As Integer = If(s.Priv = PrivacyProtocols.DES, 8, 24)
            Dim key As Byte() = s.PrivKey.Take(keyLen).ToArray()
            Dim iv(7) As Byte
            For i As Integer = 0 To 7
                iv(i) = s.PrivKey(keyLen + i) Xor salt(i)
            Next
            Using alg As SymmetricAlgorithm = If(s.Priv = PrivacyProtocols.DES, CType(DES.Create(), SymmetricAlgorithm), TripleDES.Create())
                alg.Mode = CipherMode.CBC
                alg.Padding = PaddingMode.None
                Using t As ICryptoTransform = If(encrypting, alg.CreateEncryptor(key, iv), alg.CreateDecryptor(key, iv))
                    Return t.TransformFinalBlock(data, 0, data.Length)
                End Using
            End Using
        End Function

        ''' <summary>AES-CFB128 (RFC 3826): IV = engineBoots || engineTime || salt.</summary>
        Private Function AesCfb(s As UsmSecurity, boots As Integer, time As Integer, salt As Byte(), data As Byte(), encrypting As Boolean) As Byte()
            Dim keyLen As Integer = PrivKeyLength(s.Priv)
            Dim feedback As Byte() = Ber.Concat(BigEndian(boots), BigEndian(time), salt)
            Dim out(data.Length - 1) As Byte
            Dim stream(15) As Byte
            Using alg As Aes = Aes.Create()
                alg.Mode = CipherMode.ECB
                alg.Padding = PaddingMode.None
                alg.Key = s.PrivKey.Take(keyLen).ToArray()
                Using t As ICryptoTransform = alg.CreateEncryptor()
                    For i As Integer = 0 To data.Length - 1 Step 16
                        t.TransformBlock(feedback, 0, 16, stream, 0)
                        Dim n As Integer = Math.Min(16, data.Length - i)
                        For j As Integer = 0 To n - 1
                            out(i + j) = data(i + j) Xor stream(j)
                        Next
                        If n = 16 Then
                            feedback = New Byte(15) {}
                            Buffer.BlockCopy(If(encrypting, out, data), i, feedback, 0, 16)
                        End If
                    Next
                End Using
            End Using
            Return out
        End Function
    End Module

End Namespace
