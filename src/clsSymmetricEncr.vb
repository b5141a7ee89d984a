Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Symmetric encryption of the settings file with the algorithm named in AlgorithmName.
''' </summary>
Public Class clsSymmetricEncr

    ''' <summary>
    ''' The algorithm's name, as SymmetricAlgorithm.Create takes it ("RIJNDAEL").
    ''' </summary>
    Public Shared AlgorithmName As String
    ''' <summary>
    ''' The salt of the key derived from the password.
    ''' </summary>
    Public Shared gSalt As String

    ''' <summary>
    ''' Encrypts the stream's Length bytes.
    ''' </summary>
    Public Shared Function EncryptString2(ByVal msClear As MemoryStream, ByVal abKey As Byte(), ByVal secPassword As SecureString, ByVal iKeySize As Integer) As Byte()
        Dim abClear As Byte() = msClear.ToArray()
        Using algSymmetric As SymmetricAlgorithm = CreateAlgorithm(abKey, secPassword, Nothing, iKeySize)
            Return algSymmetric.CreateEncryptor().TransformFinalBlock(abClear, 0, abClear.Length)
        End Using
    End Function

    ''' <summary>
    ''' Decrypts into a stream of the decrypted bytes.
    ''' </summary>
    Public Shared Function DecryptString2(ByVal abCipher As Byte(), ByVal abKey As Byte(), ByVal secPassword As SecureString, ByVal abIV As Byte(), ByVal iKeySize As Integer) As MemoryStream
        Using algSymmetric As SymmetricAlgorithm = CreateAlgorithm(abKey, secPassword, abIV, iKeySize)
            Dim abClear As Byte() = algSymmetric.CreateDecryptor().TransformFinalBlock(abCipher, 0, abCipher.Length)
            Return New MemoryStream(abClear)
        End Using
    End Function

    ' No key or IV given: both are derived from the password and gSalt. Key size 0: the algorithm's own.
    Private Shared Function CreateAlgorithm(ByVal abKey As Byte(), ByVal secPassword As SecureString, ByVal abIV As Byte(), ByVal iKeySize As Integer) As SymmetricAlgorithm
        Dim algSymmetric As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        If iKeySize <> 0 Then algSymmetric.KeySize = iKeySize
        Dim ptrPassword As IntPtr = Marshal.SecureStringToGlobalAllocUnicode(secPassword)
        Try
            Using kdfPassword As New Rfc2898DeriveBytes(Marshal.PtrToStringUni(ptrPassword), System.Text.Encoding.UTF8.GetBytes(gSalt))
                algSymmetric.Key = If(abKey, kdfPassword.GetBytes(algSymmetric.KeySize \ 8))
                algSymmetric.IV = If(abIV, kdfPassword.GetBytes(algSymmetric.BlockSize \ 8))
            End Using
        Finally
            Marshal.ZeroFreeGlobalAllocUnicode(ptrPassword)
        End Try
        Return algSymmetric
    End Function
End Class
