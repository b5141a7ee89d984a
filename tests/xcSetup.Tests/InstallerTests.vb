Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The jobs through modInstaller, with Mono's registry, windir and temp in a temporary folder.
''' </summary>
Public Class InstallerTests

    ''' <summary>
    ''' This goes five folder levels up from the test output folder, and the src and stubs paths are
    ''' built from there.
    ''' </summary>
    Private Shared ReadOnly sRepo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    ''' <summary>
    ''' Each run gets a unique root, so folders and registry data left by earlier runs cannot show
    ''' up in this one.
    ''' </summary>
    Private Shared ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "xcSetupTests-" & Guid.NewGuid().ToString("N"))
    Private Const sAddinsKey As String = "SOFTWARE\Microsoft\Office\Excel\Addins\xCELLcolor.Connect"
    Private Const sUninstallKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\xCELLcolor"
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so each test gets its own app,
    ''' settings and temp folders.
    ''' </summary>
    Private ReadOnly sAppFold As String = NewFolder()
    Private ReadOnly sSetFold As String = NewFolder()
    Private ReadOnly sTemp As String = NewFolder()

    ''' <summary>
    ''' A shared constructor runs before the first instance is built, and so before any test's first
    ''' registry call.
    ''' </summary>
    Shared Sub New()
        ' Read once, at the first registry call, by this process and the Regasm that it starts.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(sRoot, "registry"))
    End Sub

    Public Sub New()
        ' installApp runs against this windir folder; FailedInstallShowsErrorAndWritesLog points
        ' windir at the empty temp folder to make the install fail.
        Environment.SetEnvironmentVariable("windir", Path.Combine(sRepo, "stubs/windir"))
        Environment.SetEnvironmentVariable("temp", sTemp)
        ' The module globals live for the whole process and the tests run one after another, so
        ' each test resets them here.
        g_Settings = New Dictionary(Of String, String) From {{"LicType", "Trial"}, {"TransID", ""}}
        g_dicInstallChecks = New Dictionary(Of String, String) From {{"OSArch", "64"}, {"ExcelArch", "64"}}
    End Sub

    Private Shared Function NewFolder() As String
        Return IO.Directory.CreateDirectory(Path.Combine(sRoot, Guid.NewGuid().ToString("N"))).FullName
    End Function

    <Fact>
    Public Sub InstallThenUninstallLeavesNothing()
        installApp(sAppFold, sSetFold)
        For Each sFile As String In {sAppFold & "/xCELLcolor.dll", sAppFold & "/eula.txt", sSetFold & "/license.xml", sSetFold & "/user.dat"}
            Assert.True(File.Exists(sFile), sFile)
        Next
        ' Mono keeps the values of a key that this process read before, so another test's CodeBase may show.
        Assert.Matches("^file:///.*/xCELLcolor\.dll$", g_dicInstallChecks("CDB"))
        ' LoadBehavior 3 is the value that installApp must write under the Addins key.
        Assert.Equal(3, Registry.LocalMachine.OpenSubKey(sAddinsKey).GetValue("LoadBehavior"))
        Dim regUninstall As RegistryKey = Registry.LocalMachine.OpenSubKey(sUninstallKey)
        Assert.Equal("2.1.0.0", regUninstall.GetValue("DisplayVersion"))
        ' EstimatedSize is in KB; CInt rounds half to even, so a DLL of 10,752 bytes gives 10.5
        ' and then 10.
        Assert.Equal(CInt(New FileInfo(sAppFold & "/xCELLcolor.dll").Length / 1024), regUninstall.GetValue("EstimatedSize"))
        ' The Uninstall entry must start the setup copy that Main places in the parent of the
        ' settings folder.
        Assert.EndsWith("PRIBEVIO\xcSetup.exe", CStr(regUninstall.GetValue("UninstallString")))

        ' Mode 2 must remove the Addins key, the Uninstall key, the HKCR ProgId and the app folder
        ' itself.
        uninstallApp(2, sAppFold, sSetFold)
        Assert.Null(Registry.LocalMachine.OpenSubKey(sAddinsKey))
        Assert.Null(Registry.LocalMachine.OpenSubKey(sUninstallKey))
        Assert.Null(Registry.ClassesRoot.OpenSubKey("xCELLcolor.Connect"))
        Assert.False(IO.Directory.Exists(sAppFold))
    End Sub

    <Fact>
    Public Sub ReinstallBringsBackAKeptLicence()
        installApp(sAppFold, sSetFold)
        ' The settings are changed before the mode-1 removal, so the kept licence can only carry
        ' these values and not those of the first install.
        g_Settings = New Dictionary(Of String, String) From {{"LicType", "Standard"}, {"TransID", "TX-4711"}}
        uninstallApp(1, sAppFold, sSetFold)
        ' Mode 1 empties the app folder but keeps it, and parks the licence data in an XML file in
        ' temp.
        Assert.Empty(IO.Directory.GetFiles(sAppFold))
        Assert.True(File.Exists(sTemp & "/xCELLcolor.xml"))

        ' installApp adds CDB to this dictionary, so it is reset to let the second install start
        ' from the same state as the first.
        g_dicInstallChecks = New Dictionary(Of String, String) From {{"OSArch", "64"}, {"ExcelArch", "64"}}
        installApp(sAppFold, sSetFold)
        ' The reinstall writes the kept TransID to TID.txt and uses up the parked XML file.
        Assert.Equal("TX-4711", File.ReadAllText(sSetFold & "/TID.txt"))
        Assert.False(File.Exists(sTemp & "/xCELLcolor.xml"))
    End Sub

    <Fact>
    Public Sub FailedInstallShowsErrorAndWritesLog()
        Environment.SetEnvironmentVariable("windir", sTemp)
        Dim exInstall As Exception = Assert.ThrowsAny(Of Exception)(Sub() installApp(sAppFold, sSetFold))
        ' The message carries only the error code, and the details go into the log file.
        Assert.Equal("ERROR (200)", exInstall.Message)
        ' The log is stored as Base64 of UTF-16 text.
        Dim sLog As String = Text.Encoding.Unicode.GetString(Convert.FromBase64String(File.ReadAllText(sAppFold & "/INSTALL_LOG.TXT")))
        ' DLL=True shows that the DLL was in place before the registration step failed, and that
        ' step still leaves its RGA entry.
        Assert.Contains("DLL=True" & Environment.NewLine, sLog)
        Assert.Contains("RGA=", sLog)
    End Sub

    <Fact>
    Public Sub ExcelProcessIsFound()
        Assert.False(isExcelRunning())
        Dim sExcel As String = Path.Combine(sTemp, "EXCEL.EXE")
        ' A copy of sleep named EXCEL.EXE gives a process with the name that isExcelRunning looks
        ' for, and 60 seconds outlasts the check.
        File.Copy("/bin/sleep", sExcel)
        Using procExcel As Process = Process.Start(sExcel, "60")
            Try
                Assert.True(isExcelRunning())
            Finally
                ' The process is killed in Finally so that it does not outlive a failed assertion.
                procExcel.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PriorInstallReadsTheSettingsFile()
        ' An empty settings folder gives False.
        Assert.False(priorAppInstall(sSetFold))
        createSettingsFile(sSetFold & "/user.dat")
        ' g_Settings is cleared so that the LicType read back can only come from the file.
        g_Settings = New Dictionary(Of String, String)
        Assert.True(priorAppInstall(sSetFold))
        Assert.Equal("Trial", g_Settings("LicType"))
    End Sub

    <Fact>
    Public Sub LicenceIsRefusedWithoutTheMakersKey()
        File.Copy(Path.Combine(sRepo, "src/Resources/license_trial.xml"), sSetFold & "/license.xml")
        ' The shipped trial licence must be refused with code [103], and priorAppInstall must then
        ' report no prior install.
        Dim exLicence As CryptographicException = Assert.Throws(Of CryptographicException)(Function() ChkLicenseFile(sSetFold & "/license.xml"))
        Assert.Contains("[103]", exLicence.Message)
        Assert.False(priorAppInstall(sSetFold))
    End Sub

    <Fact>
    Public Sub SettingsFileReadsBack()
        Dim sFile As String = sSetFold & "/user.dat"
        createSettingsFile(sFile)
        Dim dicSettings As Dictionary(Of String, String) = ReadSettingsFromFile(sFile)
        Assert.Equal("00", dicSettings("TryCnt"))
        Assert.Equal("Trial", dicSettings("LicType"))
        Assert.Equal("", dicSettings("TransID"))
        ' FileCreateDate must fall within the last minute.
        Assert.InRange(Date.Parse(dicSettings("FileCreateDate")), Now.AddMinutes(-1), Now)
        ' Nothing bound to this logon session is saved: under DPAPI and the machine-ID cipher lies the XML.
        Dim secMachineID As New System.Security.SecureString()
        For Each cMachKey As Char In generateMachineID()
            secMachineID.AppendChar(cMachKey)
        Next
        ' The file is unwrapped in two layers: first DPAPI machine scope, then the symmetric
        ' cipher, whose key and IV both come from the machine ID and gSalt; key size 0 keeps the
        ' algorithm's own key size.
        Dim msXml As MemoryStream = clsSymmetricEncr.DecryptString2(ProtectedData.Unprotect(File.ReadAllBytes(sFile), Nothing, DataProtectionScope.LocalMachine), Nothing, secMachineID, Nothing, 0)
        Assert.Contains("<TryCnt>00</TryCnt>", Text.Encoding.UTF8.GetString(msXml.ToArray()))
    End Sub

    <Fact>
    Public Sub DamagedOrMissingSettingsFileGives101()
        Dim sFile As String = sSetFold & "/user.dat"
        createSettingsFile(sFile)
        Dim abData As Byte() = File.ReadAllBytes(sFile)
        ' One bit of the middle byte is flipped, for example byte 500 of a 1,000-byte file; a
        ' damaged file and a missing file must both give [101].
        abData(abData.Length \ 2) = abData(abData.Length \ 2) Xor CByte(1)
        File.WriteAllBytes(sFile, abData)
        Assert.Contains("[101]", Assert.Throws(Of ApplicationException)(Function() ReadSettingsFromFile(sFile)).Message)
        Assert.Contains("[101]", Assert.Throws(Of ApplicationException)(Function() ReadSettingsFromFile(sSetFold & "/none.dat")).Message)
    End Sub

    <Fact>
    Public Sub WebRegisterSendsTheMachineID()
        Using procVendor As Process = StartVendor()
            Assert.True(webRegister(""))
            ' The vendor process prints the MID it received: the machine ID without its dashes,
            ' followed by COL.
            Assert.Equal("MID=" & generateMachineID().Replace("-", "") & "COL", procVendor.StandardOutput.ReadLine())
            procVendor.Kill()
        End Using
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & FreePort())
        ' With nothing listening on the proxy port, webRegister must return False rather than
        ' throw.
        Assert.False(webRegister(""))
    End Sub

    <Fact>
    Public Sub ProxyThatAsksForCredentialsTakesThem()
        Using procVendor As Process = StartVendor("user", "secret")
            ' The answer has the form host:port,flag, and the flag must be AUTHENTICATE here.
            Dim asProxy As String() = checkProxyServer().Split(","c)
            Assert.Equal("AUTHENTICATE", asProxy(1))
            ' A wrong password gets another 407, which comes back as a WebException.
            Assert.Throws(Of WebException)(Function() getWebRequest("http://downloads.vendor.example/thankyou.html?MID=X", False, "GET", Nothing, "test", "user", "wrong", asProxy(1)))
            Assert.Contains("Thank you", getWebRequest("http://downloads.vendor.example/thankyou.html?MID=X", False, "GET", Nothing, "test", "user", "secret", asProxy(1)))
            procVendor.Kill()
        End Using
    End Sub

    ' Starts the vendor's stand-in on a free port and points http_proxy at it.
    Private Shared Function StartVendor(ByVal ParamArray asCredentials As String()) As Process
        Dim iPort As Integer = FreePort()
        Dim psiVendor As New ProcessStartInfo(Path.Combine(sRepo, "stubs/VendorProxy/bin/VendorProxy.exe"), iPort & " " & String.Join(" ", asCredentials)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim procVendor As Process = Process.Start(psiVendor)
        ' Reading the first line, the Listening message, ensures the process accepts connections
        ' before http_proxy points at it.
        procVendor.StandardOutput.ReadLine()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & iPort)
        Return procVendor
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port, and the listener is stopped so that the caller
        ' can bind that port.
        Dim tcpFree As New TcpListener(IPAddress.Loopback, 0)
        tcpFree.Start()
        FreePort = CType(tcpFree.LocalEndpoint, IPEndPoint).Port
        tcpFree.Stop()
    End Function
End Class
