' Stand-in for the .NET Framework's registration tool, Regasm.exe, which this machine lacks. Given
' [/unregister] "<dll>", it registers (or removes) in the registry each COM-visible class of the DLL
' that has a ProgId and a Guid: HKCR\<ProgId>\CLSID and HKCR\CLSID\{guid}\InprocServer32 with the
' DLL's CodeBase, as /CODEBASE does. Run as the 32-bit tool (from Framework, not Framework64) on a
' 64-bit OS, it writes the class under Wow6432Node\CLSID, where Windows' redirection puts it.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module Regasm

    Function Main(ByVal args As String()) As Integer
        Dim bUnregister As Boolean = args.Contains("/unregister", StringComparer.OrdinalIgnoreCase)
        Dim sDll As String = Path.GetFullPath(args.Last().Replace("\"c, Path.DirectorySeparatorChar))
        Dim sClsidRoot As String = "CLSID\"
        If Environment.Is64BitOperatingSystem AndAlso Not Assembly.GetExecutingAssembly().Location.Contains("Framework64") Then
            sClsidRoot = "Wow6432Node\CLSID\"
        End If
        Dim iClasses As Integer = 0
        Try
            For Each tClass As Type In Assembly.LoadFrom(sDll).GetExportedTypes()
                Dim attProgId As ProgIdAttribute = tClass.GetCustomAttribute(Of ProgIdAttribute)()
                Dim attVisible As ComVisibleAttribute = If(tClass.GetCustomAttribute(Of ComVisibleAttribute)(), tClass.Assembly.GetCustomAttribute(Of ComVisibleAttribute)())
                If attProgId Is Nothing OrElse tClass.GetCustomAttribute(Of GuidAttribute)() Is Nothing OrElse (attVisible IsNot Nothing AndAlso Not attVisible.Value) Then
                    Continue For
                End If
                Dim sClsid As String = tClass.GUID.ToString("B").ToUpper()
                If bUnregister Then
                    Registry.ClassesRoot.DeleteSubKeyTree(attProgId.Value, False)
                    Registry.ClassesRoot.DeleteSubKeyTree(sClsidRoot & sClsid, False)
                    Console.WriteLine("Unregistered " & attProgId.Value & " " & sClsid)
                Else
                    Using regProgId As RegistryKey = Registry.ClassesRoot.CreateSubKey(attProgId.Value & "\CLSID")
                        regProgId.SetValue("", sClsid)
                    End Using
                    Using regServer As RegistryKey = Registry.ClassesRoot.CreateSubKey(sClsidRoot & sClsid & "\InprocServer32")
                        regServer.SetValue("", "mscoree.dll")
                        regServer.SetValue("Class", tClass.FullName)
                        regServer.SetValue("Assembly", tClass.Assembly.FullName)
                        regServer.SetValue("CodeBase", New Uri(sDll).AbsoluteUri)
                    End Using
                    Console.WriteLine("Registered " & attProgId.Value & " " & sClsid & " under HKCR\" & sClsidRoot)
                End If
                iClasses += 1
            Next
        Catch ex As Exception
            Console.Error.WriteLine("RegAsm : error RA0000 : " & ex.Message)
            Return 100
        End Try
        If iClasses = 0 Then
            Console.Error.WriteLine("RegAsm : error RA0000 : No COM-visible class with a ProgId and a Guid in " & sDll)
            Return 100
        End If
        Return 0
    End Function
End Module
