Imports System.Net.NetworkInformation
Imports System.Security.Cryptography

Module modGetSystemInfo

    ''' <summary>
    ''' This machine's ID, with dashes: the machine's name and its first network adapter's address,
    ''' hashed into hex groups. It is the key of user.dat and, without its dashes, the MID that
    ''' webRegister sends.
    ''' </summary>
    Friend Function generateMachineID() As String
        Dim sIdentity As String = Environment.MachineName
        For Each nicAdapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
            If nicAdapter.NetworkInterfaceType <> NetworkInterfaceType.Loopback Then
                sIdentity &= "|" & nicAdapter.GetPhysicalAddress().ToString()
                Exit For
            End If
        Next
        Using md5Hash As MD5 = MD5.Create()
            Return New Guid(md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sIdentity))).ToString().ToUpper()
        End Using
    End Function
End Module
