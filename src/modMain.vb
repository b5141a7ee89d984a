Imports System.IO
Imports Microsoft.Win32

Module modMain

    ''' <summary>
    ''' The start: refuses while Excel runs, reads a prior install, then removes, reinstalls or
    ''' installs the add-in and registers the install on the web.
    ''' </summary>
    Sub Main()
        ' Any exception from the steps below, including a failed install or a failed copy, ends
        ' the run in a single critical message box that shows the exception's text.
        Try
            Dim sAppFold As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & g_sAppName
            ' The settings folder is a fixed subfolder of g_sCommonAppFldr, and the setup copy
            ' made after the install goes into that subfolder's parent.
            Dim sSetFold As String = g_sCommonAppFldr & "\PRIBEVIO\" & g_sAppName
            Dim iOSArch As Integer = If(Environment.Is64BitOperatingSystem, 64, 32)
            ' Dictionary.Add throws on a key that is already there, so g_dicInstallChecks must not
            ' hold OSArch or ExcelArch when Main starts.
            g_dicInstallChecks.Add("OSArch", iOSArch)
            ' A 32-bit Excel on a 64-bit OS keeps its keys under Wow6432Node.
            If iOSArch = 64 AndAlso Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Microsoft\Office\Excel") IsNot Nothing Then
                ' On a 64-bit OS that has the Wow6432Node Excel key, ExcelArch is 32; otherwise it
                ' equals OSArch, so a 32-bit OS always gives 32.
                g_dicInstallChecks.Add("ExcelArch", 32)
            Else
                g_dicInstallChecks.Add("ExcelArch", iOSArch)
            End If

            If isExcelRunning() Then
                MsgBox("Please close Excel, then run the " & g_sAppName & " setup again.", MsgBoxStyle.Exclamation, g_sAppName)
                Return
            End If
            ' This runs before any removal, so that settings already on the machine can fill
            ' g_Settings, which supplies the TransID further down; the Boolean result is not used.
            priorAppInstall(sSetFold)

            If File.Exists(sAppFold & "\xCELLcolor.dll") Then
                Select Case MsgBox(g_sAppName & " is already installed." & vbCrLf & vbCrLf & "Yes: remove it." & vbCrLf & "No: install it again.", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, g_sAppName)
                    Case MsgBoxResult.Yes
                        ' Mode 2 removes everything and ends the run, while mode 1 clears the old
                        ' install and falls through to a fresh install below.
                        uninstallApp(2, sAppFold, sSetFold)
                        MsgBox(g_sAppName & " has been removed.", MsgBoxStyle.Information, g_sAppName)
                        Return
                    Case MsgBoxResult.No
                        uninstallApp(1, sAppFold, sSetFold)
                    Case Else
                        Return
                End Select
            End If

            installApp(sAppFold, sSetFold)
            ' The Uninstall entry starts the copy of this setup under PRIBEVIO.
            Dim sSetupCopy As String = g_sCommonAppFldr & "\PRIBEVIO\" & Path.GetFileName(Application.ExecutablePath)
            ' Both paths are compared with their slashes made the same and with case ignored, so a
            ' setup already running from that folder is not copied onto itself.
            If Not sSetupCopy.Replace("/", "\").Equals(Application.ExecutablePath.Replace("/", "\"), StringComparison.OrdinalIgnoreCase) Then
                File.Copy(Application.ExecutablePath, sSetupCopy, True)
            End If
            Dim sTransID As String = ""
            ' When the key is missing, TryGetValue leaves sTransID as Nothing, and the If below
            ' turns that into an empty string.
            g_Settings.TryGetValue("TransID", sTransID)
            Dim sDone As String = g_sAppName & " has been installed. Start Excel to use it."
            ' A failed web registration only adds a line to the final message; the install itself
            ' stands.
            If Not webRegister(If(sTransID, "")) Then
                sDone &= vbCrLf & "The installation could not be registered on the web."
            End If
            MsgBox(sDone, MsgBoxStyle.Information, g_sAppName)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, g_sAppName)
        End Try
    End Sub
End Module
