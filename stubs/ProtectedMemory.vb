' Stand-in for System.Security.Cryptography.ProtectedMemory, for which Mono throws
' PlatformNotSupportedException. xcSetup compiles it only where the build is not on Windows, so a
' Windows build keeps the real class.
Imports System.Security.Cryptography

''' <summary>
''' Protects bytes in place with a key bound to the current user.
''' </summary>
Public NotInheritable Class ProtectedMemory

    ' XOR with a key stream hashed from the user's name and the scope.
    Public Shared Sub Protect(ByVal userData As Byte(), ByVal scope As MemoryProtectionScope)
        If userData.Length = 0 OrElse userData.Length Mod 16 <> 0 Then
            Throw New CryptographicException("The length of the data to protect must be a multiple of 16 bytes.")
        End If
        Using sha As SHA256 = SHA256.Create()
            Dim abKeyStream As Byte() = Nothing
            For i As Integer = 0 To userData.Length - 1
                If i Mod 32 = 0 Then
                    abKeyStream = sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.UserDomainName & "\" & Environment.UserName & "|" & scope.ToString() & "|" & (i \ 32)))
                End If
                userData(i) = userData(i) Xor abKeyStream(i Mod 32)
            Next
        End Using
    End Sub
End Class
