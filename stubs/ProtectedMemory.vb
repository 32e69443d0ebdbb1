Imports System.Security.Cryptography

''' <summary>
''' Stand-in for System.Security.Cryptography.ProtectedMemory, which Mono does not support. It is
''' compiled into both parts only where the OS is not Windows and, being in the root namespace, binds
''' before the Imports. It encrypts the buffer in place with a key made once per process, and keeps
''' the real class's rule that the length is a multiple of 16 bytes.
''' </summary>
Friend NotInheritable Class ProtectedMemory
    Private Shared ReadOnly oAes As Aes = CreateAes()

    Private Shared Function CreateAes() As Aes
        Dim a As Aes = Aes.Create()
        a.Mode = CipherMode.ECB
        a.Padding = PaddingMode.None
        Return a
    End Function

    Friend Shared Sub Protect(ByVal userData() As Byte, ByVal scope As MemoryProtectionScope)
        Transform(userData, oAes.CreateEncryptor())
    End Sub

    Friend Shared Sub Unprotect(ByVal encryptedData() As Byte, ByVal scope As MemoryProtectionScope)
        Transform(encryptedData, oAes.CreateDecryptor())
    End Sub

    Private Shared Sub Transform(ByVal data() As Byte, ByVal oTransform As ICryptoTransform)
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length Mod 16 <> 0 Then Throw New CryptographicException("The data length must be a multiple of 16 bytes.")
        oTransform.TransformBlock(data, 0, data.Length, data, 0)
    End Sub
End Class
