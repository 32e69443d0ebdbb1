' Encrypts and decrypts files, strings and memory streams with a symmetric algorithm chosen by
' name, and creates, reads and re-protects the key files it uses. Shared state drives every
' method: AlgorithmName selects the algorithm, ProtectKey decides whether key and salt bytes are
' wrapped with machine-scope DPAPI, and gSalt holds the Base64 salt for password-derived keys.
' AlgorithmName must be set before any key or cipher call, and for the password paths gSalt must
' first be filled by GenerateSalt or ReadSalt. Each encrypt method draws a fresh IV and writes it
' ahead of the ciphertext, and each decrypt method reads it back from that same front position.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security

''' <summary>
''' All members are Shared and the constructor is private, so the class is used only through its
''' shared state and methods.
''' </summary>
Friend Class clsSymmetricEncr


    Private Shared _ProtectKey As Boolean

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Passed to SymmetricAlgorithm.Create; the value "RIJNDAEL" also makes each encrypt and
    ''' decrypt method switch to a 256-bit block size.
    ''' </summary>
    Friend Shared Property AlgorithmName() As String
        Get
            Return _AlgorithmName
        End Get
        Set(ByVal value As String)
            _AlgorithmName = value
        End Set
    End Property
    Private Shared _AlgorithmName As String

    ''' <summary>
    ''' When True, key bytes in key files are DPAPI-protected with LocalMachine scope, and ReadSalt
    ''' unprotects the salt file bytes as well.
    ''' </summary>
    Friend Shared Property ProtectKey() As Boolean
        Get
            Return _ProtectKey
        End Get
        Set(ByVal value As Boolean)
            _ProtectKey = value
        End Set
    End Property

    ''' <summary>
    ''' Base64 text of the salt; the password paths pass the ASCII bytes of this text, not the
    ''' decoded bytes, to Rfc2898DeriveBytes.
    ''' </summary>
    Friend Shared Property gSalt() As String
        Get
            Return _gSalt
        End Get
        Set(ByVal value As String)
            _gSalt = value
        End Set
    End Property
    Private Shared _gSalt As String

    ''' <summary>
    ''' Loads the whole salt file, unprotects it when ProtectKey is set, and stores it
    ''' Base64-encoded in gSalt, so ProtectKey must be set before the call.
    ''' </summary>
    Friend Shared Sub ReadSalt(ByVal targetfile As String)
        Dim saltData As Byte()
        Using fstr As New FileStream(targetfile, FileMode.Open)

            ReDim saltData(CInt(fstr.Length - 1))
            fstr.Read(saltData, 0, CInt(fstr.Length))
        End Using

        If ProtectKey = True Then
            saltData = Security.Cryptography.ProtectedData.Unprotect(saltData, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
            gSalt = Convert.ToBase64String(saltData)
        Else
            gSalt = Convert.ToBase64String(saltData)
        End If
    End Sub
    ''' <summary>
    ''' New Byte(Size) declares an upper bound, so the salt is Size + 1 random bytes; for Size 16,
    ''' 17 bytes become a 24-character Base64 gSalt kept only in memory.
    ''' </summary>
    Friend Shared Sub GenerateSalt(ByVal Size As Integer)
        Dim c As Byte() = New Byte(Size) {}
        Dim p As New _
                Security.Cryptography.RNGCryptoServiceProvider
        p.GetBytes(c)
        gSalt = Convert.ToBase64String(c)

    End Sub
    ''' <summary>
    ''' Creates a random key of the algorithm's default size, optionally DPAPI-protects it, prefixes
    ''' it with the UTF-8 bytes of keyMetaData and writes targetfile. The layout is metadata then
    ''' key with no length field, so readers must be given the metadata byte count separately.
    ''' </summary>
    Friend Shared Sub GenerateKey(ByVal targetfile As String, Optional ByVal keyMetaData As String = Nothing)

        Dim oSymAlg As SymmetricAlgorithm
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)
        oSymAlg.GenerateKey()
        Dim keydata() As Byte = oSymAlg.Key
        If ProtectKey = True Then
            keydata = Security.Cryptography.ProtectedData.Protect(keydata, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
        End If

        If Not keyMetaData Is Nothing Then
            Dim bmetadata() As Byte = Encoding.UTF8.GetBytes(keyMetaData)
            'get new key array with same length as the key
            Dim bkeydata(keydata.Length - 1) As Byte
            Buffer.BlockCopy(keydata, 0, bkeydata, 0, keydata.Length)
            ReDim keydata(bmetadata.Length + (bkeydata.Length - 1))
            'put metadata into the new buffer
            Buffer.BlockCopy(bmetadata, 0, keydata, 0, bmetadata.Length)
            'put keydata into the new buffer
            Buffer.BlockCopy(bkeydata, 0, keydata, bmetadata.Length, bkeydata.Length)
            ' The temporary copies are zeroed before release so the key bytes do not linger in
            ' them.
            Array.Clear(bmetadata, 0, bmetadata.Length)
            Array.Clear(bkeydata, 0, bkeydata.Length)
            bmetadata = Nothing
            bkeydata = Nothing
        End If

        ' FileMode.Create truncates an existing file, so any previous key stored there is lost.
        Using fstr As New FileStream(targetfile, FileMode.Create)
            fstr.Write(keydata, 0, keydata.Length)
            fstr.Close()
            fstr.Dispose()
        End Using
        Array.Clear(keydata, 0, keydata.Length)
        keydata = Nothing
    End Sub

    ''' <summary>
    ''' Loads a key file into algorithm.Key and returns the metadata text when keyMetaDataSize is
    ''' above 0, Nothing otherwise, or "ERROR" when unprotecting or assigning the key throws; the
    ''' callers here throw on "ERROR".
    ''' </summary>
    Friend Shared Function ReadKey(ByVal algorithm As SymmetricAlgorithm, ByVal keyfile As String, Optional ByVal keyMetaDataSize As Integer = 0) As String
        Dim encryptedKeyData As Byte()
        Dim ret As String = Nothing
        Using fstr As New FileStream(keyfile, FileMode.Open)
            ReDim encryptedKeyData(CInt(fstr.Length - 1))
            fstr.Read(encryptedKeyData, 0, CInt(fstr.Length))
            fstr.Close()
            fstr.Dispose()
        End Using
        ' File lengths other than 32, 61, 207 and 291 bytes are replaced by their 32-byte SHA-256
        ' digest, and this happens before the metadata split below.
        If encryptedKeyData.Length = 32 Or encryptedKeyData.Length = 61 Or encryptedKeyData.Length = 207 Or encryptedKeyData.Length = 291 Then
        Else
            'padd the key
            Dim ossha As New Security.Cryptography.SHA256Managed

            encryptedKeyData = ossha.ComputeHash(encryptedKeyData)
        End If

        ' For a 61-byte file and keyMetaDataSize 29, bytes 0 to 28 are decoded as UTF-8 into the
        ' return value and bytes 29 to 60 form the 32-byte key.
        If keyMetaDataSize > 0 Then
            'extract the metadata
            Dim metadata() As Byte = encryptedKeyData.Take(keyMetaDataSize).ToArray
            encryptedKeyData = encryptedKeyData.Skip(keyMetaDataSize).Take(encryptedKeyData.Length - keyMetaDataSize).ToArray
            ret = Encoding.UTF8.GetString(metadata)
            Array.Clear(metadata, 0, metadata.Length)
            metadata = Nothing

        End If

        ' A key size the algorithm rejects, or a DPAPI blob this machine cannot unprotect, ends up
        ' as the "ERROR" result rather than an exception.
        Try
            If ProtectKey = True Then
                algorithm.Key = Security.Cryptography.ProtectedData.Unprotect(encryptedKeyData, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
            Else

                algorithm.Key = encryptedKeyData
            End If

        Catch ex As Exception
            ret = "ERROR"
        End Try
        Array.Clear(encryptedKeyData, 0, encryptedKeyData.Length)
        encryptedKeyData = Nothing
        Return ret
    End Function


    ''' <summary>
    ''' Reads just the leading keyMetaDataSize bytes and returns them as UTF-8 text joined by a
    ''' colon to the total file length, e.g. "abc:35" for a 35-byte file starting with "abc". With
    ''' the default size 0 the array is empty and the result is a colon and the length.
    ''' </summary>
    Friend Shared Function ReadKeyOwner(ByVal keyfile As String, Optional ByVal keyMetaDataSize As Integer = 0) As String

        Dim encryptedKeyData As Byte()
        Dim keysize As Integer = 0
        Using fstr As New FileStream(keyfile, FileMode.Open)

            keysize = CInt(fstr.Length)
            ReDim encryptedKeyData(keyMetaDataSize - 1)
            fstr.Read(encryptedKeyData, 0, keyMetaDataSize)

            fstr.Close()
            fstr.Dispose()
        End Using
        Return Encoding.UTF8.GetString(encryptedKeyData) & ":" & keysize
    End Function
    ''' <summary>
    ''' Rewrites a key file with its key bytes protected or unprotected under machine-scope DPAPI,
    ''' keeping the metadata prefix in front when keyMetaData is given.
    ''' </summary>
    Friend Shared Sub changeKeyProtection(ByVal bprotectKey As Boolean, ByVal keyfile As String, Optional ByVal keyMetaData As String = Nothing)
        Dim keydata() As Byte

        'read the key file
        Using fstr As New FileStream(keyfile, FileMode.Open)

            ReDim keydata(CInt(fstr.Length - 1))
            fstr.Read(keydata, 0, CInt(fstr.Length))

            fstr.Close()
        End Using

        ' Without keyMetaData the whole file is treated as key bytes, so a file that carries a
        ' prefix must be given the same metadata text it was generated with.
        If Not keyMetaData Is Nothing Then

            ' The split uses the UTF-8 byte count of keyMetaData, as GenerateKey stores it.
            Dim kfMetaData() As Byte = keydata.Take(Encoding.UTF8.GetByteCount(keyMetaData)).ToArray
            ' The key part is everything after the prefix; 5 metadata bytes in a 37-byte file
            ' leave 32 key bytes.
            keydata = keydata.Skip(kfMetaData.Length).Take(keydata.Length - kfMetaData.Length).ToArray
            If bprotectKey = True Then

                ' A failed protect or unprotect leaves the file unchanged and its exception propagates.
                Try
                    keydata = Security.Cryptography.ProtectedData.Protect(keydata, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
                    kfMetaData = Encoding.UTF8.GetBytes(keyMetaData)

                Catch ex As Exception
                    Throw
                End Try
            Else

                Try
                    keydata = Security.Cryptography.ProtectedData.Unprotect(keydata, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
                    kfMetaData = Encoding.UTF8.GetBytes(keyMetaData)

                Catch ex As Exception
                    Throw
                End Try
            End If
            ' The buffer is rebuilt as metadata followed by the converted key, the same layout
            ' GenerateKey writes.
            Dim protk(keydata.Length - 1) As Byte
            Buffer.BlockCopy(keydata, 0, protk, 0, keydata.Length)
            ReDim keydata(kfMetaData.Length + (protk.Length - 1))
            'put metadata into the new buffer
            Buffer.BlockCopy(kfMetaData, 0, keydata, 0, kfMetaData.Length)
            'put keydata into the new buffer
            Buffer.BlockCopy(protk, 0, keydata, kfMetaData.Length, protk.Length)
            Array.Clear(kfMetaData, 0, kfMetaData.Length)
            Array.Clear(protk, 0, protk.Length)
            kfMetaData = Nothing
            protk = Nothing
        Else
            If bprotectKey = True Then
                keydata = Security.Cryptography.ProtectedData.Protect(keydata, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
            Else
                keydata = Security.Cryptography.ProtectedData.Unprotect(keydata, Nothing, System.Security.Cryptography.DataProtectionScope.LocalMachine)
            End If
        End If


        ' The length check covers the whole buffer, prefix included, and throws before the file is
        ' opened for writing, so an unexpected length leaves the file as it was.
        If keydata.Length = 32 Or keydata.Length = 61 Or keydata.Length = 207 Or keydata.Length = 291 Then

        Else
            Throw New ApplicationException("KEYLENGTH: " & keydata.Length)


        End If
        'write the keyfile
        Using fstr As New FileStream(keyfile, FileMode.Create)
            fstr.Write(keydata, 0, keydata.Length)
            fstr.Close()
        End Using

    End Sub
    ''' <summary>
    ''' Encrypts a whole file into outFile as IV followed by ciphertext; a keyfile supplies the key,
    ''' otherwise it is derived from password and gSalt.
    ''' </summary>
    Friend Shared Sub EncryptFile(ByVal inFile As String, ByVal outFile As String, Optional ByVal keyfile As String = Nothing, Optional ByVal password As String = Nothing)
        Dim plainText() As Byte = Nothing

        Using fstr As New FileStream(inFile, FileMode.Open)

            ReDim plainText(CInt(fstr.Length - 1))
            fstr.Read(plainText, 0, plainText.Length)
            fstr.Close()
        End Using


        Dim oSymAlg As SymmetricAlgorithm

        ' Create returns Nothing for names it does not recognize, so AlgorithmName must be a name
        ' the framework knows.
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)

        Select Case AlgorithmName

            ' A 256-bit block size makes the IV 32 bytes long, and the decrypt methods apply the
            ' same switch so they read back an IV of matching length.
            Case "RIJNDAEL"
                oSymAlg.BlockSize = 256
        End Select

        ' VB compares a Nothing string as empty here, so an empty keyfile also falls through to
        ' the password branch.
        If keyfile <> Nothing Then
            If ReadKey(oSymAlg, keyfile) = "ERROR" Then Throw New CryptographicException("Unable to read the key file.")

        Else

            ' The 32-byte derived key depends on both the password and the current gSalt text, so
            ' decrypting needs the same salt loaded.
            Dim derive As New _
            Rfc2898DeriveBytes(password, _
                       Encoding.ASCII.GetBytes(gSalt))
            oSymAlg.Key = derive.GetBytes(32)

        End If

        Try
            Dim ms As New MemoryStream()

            ' A fresh random IV per call makes identical input encrypt differently each time; it
            ' is stored in clear so decryption can recover it.
            oSymAlg.GenerateIV()


            'write the IV to the beginning of the memory stream
            ms.Write(oSymAlg.IV, 0, oSymAlg.IV.Length)
            Dim cryptStream As CryptoStream = New CryptoStream(ms, oSymAlg.CreateEncryptor, CryptoStreamMode.Write)

            'write the actual payload
            cryptStream.Write(plainText, 0, plainText.Length)
            ' FlushFinalBlock writes the padded last block; without it the output would lack its
            ' final bytes.
            cryptStream.FlushFinalBlock()

            Using fstr As New FileStream(outFile, FileMode.Create)
                ms.WriteTo(fstr)
                fstr.Close()
            End Using

        Catch ex As Exception

            ' Any failure in this block, including file write errors, surfaces as this
            ' CryptographicException, and the original exception is not attached.
            Throw New CryptographicException("Error encrypting file.")

        End Try
    End Sub

    ''' <summary>
    ''' Same scheme as EncryptFile for a UTF-8 string, returning IV plus ciphertext in memory
    ''' instead of writing a file.
    ''' </summary>
    Friend Shared Function EncryptString(ByVal data As String, Optional ByVal keyfile As String = Nothing, Optional ByVal password As String = Nothing) As Byte()
        Dim dataBytes() As Byte = Encoding.UTF8.GetBytes(data)
        Dim oSymAlg As SymmetricAlgorithm
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)
        Select Case AlgorithmName

            Case "RIJNDAEL"
                oSymAlg.BlockSize = 256
        End Select

        If keyfile <> Nothing Then
            If ReadKey(oSymAlg, keyfile) = "ERROR" Then Throw New CryptographicException("Unable to read the key file.")

        Else

            Dim derive As New _
            Rfc2898DeriveBytes(password, _
                       Encoding.ASCII.GetBytes(gSalt))
            oSymAlg.Key = derive.GetBytes(32)

        End If

        Dim ms As New MemoryStream()

        oSymAlg.GenerateIV()


        'write the IV to the beginning of the memory stream
        ms.Write(oSymAlg.IV, 0, oSymAlg.IV.Length)
        Dim cryptStream As CryptoStream = New CryptoStream(ms, oSymAlg.CreateEncryptor, CryptoStreamMode.Write)

        'write the actual payload
        cryptStream.Write(dataBytes, 0, dataBytes.Length)
        cryptStream.FlushFinalBlock()

        Return ms.ToArray
    End Function

    ''' <summary>
    ''' Reverses EncryptFile: the first IV-length bytes of inFile are the IV and the rest is
    ''' ciphertext, with the same key source rules.
    ''' </summary>
    Friend Shared Sub DecryptFile(ByVal inFile As String, ByVal outFile As String, Optional ByVal keyfile As String = Nothing, Optional ByVal password As String = Nothing)

        Dim cipherText() As Byte = Nothing

        Using fstr As New FileStream(inFile, FileMode.Open)
            ReDim cipherText(CInt(fstr.Length - 1))
            fstr.Read(cipherText, 0, cipherText.Length)
            fstr.Close()
        End Using
        Dim oSymAlg As SymmetricAlgorithm
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)

        Select Case AlgorithmName

            Case "RIJNDAEL"
                oSymAlg.BlockSize = 256
        End Select

        If keyfile <> Nothing Then
            If ReadKey(oSymAlg, keyfile) = "ERROR" Then Throw New CryptographicException("Unable to read the key file.")

        Else

            Dim derive As New _
            Rfc2898DeriveBytes(password, _
                       Encoding.ASCII.GetBytes(gSalt))
            oSymAlg.Key = derive.GetBytes(32)

        End If

        Try
            Dim ms As New MemoryStream
            Dim ivIndex As Integer = 0
            ' oSymAlg.IV already holds a random IV of the block size, so its length tells how many
            ' leading bytes to take, e.g. 16 for a 128-bit block or 32 after the RIJNDAEL switch.
            Dim ivarray(oSymAlg.IV.Length - 1) As Byte

            'read the original IV
            Array.Copy(cipherText, ivarray, ivarray.Length)
            oSymAlg.IV = ivarray
            ivIndex = ivIndex + oSymAlg.IV.Length


            Dim cryptStream As CryptoStream = _
                    New CryptoStream(ms, oSymAlg.CreateDecryptor, CryptoStreamMode.Write)

            cryptStream.Write(cipherText, ivIndex, cipherText.Length _
                            - ivIndex)
            ' A wrong key or altered ciphertext typically fails here on padding, which the Catch
            ' turns into a CryptographicException.
            cryptStream.FlushFinalBlock()

            Using fstr As New FileStream(outFile, FileMode.Create)
                ms.WriteTo(fstr)
                fstr.Close()
            End Using

        Catch ex As Exception

            Throw New CryptographicException("Error encrypting file.")

        End Try
    End Sub


    ''' <summary>
    ''' Byte-array counterpart of DecryptFile that returns the plaintext decoded as UTF-8.
    ''' </summary>
    Friend Shared Function DecryptString(ByVal data() As Byte, Optional ByVal keyfile As String = Nothing, Optional ByVal password As String = Nothing, Optional ByVal saltFile As String = Nothing) As String


        Dim oSymAlg As SymmetricAlgorithm
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)

        Select Case AlgorithmName

            Case "RIJNDAEL"
                oSymAlg.BlockSize = 256
        End Select

        If keyfile <> Nothing Then
            If ReadKey(oSymAlg, keyfile) = "ERROR" Then Throw New CryptographicException("Unable to read the key file.")
        Else
            Dim derive As New _
            Rfc2898DeriveBytes(password, _
                            Encoding.ASCII.GetBytes(gSalt))
            oSymAlg.Key = derive.GetBytes(32)

        End If

        Dim ms As New MemoryStream
        Dim ivIndex As Integer = 0
        Dim ivarray(oSymAlg.IV.Length - 1) As Byte

        'read the original IV
        Array.Copy(data, ivarray, ivarray.Length)
        oSymAlg.IV = ivarray
        ivIndex = ivIndex + oSymAlg.IV.Length


        Dim cryptStream As CryptoStream = _
                New CryptoStream(ms, oSymAlg.CreateDecryptor, CryptoStreamMode.Write)



        cryptStream.Write(data, ivIndex, data.Length - ivIndex)
        cryptStream.FlushFinalBlock()

        Return Encoding.UTF8.GetString(ms.ToArray)
    End Function


    ''' <summary>
    ''' Decrypts like DecryptString but returns the plaintext in a MemoryStream whose buffer is left
    ''' encrypted with ProtectedMemory, to be handed to EncryptString2. The password arrives as a
    ''' SecureString, and keyFileMetaSize is passed on to ReadKey to strip a metadata prefix.
    ''' </summary>
    Friend Shared Function DecryptString2(ByVal data() As Byte, Optional ByVal keyfile As String = Nothing, Optional ByVal password As SecureString = Nothing, Optional ByVal saltFile As String = Nothing, Optional ByVal keyFileMetaSize As Integer = 0) As MemoryStream


        Dim oSymAlg As SymmetricAlgorithm
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)

        Select Case AlgorithmName

            Case "RIJNDAEL"
                oSymAlg.BlockSize = 256
        End Select

        If keyfile <> Nothing Then
            If ReadKey(oSymAlg, keyfile, keyFileMetaSize) = "ERROR" Then Throw New CryptographicException("Unable to read the key file.")
        Else
            ' The password is copied to an unmanaged BSTR only for the derivation, and the Finally
            ' zeroes and frees it whether or not derivation succeeds.
            Dim n As IntPtr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(password)
            Try

                Dim derive = New Rfc2898DeriveBytes(System.Runtime.InteropServices.Marshal.PtrToStringBSTR(n), _
                           Encoding.ASCII.GetBytes(gSalt))
                oSymAlg.Key = derive.GetBytes(32)
                derive.Reset()
            Catch ex As Exception
                Throw
            Finally
                System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(n)
            End Try

        End If

        Dim ms As New MemoryStream
        Dim ivIndex As Integer = 0
        Dim ivarray(oSymAlg.IV.Length - 1) As Byte

        'read the original IV
        Array.Copy(data, ivarray, ivarray.Length)
        oSymAlg.IV = ivarray
        ivIndex = ivIndex + oSymAlg.IV.Length


        Dim cryptStream As CryptoStream = _
                New CryptoStream(ms, oSymAlg.CreateDecryptor, CryptoStreamMode.Write)



        cryptStream.Write(data, ivIndex, data.Length - ivIndex)
        cryptStream.FlushFinalBlock()
        cryptStream.Dispose()

        'Protect the memory
        ProtectedMemory.Protect(ms.GetBuffer, MemoryProtectionScope.SameLogon)
        ' The stream goes back still protected; its bytes are readable only after
        ' ProtectedMemory.Unprotect in the same logon session, as EncryptString2 does. Protect
        ' works on the whole array GetBuffer returns, which can be longer than ms.Length, and
        ' requires a length that is a multiple of 16 bytes.
        Return ms
    End Function


    ''' <summary>
    ''' Counterpart of DecryptString2. It expects data's buffer to be protected with SameLogon
    ''' scope.
    ''' </summary>
    Friend Shared Function EncryptString2(ByVal data As MemoryStream, Optional ByVal keyfile As String = Nothing, Optional ByVal password As SecureString = Nothing, Optional ByVal keyFileMetaSize As Integer = 0) As Byte()


        ' Key setup mirrors DecryptString2, so the same keyfile and metadata size, or the same
        ' password and gSalt, must be used to round-trip the data.
        Dim oSymAlg As SymmetricAlgorithm
        oSymAlg = SymmetricAlgorithm.Create(AlgorithmName)

        Select Case AlgorithmName

            Case "RIJNDAEL"
                oSymAlg.BlockSize = 256
        End Select


        If keyfile <> Nothing Then
            If ReadKey(oSymAlg, keyfile, keyFileMetaSize) = "ERROR" Then Throw New CryptographicException("Unable to read the key file.")
        Else
            Dim n As IntPtr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(password)
            Try

                Dim derive = New Rfc2898DeriveBytes(System.Runtime.InteropServices.Marshal.PtrToStringBSTR(n), _
                           Encoding.ASCII.GetBytes(gSalt))
                oSymAlg.Key = derive.GetBytes(32)
                derive.Reset()
            Catch ex As Exception
                Throw
            Finally
                System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(n)
            End Try

        End If

        Dim ms As New MemoryStream()

        oSymAlg.GenerateIV()


        'write the IV to the beginning of the memory stream
        ms.Write(oSymAlg.IV, 0, oSymAlg.IV.Length)
        Dim cryptStream As CryptoStream = New CryptoStream(ms, oSymAlg.CreateEncryptor, CryptoStreamMode.Write)
        'Unprotect the data
        ProtectedMemory.Unprotect(data.GetBuffer, MemoryProtectionScope.SameLogon)
        'write the actual payload
        cryptStream.Write(data.ToArray, 0, data.ToArray.Length)
        ' The caller's stream is disposed here and cannot be reused after the call; its buffer was
        ' unprotected in place above.
        data.Flush()
        data.Dispose()
        cryptStream.FlushFinalBlock()
        cryptStream.Close()
        ' Clear releases the algorithm's resources and key material before the IV-prefixed
        ' ciphertext is returned.
        oSymAlg.Clear()
        Return ms.ToArray
    End Function
End Class
