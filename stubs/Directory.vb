' Stand-in for the folder calls of System.IO.Directory that xcSetup makes: Mono throws
' PlatformNotSupportedException for GetAccessControl and SetAccessControl. xcSetup compiles it only
' where the build is not on Windows; the other calls go on to System.IO.Directory.
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Principal

''' <summary>
''' System.IO.Directory's calls, with folder permissions kept in the Unix permission bits.
''' </summary>
Public NotInheritable Class Directory

    Public Shared Function CreateDirectory(ByVal path As String) As IO.DirectoryInfo
        Return IO.Directory.CreateDirectory(path)
    End Function

    Public Shared Function GetFiles(ByVal path As String) As String()
        Return IO.Directory.GetFiles(path)
    End Function

    Public Shared Sub Delete(ByVal path As String, ByVal recursive As Boolean)
        IO.Directory.Delete(path, recursive)
    End Sub

    ''' <summary>
    ''' An empty set of rules: Unix permissions hold no rules to read back.
    ''' </summary>
    Public Shared Function GetAccessControl(ByVal path As String, ByVal includeSections As AccessControlSections) As DirectorySecurity
        Return New DirectorySecurity()
    End Function

    ''' <summary>
    ''' Gives the folder's Unix "other" bits read, write and search where a rule allows the machine's
    ''' users (BuiltinUsers) the Modify right.
    ''' </summary>
    Public Shared Sub SetAccessControl(ByVal path As String, ByVal directorySecurity As DirectorySecurity)
        Dim sidUsers As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
        For Each rule As FileSystemAccessRule In directorySecurity.GetAccessRules(True, False, GetType(SecurityIdentifier))
            If rule.AccessControlType = AccessControlType.Allow AndAlso rule.IdentityReference.Equals(sidUsers) AndAlso (rule.FileSystemRights And FileSystemRights.Modify) = FileSystemRights.Modify Then
                ' chmod does not map the backslashes that the code builds paths with, as MONO_IOMAP does.
                If chmod(path.Replace("\"c, "/"c), &O777) <> 0 Then
                    Throw New UnauthorizedAccessException("chmod " & path & " failed: " & Marshal.GetLastWin32Error())
                End If
            End If
        Next
    End Sub

    <DllImport("libc", SetLastError:=True)>
    Private Shared Function chmod(ByVal path As String, ByVal mode As UInteger) As Integer
    End Function
End Class
