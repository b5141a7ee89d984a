' Installs, checks and removes an Excel COM add-in and manages its licence and encrypted settings
' files. installApp unpacks embedded resources into the add-in folder, registers the DLL with
' Regasm and confirms the COM registration. It then writes the Excel add-in and Programs and
' Features registry keys, creates the settings file and restores a licence carried over from an
' earlier uninstall. uninstallApp reverses the registry and file steps and leaves a non-trial
' licence in the temp folder for that carry-over. g_dicInstallChecks must already hold OSArch and
' ExcelArch before either method runs, and it records each step's outcome, while g_Settings holds
' values read from the settings file. Licences are checked against an embedded RSA public key; the
' settings file is encrypted with a machine-derived key and then protected with machine-scope
' DPAPI.
Imports System
Imports System.Reflection
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text
Imports System.Security
Imports System.Xml
Imports System.Security.Cryptography.ProtectedData
Imports System.Runtime.InteropServices
Imports xcSetup.modGetSystemInfo
Imports xcSetup.modWebRequest
Imports xcSetup.modCheckNetworkConn
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.AppDomain
Imports System.Security.AccessControl
Imports System.Security.Principal

Module modInstaller

    ''' <summary>
    ''' Machine-wide application data folder; the uninstall registry entry points at the setup
    ''' executable in a subfolder of it.
    ''' </summary>
    Friend g_sCommonAppFldr As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
    Friend Const g_sAppName As String = "xCELLcolor"
    Friend g_Settings As New Dictionary(Of String, String) ' configuration settings
    ''' <summary>
    ''' Outcome of each install step under a short key such as DLL, EUL, LIC, RGA, CDB or SET.
    ''' OSArch and ExcelArch, as 32 or 64, must be present before installApp or uninstallApp reads
    ''' them with CDbl. Dictionary.Add throws on a repeated key, so each install key can be recorded
    ''' only once per process.
    ''' </summary>
    Friend g_dicInstallChecks As New Dictionary(Of String, String)
    ''' <summary>
    ''' Trial counter text written into the TryCnt element of a new settings file; priorAppInstall
    ''' resets it to "00" when it finds no earlier install.
    ''' </summary>
    Dim g_slicTryCnt As String = "00"

    ''' <summary>
    ''' Writes an embedded resource to disk, overwriting any existing file: a string resource is
    ''' encoded as UTF-8 and a byte resource is written as is. Every error is swallowed, so callers
    ''' learn the outcome only by checking File.Exists afterwards, as installApp does.
    ''' </summary>
    Private Sub unPackResource(ByVal strItemName As String, ByVal strFileName As String, ByVal bString As Boolean)
        
        Try
            Dim bContents() As Byte
            If bString = True Then
                bContents = System.Text.Encoding.UTF8.GetBytes(My.Resources.GetItemString(strItemName))
            Else
                bContents = My.Resources.GetItem(strItemName)
            End If

            ' A missing resource gives Nothing here, and no file is written.
            If Not IsNothing(bContents) Then
                Dim objFile As New FileStream(strFileName, FileMode.Create)
                objFile.Write(bContents, 0, bContents.Length)
                objFile.Flush()
                objFile.Close()
                objFile.Dispose()
                bContents = Nothing
            End If
            FileClose()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the install steps in a fixed order, because later steps depend on earlier ones: Regasm
    ''' needs the unpacked DLL, and the version and size lookups read it from disk. Numbered
    ''' failures (200 registration, 300 registry check, 400 settings) reach the outer handler, which
    ''' writes g_dicInstallChecks to INSTALL_LOG.TXT and rethrows with the same message.
    ''' </summary>
    Friend Sub installApp(ByVal g_AppFold As String, ByVal g_SetFold As String)

        Try
            ' Create the required add-in folder and settings folder
            Directory.CreateDirectory(g_AppFold)
            Directory.CreateDirectory(g_SetFold)

            ' extract license files to local app data folder
            unPackResource(g_sAppName, g_AppFold & "\xCELLcolor.dll", False)
            g_dicInstallChecks.Add("DLL", Convert.ToString(File.Exists(g_AppFold & "\xCELLcolor.dll")))
            unPackResource("Eula", g_AppFold & "\eula.txt", True)
            g_dicInstallChecks.Add("EUL", Convert.ToString(File.Exists(g_AppFold & "\eula.txt")))
            ' The EULA is made read-only once written; uninstallApp clears this attribute before
            ' deleting the folder.
            File.SetAttributes(g_AppFold & "\eula.txt", FileAttributes.ReadOnly)

            ' create configuration file in app data folder
            If File.Exists("license.xml") Then
                ' A license.xml found by relative path in the working directory takes precedence
                ' over the embedded trial licence, and a TID.txt beside it is copied only in that
                ' case.
                File.Copy("license.xml", g_SetFold & "\license.xml", True)
                If File.Exists("TID.txt") Then
                    File.Copy("TID.txt", g_SetFold & "\TID.txt", True)
                End If
            Else
                ' Without an external licence, the embedded trial licence string is written
                ' instead.
                unPackResource("license_trial", g_SetFold & "\license.xml", True)
            End If
            g_dicInstallChecks.Add("LIC", Convert.ToString(File.Exists(g_SetFold & "\license.xml")))

            ' Add Assembly.extensibility.dll to code folder if it isn't found
            If Not checkRequiredAssembly("extensibility,", "version=""7.0.9466.0""") Then
                ' checkRequiredAssembly returns True only when a global assembly entry with this
                ' name prefix and version text exists. Otherwise the bundled copy is placed beside
                ' the add-in DLL, and only then is DLLext recorded.
                unPackResource("extensibility", g_AppFold & "\extensibility.dll", False)
                g_dicInstallChecks.Add("DLLext", Convert.ToString(File.Exists(g_AppFold & "\extensibility.dll")))
            End If

            ' add Microsoft.office.interop.Excel dll to app folder
            If Not checkRequiredAssembly("Microsoft.Office.Interop.Excel,", "version=""12.0.0.0000000""") Then
                ' Same lookup and fallback as above, for the Excel interop assembly.
                unPackResource("Microsoft_Office_Interop_Excel", g_AppFold & "\Microsoft.Office.Interop.Excel.dll", False)
                g_dicInstallChecks.Add("DLLofc", Convert.ToString(File.Exists(g_AppFold & "\Microsoft.Office.Interop.Excel.dll")))
            End If

            ' add Microsoft.office.interop.Vbe dll to app folder
            If Not checkRequiredAssembly("Microsoft.Vbe.Interop,", "version=""12.0.0.0000000""") Then
                unPackResource("Microsoft_Vbe_Interop", g_AppFold & "\Microsoft.Vbe.Interop.dll", False)
                g_dicInstallChecks.Add("DLLvbe", Convert.ToString(File.Exists(g_AppFold & "\Microsoft.Vbe.Interop.dll")))
            End If

            ' Register the COM Add-In dll
            Try
                ' GetSystemVersion gives the runtime directory name of the framework this
                ' installer runs on, so Regasm comes from that same framework.
                Dim sFWVer As String = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()
                Dim sRegAsm As String = "\Microsoft.NET\Framework\" & sFWVer & "\Regasm.exe"
                ' check for 64 bit excel versions
                If CDbl(g_dicInstallChecks.Item("ExcelArch")) = 64 Then
                    ' A 64-bit Excel needs the 64-bit Regasm so that the COM registration lands in
                    ' the 64-bit registry view. A missing ExcelArch key throws here and ends as
                    ' ERROR (200).
                    sRegAsm = "\Microsoft.NET\Framework64\" & sFWVer & "\Regasm.exe"
                End If
                Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo(Environment.GetEnvironmentVariable("windir") & sRegAsm) ' Specify exe name.
                psi.UseShellExecute = False
                psi.RedirectStandardOutput = True
                psi.RedirectStandardError = True
                ' /CODEBASE records the DLL's full path in the registry, which the CDB check below
                ' reads back.
                psi.Arguments = "/SILENT /NOLOGO /CODEBASE """ & g_AppFold & "\xCELLcolor.dll" & """"
                psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                psi.CreateNoWindow = True
                Dim pApp As System.Diagnostics.Process = New System.Diagnostics.Process
                pApp.StartInfo = psi
                pApp.Start()
                Dim sResults As New StringBuilder
                ' Standard output and error are combined and kept under RGA for the failure log.
                sResults.Append(pApp.StandardOutput.ReadToEnd())
                sResults.Append(pApp.StandardError.ReadToEnd())
                pApp.WaitForExit()
                g_dicInstallChecks.Add("RGA", sResults.ToString())
            Catch ex As System.Exception
                g_dicInstallChecks.Add("RGA", ex.Message)
                Throw New System.Exception("ERROR (200)")
            End Try

            ' check com add registry setting
            Try
                Dim regKey As Microsoft.Win32.RegistryKey
                Dim sCLSID As String = "xCELLcolor.Connect\CLSID"
                ' The ProgID key's default value is the CLSID that Regasm assigned. If the key is
                ' missing, regKey is Nothing and the GetValue call below throws, giving ERROR
                ' (300).
                regKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sCLSID, False)
                If CDbl(g_dicInstallChecks.Item("OSArch")) = 64 And CDbl(g_dicInstallChecks.Item("ExcelArch")) = 32 Then
                    ' 64 bit os with 32 bit excel
                    sCLSID = "Wow6432Node\CLSID\" & regKey.GetValue("").ToString() & "\InprocServer32"
                Else
                    ' os and excel versions are the same
                    sCLSID = "CLSID\" & regKey.GetValue("").ToString() & "\InprocServer32"
                End If
                regKey.Close()
                ' Reading CodeBase from InprocServer32 confirms that the registration points at a
                ' file path. The 32-bit view on a 64-bit OS lives under Wow6432Node.
                regKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(sCLSID, False)
                g_dicInstallChecks.Add("CDB", regKey.GetValue("CodeBase").ToString())
                regKey.Close()

            Catch ex As System.Exception
                g_dicInstallChecks.Add("CDB", "ERROR")
                Throw New System.Exception("ERROR (300)")
            End Try

            ' Excel add-ins key
            Dim regKeyWrite As Microsoft.Win32.RegistryKey
            ' account for a 64 bit os with a 32 bit excel
            If CDbl(g_dicInstallChecks.Item("OSArch")) = 64 And CDbl(g_dicInstallChecks.Item("ExcelArch")) = 32 Then
                ' 32-bit Excel on a 64-bit OS reads its add-in list from the Wow6432Node branch,
                ' so the key goes there.
                regKeyWrite = Registry.LocalMachine.CreateSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\Excel\Addins\xCELLcolor.Connect", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Else
                regKeyWrite = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Office\Excel\Addins\xCELLcolor.Connect", RegistryKeyPermissionCheck.ReadWriteSubTree)
            End If
            ' Write the name of the add-in
            regKeyWrite.SetValue("FriendlyName", g_sAppName, Microsoft.Win32.RegistryValueKind.String)
            regKeyWrite.SetValue("Description", "Microsoft Office Excel 2007/2010/2013/2016 Add-In that adds functions for summing and counting cells based on background or font color.", Microsoft.Win32.RegistryValueKind.String)
            ' load on startup
            regKeyWrite.SetValue("LoadBehavior", 3, Microsoft.Win32.RegistryValueKind.DWord)
            regKeyWrite.Close()

            ' add to programs and features--uninstall
            Dim regUninstall As Microsoft.Win32.RegistryKey
            regUninstall = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\xCELLcolor", RegistryKeyPermissionCheck.ReadWriteSubTree)
            regUninstall.SetValue("DisplayName", g_sAppName, RegistryValueKind.String)
            ' DisplayVersion comes from the unpacked DLL's file version, so it tracks whichever
            ' DLL was embedded.
            regUninstall.SetValue("DisplayVersion", FileVersionInfo.GetVersionInfo(g_AppFold & "\xCELLcolor.dll").FileVersion.ToString(), RegistryValueKind.String)
            ' UninstallString and DisplayIcon point to this executable's name inside the PRIBEVIO
            ' folder under common application data, so the executable must be there for Programs
            ' and Features to launch it.
            regUninstall.SetValue("UninstallString", g_sCommonAppFldr & "\PRIBEVIO\" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ".exe", RegistryValueKind.String)
            regUninstall.SetValue("Publisher", "Contoso Software, LLC", RegistryValueKind.String)
            regUninstall.SetValue("URLInfoAbout", "http://www.vendor.example", RegistryValueKind.String)
            ' DisplayIcon uses this executable's file name in the same folder as UninstallString.
            regUninstall.SetValue("DisplayIcon", g_sCommonAppFldr & "\PRIBEVIO\" & Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location), RegistryValueKind.String)
            Dim myfi As New FileInfo(g_AppFold & "\xCELLcolor.dll")
            ' EstimatedSize is in kilobytes, since the factor is about 1/1024: a 512000-byte DLL
            ' gives 499.9997, stored as the DWord 500.
            regUninstall.SetValue("EstimatedSize", myfi.Length * 0.000976562, RegistryValueKind.DWord)
            regUninstall.Close()

            ' create settings file
            Try
                ' The settings file is written before its folder gets Users modify rights. A
                ' failure in either step is recorded under SET and rethrown as ERROR (400) with
                ' its cause.
                createSettingsFile(g_SetFold & "\user.dat")
                Set_Folder_Permissions(g_SetFold)
            Catch ex As System.Exception
                g_dicInstallChecks.Add("SET", ex.Message)
                Throw New System.ApplicationException("ERROR (400) " & ex.Message)
            End Try

            'store values from previous install in the settings file
            Dim slicPriorInstall As String = System.Environment.GetEnvironmentVariable("temp") & "\xCELLcolor.xml"
            ' A licence left in temp by uninstallApp replaces the one written above, and the temp
            ' copy is then removed. Any failure here, including a missing TransID in g_Settings,
            ' is ignored.
            If File.Exists(slicPriorInstall) Then
                Try
                    File.Copy(slicPriorInstall, g_SetFold & "\license.xml", True)
                    File.SetAttributes(g_SetFold & "\license.xml", FileAttributes.ReadOnly)
                    File.Delete(slicPriorInstall)
                    ' TransID comes from g_Settings as loaded earlier by priorAppInstall; only a
                    ' non-empty value is saved to TID.txt.
                    If g_Settings("TransID").Length > 0 Then
                        File.WriteAllText(g_SetFold & "\TID.txt", g_Settings("TransID"))
                    End If
                Catch ex As Exception
                    ' do nothing
                End Try
            End If
        Catch ex As Exception
            Dim sbAllresults As New System.Text.StringBuilder
            For Each Res As KeyValuePair(Of String, String) In g_dicInstallChecks
                sbAllresults.AppendLine(Res.Key & "=" & Res.Value)
            Next
            ' The log holds the key=value lines encoded as UTF-16 and then Base64, so it does not
            ' open as plain text.
            System.IO.File.WriteAllText(g_AppFold & "\INSTALL_LOG.TXT", System.Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(sbAllresults.ToString)))
            Throw New System.ApplicationException(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Removes the add-in: it unregisters the COM DLL, deletes the Excel add-in and uninstall
    ''' registry keys, keeps a non-trial licence in temp for a later installApp, and then deletes
    ''' files. Each stage swallows its own errors so that later stages still run, and the outer
    ''' handler silences the rest. The settings folder is never deleted. iLvl 2 removes the whole
    ''' add-in folder, and any other value removes only the files directly inside it.
    ''' </summary>
    Friend Sub uninstallApp(ByVal iLvl As Integer, ByVal g_appFold As String, ByVal g_setFold As String)
        Try

            Dim sSlicFile As String

            Try
                ' unregister the com dll
                If File.Exists(g_appFold & "\xCELLcolor.dll") Then

                    Dim sFWVer As String = System.Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion()
                    Dim sRegAsm As String = "\Microsoft.NET\Framework\" & sFWVer & "\Regasm.exe"
                    ' check for 64 bit excel versions
                    If CDbl(g_dicInstallChecks.Item("ExcelArch")) = 64 Then
                        sRegAsm = "\Microsoft.NET\Framework64\" & sFWVer & "\Regasm.exe"
                    End If

                    ' unregister the com plugin
                    Dim psi As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo(Environment.GetEnvironmentVariable("windir") & sRegAsm) ' Specify exe name.
                    psi.UseShellExecute = False
                    psi.Arguments = "/SILENT /NOLOGO /unregister """ & g_appFold & "\xCELLcolor.dll" & """"
                    psi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                    psi.CreateNoWindow = True
                    Dim pApp As System.Diagnostics.Process = New System.Diagnostics.Process
                    pApp.StartInfo = psi
                    pApp.Start()
                    ' Output is not redirected here, so the code only waits for completion and
                    ' does not check the result.
                    pApp.WaitForExit()
                End If
            Catch ex As Exception
            End Try

            Try
                ' delete ALL registry entries
                If CDbl(g_dicInstallChecks.Item("OSArch")) = 64 And CDbl(g_dicInstallChecks.Item("ExcelArch")) = 32 Then
                    ' The add-in key is deleted from the same branch installApp chose. If it is
                    ' already absent, DeleteSubKeyTree throws and the uninstall entry below is
                    ' left in place.
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Wow6432Node\Microsoft\Office\Excel\Addins\xCELLcolor.Connect")
                Else
                    Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Office\Excel\Addins\xCELLcolor.Connect")
                End If
                Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\xCELLcolor")
            Catch ex As Exception
            End Try

            ' copy a licence that is not a trial to temp for transfer to the next install
            sSlicFile = g_setFold & "\license.xml"
            ' Without LicType in g_Settings the licence stays where it is, and the files are still
            ' removed below.
            If File.Exists(sSlicFile) AndAlso g_Settings.ContainsKey("LicType") AndAlso Not g_Settings("LicType").Equals("Trial") Then
                ' The read-only attribute set at install is cleared first, and the copy lands at
                ' the temp path installApp looks for.
                File.SetAttributes(sSlicFile, FileAttributes.Normal)
                File.Copy(sSlicFile, System.Environment.GetEnvironmentVariable("temp") & "\xCELLcolor.xml", True)
            End If

            ' remove program files
            Select Case iLvl
                Case 2 ' remove all app files
                    ' Directory.Delete fails on read-only files, so the EULA's attribute is
                    ' cleared first.
                    If File.Exists(g_appFold & "\eula.txt") Then File.SetAttributes(g_appFold & "\eula.txt", FileAttributes.Normal)
                    Directory.Delete(g_appFold, True)
                Case Else ' remove only DLL
                    ' Every file directly in the add-in folder is deleted, each made writable
                    ' first; subfolders and the folder itself remain.
                    For Each sFile As String In Directory.GetFiles(g_appFold)
                        File.SetAttributes(sFile, FileAttributes.Normal)
                        File.Delete(sFile)
                    Next
            End Select
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Scans every process's loaded modules for a name containing both "excel" and ".exe", ignoring
    ''' case, so EXCEL.EXE matches. On Error Resume Next lets a process whose modules cannot be
    ''' listed be passed over without ending the scan.
    ''' </summary>
    Friend Function isExcelRunning() As Boolean
        On Error Resume Next
        isExcelRunning = False
        Dim procList() As Process
        Dim singleProcess As Process
        procList = Process.GetProcesses(".")
        For Each singleProcess In procList
            Dim moduleProcess As ProcessModule
            Dim moduleEnumerator As System.Collections.IEnumerator
            moduleEnumerator = singleProcess.Modules.GetEnumerator
            While moduleEnumerator IsNot Nothing AndAlso moduleEnumerator.MoveNext
                moduleProcess = CType(moduleEnumerator.Current, ProcessModule)
                If Not moduleProcess Is Nothing Then
                    If moduleProcess.ModuleName.ToLower.Contains("excel") And moduleProcess.ModuleName.ToLower.Contains(".exe") Then
                        isExcelRunning = True
                        ' Exit For leaves the outer process loop, so the scan stops at the first
                        ' match.
                        Exit For
                    End If
                End If
            End While
            If TypeOf moduleEnumerator Is IDisposable Then
                CType(moduleEnumerator, IDisposable).Dispose()
            End If
        Next
        Return isExcelRunning
    End Function
    ''' <summary>
    ''' Reports whether an earlier install left a verifiable licence or a readable settings file in
    ''' the settings folder. A trial licence adds its TrialRestriction to g_Settings as LicRestrict,
    ''' and a readable user.dat replaces g_Settings with its contents. iCnts gains 2 for the licence
    ''' and 3 for the settings, so it ends at 0, 2, 3 or 5; only nonzero matters. When neither file
    ''' loads, the trial counter is reset to "00" before a new settings file is made.
    ''' </summary>
    Friend Function priorAppInstall(ByRef g_setFold As String) As Boolean
        Dim slicFile As String = ""
        Dim userFile As String = ""
        Dim iCnts As Integer = 0
        If File.Exists(g_setFold & "\license.xml") Then
            slicFile = g_setFold & "\license.xml" ' set to path of license file
            Try
                ' ChkLicenseFile throws on a bad signature or a parse error, which skips the
                ' count, so an unverifiable licence counts as absent.
                Dim dicConfigSettings As Dictionary(Of String, String) = ChkLicenseFile(slicFile)
                If dicConfigSettings("LicenseType").Equals("Trial") Then
                    g_Settings.Add("LicRestrict", dicConfigSettings("TrialRestriction"))
                End If
                iCnts += 2
            Catch ex As Exception
            End Try
        End If

        If File.Exists(g_setFold & "\user.dat") Then
            userFile = g_setFold & "\user.dat" ' set to path of settings file
            Try
                g_Settings = ReadSettingsFromFile(userFile)
                iCnts += 3
            Catch ex As Exception
            End Try
        End If

        If iCnts > 0 Then
            Return True
        Else
            g_slicTryCnt = "00"
            Return False
        End If
    End Function
    ''' <summary>
    ''' Reverses createSettingsFile in three steps: DPAPI machine unprotect, symmetric decryption
    ''' keyed by the machine ID, then XML parsing. A file from another machine, or one changed on
    ''' disk, fails one of these steps. Every failure, including a missing file, surfaces as the
    ''' same [101] ApplicationException.
    ''' </summary>
    Friend Function ReadSettingsFromFile(ByVal sSetFile As String) As Dictionary(Of String, String)
        Dim dicSettings As New Dictionary(Of String, String)
        Try
            If File.Exists(sSetFile) Then

                Dim secstrPassword As New SecureString()
                Dim generatedKey As String = generateMachineID() 'retrieve the machine id to use as encryption key
                For Each cMachKey As Char In generatedKey
                    secstrPassword.AppendChar(cMachKey)
                Next

                ' These shared settings on clsSymmetricEncr must match the ones set in
                ' createSettingsFile, or decryption fails.
                clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
                clsSymmetricEncr.gSalt = "VKCqk8uGEmqGkUz7ovhlByBZJqbJEvnO7wSFn2gUJ9Qa"
                Dim msDecrypted As System.IO.MemoryStream = clsSymmetricEncr.DecryptString2(System.Security.Cryptography.ProtectedData.Unprotect(File.ReadAllBytes(sSetFile), Nothing, DataProtectionScope.LocalMachine), Nothing, secstrPassword, Nothing, 0)

                Dim xmlSetDoc As New XmlDocument()
                xmlSetDoc.PreserveWhitespace = True
                ' Remove(0, 1) drops the first decoded character, the byte-order mark that an
                ' XmlWriter with default settings writes before UTF-8 output.
                xmlSetDoc.LoadXml(System.Text.Encoding.UTF8.GetString(msDecrypted.ToArray()).Remove(0, 1).Trim)

                ' Each line of the settings element becomes one entry, and trimming strips
                ' indentation and leftover line-break characters. For <TryCnt>00</TryCnt>, the
                ' first > is at index 7, so the key is Substring(1, 6) = TryCnt and the value is
                ' Substring(8, 10 - 7 - 1) = 00. A repeated tag name makes Add throw, which ends
                ' as [101].
                For Each setting As String In xmlSetDoc.GetElementsByTagName("settings").Item(0).InnerXml.Trim.Split(Environment.NewLine)
                    dicSettings.Add(setting.Trim.Substring(setting.Trim.IndexOf("<") + 1, setting.Trim.IndexOf(">") - 1), setting.Trim.Substring(setting.Trim.IndexOf(">") + 1, (setting.Trim.IndexOf("</") - setting.Trim.IndexOf(">")) - 1))
                Next

                msDecrypted.Flush()
                msDecrypted.Dispose()
            Else
                Throw New ApplicationException("Unable to read your xCELLcolor settings file. [101]")
            End If
            Return dicSettings
        Catch ex As Exception
            Throw New ApplicationException("Unable to read your xCELLcolor settings file. [101]")
        End Try

    End Function

    ''' <summary>
    ''' Writes a fresh trial settings file whose root/settings element holds TryCnt, LicType,
    ''' TransID and FileCreateDate. The XML is encrypted with the machine ID as password and then
    ''' DPAPI-protected for the machine, the exact reverse of ReadSettingsFromFile. Any failure
    ''' becomes a SETTING FILE FAILURE ApplicationException.
    ''' </summary>
    Friend Sub createSettingsFile(ByVal sSetFile As String)
        Try

            ' The empty file is created first so that a creation time exists to store in
            ' FileCreateDate; the final content overwrites it later.
            Using fs As System.IO.FileStream = File.Create(sSetFile)
            End Using

            clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
            clsSymmetricEncr.gSalt = "VKCqk8uGEmqGkUz7ovhlByBZJqbJEvnO7wSFn2gUJ9Qa"

            Dim msSettingsXML As New System.IO.MemoryStream
            Dim settings As New Xml.XmlWriterSettings
            settings.Indent = True ' set true/false to control readability of xml file
            Using xwLICwriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(msSettingsXML, settings)
                xwLICwriter.WriteStartDocument(True)
                xwLICwriter.WriteStartElement("root")
                xwLICwriter.WriteStartElement("settings")

                xwLICwriter.WriteStartElement("TryCnt")
                xwLICwriter.WriteString(g_slicTryCnt)
                xwLICwriter.WriteEndElement()

                xwLICwriter.WriteStartElement("LicType")
                xwLICwriter.WriteString("Trial")
                xwLICwriter.WriteEndElement()

                xwLICwriter.WriteStartElement("TransID")
                xwLICwriter.WriteString("")
                xwLICwriter.WriteEndElement()

                xwLICwriter.WriteStartElement("FileCreateDate")
                ' The creation time is stored as text in the current culture's date format.
                xwLICwriter.WriteString(File.GetCreationTime(sSetFile).ToString)
                xwLICwriter.WriteEndElement()

                xwLICwriter.WriteEndElement()
                xwLICwriter.WriteEndElement()
                xwLICwriter.WriteEndDocument()

                xwLICwriter.Close()
            End Using

            Dim secstrPassword As New SecureString()

            ' The machine ID is the password, so the file can only be decrypted on a machine that
            ' produces the same ID.
            Dim generatedKey As String = generateMachineID() 'retrieve the machine id to use as encryption key

            For Each cMachKey As Char In generatedKey
                secstrPassword.AppendChar(cMachKey)
            Next

            ' Adapt size of output memory stream if too small.
            msSettingsXML.Capacity = (CInt(msSettingsXML.Capacity / 16) + 1) * 16

            ' The plain XML is encrypted. Memory protection holds only in this logon session, so it
            ' covers the buffer left in memory and is not saved to disk.
            Dim aes_SetData As Byte() = clsSymmetricEncr.EncryptString2(msSettingsXML, Nothing, secstrPassword, 0)
            ' ProtectedMemory.Protect needs a length that is a multiple of 16, and GetBuffer
            ' returns the whole buffer of Capacity bytes, so the capacity was rounded up first.
            ' For example, 300 becomes (19 + 1) * 16 = 320. The result always exceeds the old
            ' capacity, so no written data is lost.
            ProtectedMemory.Protect(msSettingsXML.GetBuffer(), MemoryProtectionScope.SameLogon)

            msSettingsXML.Flush()
            msSettingsXML.Dispose()

            ' Machine-scope DPAPI wraps the encrypted bytes, which ties the file to this computer.
            File.WriteAllBytes(sSetFile, System.Security.Cryptography.ProtectedData.Protect(aes_SetData, Nothing, DataProtectionScope.LocalMachine))

        Catch ex As Exception
            Throw New ApplicationException("SETTING FILE FAILURE " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Verifies the licence file's XML signature against the RSA public key embedded as a resource.
    ''' Only when the signature checks out does it return each line of the license element as a
    ''' name/value pair, parsed the same way as the settings file. Every failure, including a
    ''' missing file or an unreadable key, is rethrown as a CryptographicException carrying the
    ''' original message.
    ''' </summary>
    Friend Function ChkLicenseFile(ByVal slicFile As String) As Dictionary(Of String, String)

        Try
            Dim key As New Security.Cryptography.RSACryptoServiceProvider
            Dim pubKey As String = My.Resources.Resources.xCELLcolor2_pub
            Try
                key.FromXmlString(pubKey)
            Catch ex As Exception
                Throw New CryptographicException("Unable to verify license file. [103]")
            End Try

            Dim SignedDoc As XmlDocument = New XmlDocument()
            ' Whitespace is preserved because the signature covers the document as signed, and
            ' reformatting it would break verification.
            SignedDoc.PreserveWhitespace = True
            SignedDoc.Load(slicFile)

            If VerifyXmlSig(SignedDoc, key) = True Then

                Dim dicConfigSettings As New Dictionary(Of String, String)
                ' read all of the settings
                For Each setting As String In SignedDoc.GetElementsByTagName("license").Item(0).InnerXml.Trim.Split(Environment.NewLine)
                    dicConfigSettings.Add(setting.Trim.Substring(setting.Trim.IndexOf("<") + 1, setting.Trim.IndexOf(">") - 1), setting.Trim.Substring(setting.Trim.IndexOf(">") + 1, (setting.Trim.IndexOf("</") - setting.Trim.IndexOf(">")) - 1))
                Next
                Return dicConfigSettings
            Else
                Throw New CryptographicException("Unable to verify license file. [104]")
            End If

        Catch ex As Exception
            Throw New CryptographicException(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Requires exactly one Signature element anywhere in the document; zero, or two or more, throw
    ''' rather than return False. CheckSignature with the given key verifies against that key, not
    ''' against any key embedded in the signature, so only a licence signed with the matching
    ''' private key passes.
    ''' </summary>
    Private Function VerifyXmlSig(ByVal Doc As System.Xml.XmlDocument, ByVal Algorithm As System.Security.Cryptography.RSA) As Boolean
        If Doc Is Nothing Then
            Throw New ArgumentException("Doc")
        End If
        If Algorithm Is Nothing Then
            Throw New ArgumentException("Key")
        End If

        ' Create a new SignedXml object and pass it the Xml document.
        Dim sigXml As SignedXml = New SignedXml(Doc)

        ' Retrieve the value of the "Signature" Xml element.
        Dim sigNodes As XmlNodeList = Doc.GetElementsByTagName("Signature")

        ' Throw an exception of no signature was found.
        If sigNodes.Count <= 0 Then
            Throw New CryptographicException("Verification failed: No Signature was found in the document.")
        End If

        ' Throw an exception if more than one signature was found.
        If sigNodes.Count >= 2 Then
            Throw New CryptographicException("Verification failed: More than one signature was found for the document.")
        End If

        ' Load the first <signature> node.  
        sigXml.LoadXml(CType(sigNodes(0), System.Xml.XmlElement))

        Return sigXml.CheckSignature(Algorithm)
    End Function
    ''' <summary>
    ''' Looks in the Windows Installer global assembly list for a value name that starts with the
    ''' assembly name and also contains the quoted version text. The trailing comma in the name
    ''' keeps a longer name with the same prefix from matching. A missing registry key leaves rKeys
    ''' as Nothing, the next call throws, and the result is False, as for no match.
    ''' </summary>
    Private Function checkRequiredAssembly(ByVal strAssemblyToCheck As String, ByVal strMajorVersion As String) As Boolean
        Dim rKeys As Microsoft.Win32.RegistryKey
        Dim strEntries() As String
        checkRequiredAssembly = False

        Try
            rKeys = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey("Installer\Assemblies\Global", False)
            strEntries = rKeys.GetValueNames()
            For Each RegistryName As String In strEntries
                If RegistryName.ToLower.StartsWith(strAssemblyToCheck.ToLower) Then
                    If RegistryName.ToLower.Contains(strMajorVersion.ToLower) Then
                        checkRequiredAssembly = True
                        Exit For
                    End If
                End If
            Next
        Catch ex As Exception
            checkRequiredAssembly = False
        End Try

        Return checkRequiredAssembly
    End Function
    ''' <summary>
    ''' Encrypts text with machine-scope DPAPI and returns it as Base64; unprotectData reverses this
    ''' on the same machine.
    ''' </summary>
    Private Function protectData(ByVal strClearString As String) As String
        Return System.Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(strClearString), Nothing, DataProtectionScope.LocalMachine))
    End Function
    Private Function unprotectData(ByVal strEncryptedString As String)
        ' Any error, such as bad Base64 or data from another machine, is passed over rather than
        ' thrown, so no exception reaches the caller.
        On Error Resume Next
        Dim bytes() As Byte = System.Convert.FromBase64String(strEncryptedString)
        bytes = System.Security.Cryptography.ProtectedData.Unprotect(bytes, Nothing, DataProtectionScope.LocalMachine)
        Return System.Text.Encoding.UTF8.GetString(bytes)
    End Function

    ''' <summary>
    ''' Adds an allow rule giving the built-in Users group Modify rights, inherited by files in the
    ''' folder, so users other than the installing one can rewrite the settings and licence files.
    ''' The rule is added to the existing access list. Any failure becomes a SETPERM FAILURE
    ''' exception.
    ''' </summary>
    Friend Sub Set_Folder_Permissions(ByVal strFolder As String)

        Try
            Dim objDirectorySecurity As DirectorySecurity = Directory.GetAccessControl(strFolder, AccessControlSections.Access)
            ' The null SID only fills the domain argument, which a built-in SID does not use.
            Dim objNoneSid As New SecurityIdentifier("S-1-0-0")

            Dim objUsersSid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, objNoneSid)
            Dim objFileSystemAccessRule = New FileSystemAccessRule(objUsersSid, FileSystemRights.Modify, InheritanceFlags.ObjectInherit, PropagationFlags.None, AccessControlType.Allow)
            objDirectorySecurity.AddAccessRule(objFileSystemAccessRule)
            Directory.SetAccessControl(strFolder, objDirectorySecurity)

        Catch ex As Exception
            Throw New ApplicationException("SETPERM FAILURE " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one GET request carrying the machine ID, through a proxy when one is found, and
    ''' returns True when the request completes without throwing; the response is not examined. No
    ''' network connection, cancelled proxy credentials or any other error returns False.
    ''' </summary>
    Friend Function webRegister(ByVal sTransID As String) As Boolean
        Try
            If Not xcSetup.modCheckNetworkConn.CheckConnection() Then
                Throw New System.Exception("Network connection not found.")
            End If
            ' The proxy value is either Nothing or a comma-separated server and flag. With no
            ' proxy, sProxy keeps its two Nothing entries, so sProxy(1) is still valid below.
            Dim strProxySrvr As String = xcSetup.modCheckNetworkConn.checkProxyServer
            Dim sProxy() As String = New String(1) {}
            Dim strUser As String = Nothing
            Dim strPwd As String = Nothing
            If strProxySrvr IsNot Nothing Then
                sProxy = strProxySrvr.Split(",")
                If sProxy(1) = "AUTHENTICATE" Then
                    MsgBox("xCELLcolor needs to connect to the Internet to complete installation.", MsgBoxStyle.OkOnly, g_sAppName)
                    Dim ProxyAuth As New frmProxyAuth
                    ProxyAuth.PassedText = sProxy(0)
                    ProxyAuth.ShowDialog()
                    ' The dialog hands back "user,password" through PassedText, or CANCEL in the
                    ' first field.
                    Dim userData() As String = ProxyAuth.PassedText.Split(",")
                    If userData(0).Equals("CANCEL") Then
                        Throw New System.Exception("Proxy Credentials Cancelled.")
                    Else
                        strUser = userData(0)
                        strPwd = userData(1)
                    End If

                End If
            End If
            ' The machine ID has its dashes removed and three upper-cased letters of the app name
            ' appended; Substring(5, 3) gives COL.
            xcSetup.modWebRequest.getWebRequest("http://downloads.vendor.example/thankyou.html?MID=" & xcSetup.modGetSystemInfo.generateMachineID.Replace("-", "") & g_sAppName.Substring(5, 3).ToUpper, False, "GET", Nothing, "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0)", strUser, strPwd, sProxy(1))

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
End Module
