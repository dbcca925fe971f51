' Removes a remote management agent and its traces from a Windows machine, running as a single
' elevated pass through Main. Main first makes sure it runs elevated. It then settles its settings
' from built-in defaults, data appended to a companion executable, and an optional Update.ini.
' Next it stops the services, runs component and product uninstallers, kills leftover processes,
' removes service registrations and deletes the install folder. The rest is registry, installer,
' temp-folder, Windows Update and firewall cleanup, done by the helper routines. Almost every step
' catches its own errors, so one failure rarely stops the later steps; RemoteAgentIdentifiers and
' SystemAdminManaged are the state those steps share.
Imports System.IO
Imports System.Reflection
Imports Microsoft.VisualBasic.Constants
Imports Microsoft.VisualBasic.Devices
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Text


Module modMain
    ''' <summary>
    ''' Set to True only by GetAutoUpdateKey when a Windows Update policy supplies AUOptions, and
    ''' never reset. Main reads it afterwards to choose between cleaning the policy values and
    ''' writing the non-policy setting, so GetAutoUpdateKey must run before it is read.
    ''' </summary>
    Private Property SystemAdminManaged As Boolean

    ''' <summary>
    ''' Names that mark an entry as the agent's. The uninstall-key scans in Main test them as
    ''' substrings of DisplayName or OldDisplayName, while RemoveInstallerInfo needs an exact,
    ''' case-sensitive match of the whole ProductName or DisplayName.
    ''' </summary>
    Public RemoteAgentIdentifiers As New List(Of String)({"LabTech Agent Service", "LabTech® Agent Service", "LabTech Software Remote Agent", "LabTech® Software Remote Agent", "VelriRen Automate Remote Agent"})

    Public Function ISVista() As Boolean
        ' An NT platform with major version 6 or above means the OS has UAC, so Main must check
        ' elevation before touching services and HKLM.
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Asks the process token for its elevation type and reports True only for the full (elevated)
    ''' type; a default or limited type, or a failed query, gives False.
    ''' </summary>
    Public Function IsElevated() As Boolean
        Dim hToken As IntPtr
        Dim te As New TOKEN_ELEVATION
        te.TokenIsElevated = 0
        Dim cbTe As Integer
        Dim dwReturnLength As Integer
        cbTe = System.Runtime.InteropServices.Marshal.SizeOf(te)
        Dim pTe As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(cbTe)
        LibWrap.OpenProcessToken(Diagnostics.Process.GetCurrentProcess().Handle, TOKEN_QUERY, hToken)
        ' The answer is written to unmanaged memory at pTe. It is copied into te only when the
        ' byte count returned equals the structure size, so a failed or short call leaves
        ' TokenIsElevated at 0, which is not the full type, and the method returns False.
        LibWrap.GetTokenInformation(hToken, TOKEN_INFORMATION_CLASS.TokenElevationType, pTe.ToInt32, cbTe, dwReturnLength)
        If cbTe = dwReturnLength Then te = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(pTe, GetType(TOKEN_ELEVATION)), TOKEN_ELEVATION)
        LibWrap.CloseHandle(hToken)
        If te.TokenIsElevated = TOKEN_ELEVATION_TYPE.TokenElevationTypeFull Then Return True
        Return False
    End Function

    Sub Main(ByVal args() As String)
        ' A first argument of "2" marks the elevated relaunch below, so the relaunched instance
        ' never tries to relaunch again even if the elevation check still fails.
        If args.Length = 0 OrElse args(0) <> "2" Then
            If ISVista() AndAlso Not IsElevated() Then
                Dim p As New Process
                Dim psi As New ProcessStartInfo
                psi.UseShellExecute = False
                psi.LoadUserProfile = False
                ' The runas verb asks the shell for elevation; it only takes effect because
                ' UseShellExecute is set back to True a few lines down, and that later assignment
                ' wins.
                psi.Verb = "runas"
                psi.WorkingDirectory = Path.GetDirectoryName(Process.GetCurrentProcess.MainModule.FileName)
                psi.FileName = Path.GetFileNameWithoutExtension(Process.GetCurrentProcess.MainModule.FileName)
                psi.Arguments = "2"
                psi.UseShellExecute = True
                psi.WindowStyle = ProcessWindowStyle.Hidden
                p.StartInfo = psi
                p.Start()
                ' The unelevated instance ends here without waiting; all of the cleanup is done by
                ' the relaunched copy.
                Exit Sub
            End If
        End If

        ' Defaults for the install layout. The two Try blocks below may override them, appended
        ' data first and Update.ini last, so a key set in both places ends with the Update.ini
        ' value.
        Dim BasePath As String = "%windir%\LTSvc"
        Dim ServiceName As String = "LTService"
        Dim MainRegkey As String = "LabTech"
        Dim DefaultTempPath As String = "%windir%\Temp"
        Dim TrayPort As Integer = 42000
        Dim VNCServiceName As String = "LabVNC"
        ' Product codes whose Windows Installer registration is removed near the end; Update.ini
        ' can replace the whole list with a single code.
        Dim LTAddremoveGuids As New List(Of String) From {"3F460D4C-D217-46B4-80B6-B5ED50BD7CF5", "58A3001D-B675-4D67-A5A1-0FA9F08CF7CA"}

        Try
            Dim properties = CheckAndParseAppendedInformation()
            If properties IsNot Nothing Then
                If properties.ContainsKey("BasePath") Then BasePath = properties("BasePath")
                If properties.ContainsKey("ServiceName") Then ServiceName = properties("ServiceName")
                If properties.ContainsKey("MainRegkey") Then MainRegkey = properties("MainRegkey")
                If properties.ContainsKey("DefaultTempPath") Then DefaultTempPath = properties("DefaultTempPath")
                ' A non-numeric TrayPort throws here and the catch below logs it; because the
                ' assignments run in order, VNCServiceName is then not taken from the appended
                ' data.
                If properties.ContainsKey("TrayPort") Then TrayPort = Int32.Parse(properties("TrayPort"))
                If properties.ContainsKey("VNCServiceName") Then VNCServiceName = properties("VNCServiceName")
            End If
        Catch ex As Exception
            LogEvent($"Error while setting appended information: {ex.Message}")
        End Try

        Try
            If File.Exists(AppDomain.CurrentDomain.BaseDirectory & "Update.ini") Then
                LogEvent("Found update.ini file.")
                Dim f As New IniFile(Environment.ExpandEnvironmentVariables(AppDomain.CurrentDomain.BaseDirectory & "Update.ini"))
                ' Each read passes the current value as its default, so keys missing from the
                ' CUSTOM section keep whatever the defaults or appended data set.
                BasePath = f.GetString("CUSTOM", "BasePath", BasePath)
                ServiceName = f.GetString("CUSTOM", "ServiceName", ServiceName)
                MainRegkey = f.GetString("CUSTOM", "MainRegkey", MainRegkey)
                DefaultTempPath = f.GetString("CUSTOM", "DefaultTempPath", DefaultTempPath)
                TrayPort = f.GetInteger("CUSTOM", "TrayPort", TrayPort)
                VNCServiceName = f.GetString("CUSTOM", "VNCServiceName", VNCServiceName)

                Dim uninstallKey As String = f.GetString("Uninstall", "AddremoveGuid", String.Empty)
                ' An AddremoveGuid value replaces both built-in codes rather than adding to them.
                ' It later goes through ConvertGuidToRegistryString, so it must be written without
                ' braces, and lower-case letters would not match the upper-cased registry value
                ' names.
                If Not String.IsNullOrEmpty(uninstallKey) Then LTAddremoveGuids = New List(Of String) From {uninstallKey}
            End If
        Catch ex As Exception
            LogEvent($"Error while reading update.ini file: {ex.Message}")
        End Try

        ' The default name maps to a fixed monitor name; any other name gets "mon" appended, e.g.
        ' ServiceName Foo gives Foomon.
        Dim ServiceMonName As String = If(ServiceName = "LTService", "LTSvcMon", $"{ServiceName}mon")

        Try
            ' Each service is handled in its own Try because ServiceController throws when the
            ' service does not exist; a missing service is simply skipped.
            Using ServiceController1 As New ServiceController(ServiceName)
                If ServiceController1.Status = ServiceControllerStatus.Running Then
                    'Stop Script
                    ServiceController1.ExecuteCommand(141)

                    'Stop Take Control
                    ServiceController1.ExecuteCommand(142)


                    ServiceController1.Stop()
                    ' Waits at most 30 seconds. A timeout throws and is swallowed, so cleanup goes
                    ' on even if the service is still stopping.
                    ServiceController1.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
                End If
                ServiceController1.Close()
            End Using
        Catch
        End Try

        Try
            Using ServiceController1 As New ServiceController(ServiceMonName)
                If ServiceController1.Status = ServiceControllerStatus.Running Then
                    ServiceController1.Stop()
                    ServiceController1.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
                End If
                ServiceController1.Close()
            End Using
        Catch
        End Try


        Try
            Using ServiceController1 As New ServiceController(VNCServiceName)
                If ServiceController1.Status = ServiceControllerStatus.Running Then
                    ServiceController1.Stop()
                    ServiceController1.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
                End If
                ServiceController1.Close()
            End Using
        Catch
        End Try

        System.Threading.Thread.Sleep(1000)

        ' The VNC helper removes its own service registration by name, and it is run only while
        ' its executable is still in BasePath.
        If File.Exists(Environment.ExpandEnvironmentVariables($"{BasePath}\LabVNC.exe")) Then
            Try
                RunProcess(Environment.ExpandEnvironmentVariables($"{BasePath}\LabVNC.exe"), Environment.ExpandEnvironmentVariables("-Remove " & VNCServiceName))
            Catch
            End Try
        End If

        ' The server is stopped before its service is removed. Both calls use silent mode, and
        ' RunProcess waits for each one to exit before the next starts.
        If File.Exists(Environment.ExpandEnvironmentVariables($"{BasePath}\tvnserver.exe")) Then
            Try
                RunProcess(Environment.ExpandEnvironmentVariables($"{BasePath}\tvnserver.exe"), " -stop -silent")
            Catch
            End Try
            Try
                RunProcess(Environment.ExpandEnvironmentVariables($"{BasePath}\tvnserver.exe"), " -remove -silent")
            Catch
            End Try
        End If

        ' From here on BasePath holds the expanded path, which the directory comparisons, the
        ' installutil arguments and the netsh arguments rely on.
        BasePath = Environment.ExpandEnvironmentVariables(BasePath)

        Try
            For Each p As Process In Process.GetProcesses()
                Try
                    ' Reading MainModule throws for processes this one cannot inspect, such as
                    ' protected system processes, so each process has its own Try. Only
                    ' executables sitting directly in BasePath match; the comparison ignores case,
                    ' and files in subfolders do not match.
                    If Path.GetDirectoryName(p.MainModule.FileName).ToLower = BasePath.ToLower Then p.Kill()
                Catch
                End Try
            Next
        Catch ex As Exception
            LogEvent("GetProccess " & ex.Message)
        End Try
        ' Five-second pause after the kills and before the service registrations are removed.
        System.Threading.Thread.Sleep(5000)

        RemoveLabTechService(BasePath, "LTSVC.exe", ServiceName, ServiceType.LTService)
        ' The monitor is removed twice, once under a fixed name and once under the name derived
        ' from ServiceName; for the default ServiceName these are LTServiceMon and LTSvcMon. A
        ' name that is not registered only makes installutil fail quietly inside RunProcess.
        RemoveLabTechService(BasePath, "LTSVCMon.exe", "LTServiceMon", ServiceType.LTServiceMon)
        RemoveLabTechService(BasePath, "LTSVCMon.exe", ServiceMonName, ServiceType.LTServiceMon)

        System.Threading.Thread.Sleep(5000)


        Try
            If File.Exists(Environment.ExpandEnvironmentVariables($"{BasePath}\wodVpn.dll")) Then
                ' Unregisters the COM server silently (/u /s) before the folder holding the DLL is
                ' deleted.
                RunProcess(Environment.ExpandEnvironmentVariables("%windir%\System32\Regsvr32.exe"), Environment.ExpandEnvironmentVariables(" /u /s " & Environment.ExpandEnvironmentVariables($"{BasePath}\wodVpn.dll")))
            End If
        Catch
        End Try

        Try
            ' Both the native and the 32-bit view of the Uninstall list are scanned. A missing key
            ' throws into the outer catch, which ends the scan for both views.
            For Each s In New String() {"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\", "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\"}
                Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey(s, False)
                    For Each subKey In regKey.GetSubKeyNames()
                        Using subkeyD As RegistryKey = regKey.OpenSubKey(subKey)
                            Dim OldDisplayName As String = subkeyD.GetValue("OldDisplayName", "").ToString()
                            Dim DisplayName As String = subkeyD.GetValue("DisplayName", "").ToString()

                            For Each RemoteAgentIdentifier In RemoteAgentIdentifiers
                                ' This is a substring match, so any entry whose name contains an
                                ' identifier counts; an entry that matches several identifiers has
                                ' its uninstaller run once per match.
                                If OldDisplayName.Contains(RemoteAgentIdentifier) OrElse DisplayName.Contains(RemoteAgentIdentifier) Then
                                    Try
                                        ' RunProcess blocks until each uninstaller exits, so
                                        ' product uninstalls run one after another before the
                                        ' folder is deleted.
                                        RunProcess(subkeyD.GetValue("UninstallString", "").ToString(), "/quiet")
                                    Catch
                                    End Try
                                End If
                            Next
                            subkeyD.Close()
                        End Using
                    Next
                End Using
            Next
        Catch
        End Try

        Try
            ' First delete attempt. Files still held open make it throw, which leads to the retry
            ' branch below.
            If Directory.Exists(Environment.ExpandEnvironmentVariables(BasePath)) Then Directory.Delete(Environment.ExpandEnvironmentVariables(BasePath), True)
        Catch
        End Try
        ' Up to two retries follow, each after a five-second wait and another kill of processes
        ' running from BasePath. The first retry also deletes the subfolders one by one, so one
        ' locked folder does not stop the others from going.
        If Directory.Exists(BasePath) Then
            System.Threading.Thread.Sleep(5000)
            Try
                For Each p As Process In Process.GetProcesses()
                    Try
                        If Path.GetDirectoryName(p.MainModule.FileName).ToLower = BasePath.ToLower Then p.Kill()
                    Catch
                    End Try
                Next
            Catch ex As Exception
                LogEvent("Kill Proccess " & ex.Message)
            End Try
            Try
                For Each dir As String In Directory.GetDirectories(Environment.ExpandEnvironmentVariables(BasePath))
                    Try
                        Directory.Delete(dir, True)
                    Catch
                    End Try
                Next
                Try
                    If Directory.Exists(Environment.ExpandEnvironmentVariables(BasePath)) Then Directory.Delete(Environment.ExpandEnvironmentVariables(BasePath), True)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
            If Directory.Exists(BasePath) Then
                System.Threading.Thread.Sleep(5000)
                Try
                    For Each p As Process In Process.GetProcesses()
                        Try
                            If Path.GetDirectoryName(p.MainModule.FileName).ToLower = BasePath.ToLower Then p.Kill()
                        Catch
                        End Try
                    Next
                Catch ex As Exception
                    LogEvent("Kill Proccess " & ex.Message)
                End Try
                Try
                    If Directory.Exists(Environment.ExpandEnvironmentVariables(BasePath)) Then Directory.Delete(Environment.ExpandEnvironmentVariables(BasePath), True)
                Catch ex As Exception
                End Try
            End If
        End If

        ' These flags record whether console or server components share the machine. They decide
        ' below whether the shared registry key is pruned or deleted whole.
        Dim LTClientExists = False
        Dim LTAgentExists = False

        Dim LTClientExecutable_x64 As String = "%ProgramFiles%\LabTech Client\LTClient.exe"
        Dim LTClientExecutable_x86 As String = "%ProgramFiles(x86)%\LabTech Client\LTClient.exe"

        Try
            If File.Exists(Environment.ExpandEnvironmentVariables(LTClientExecutable_x64)) Or File.Exists(Environment.ExpandEnvironmentVariables(LTClientExecutable_x86)) Then
                LTClientExists = True
            End If
        Catch
        End Try

        ' The server checks run only when the console was not found, because either one alone is
        ' enough to select the pruning branch.
        If Not LTClientExists Then

            Dim LTAgentExecutable As String = "%ProgramFiles%\LabTech\LTAgent.exe"
            Dim LTAgentServiceName As String = "LabMySQL"

            Dim LTAgentFiles = {"%SystemDrive%\inetpub\wwwroot\LabTech\bin\LabTech.dll", "%SystemDrive%\inetpub\wwwroot\WCC2\bin\LabTech Web.dll"}

            Try
                If File.Exists(Environment.ExpandEnvironmentVariables(LTAgentExecutable)) Then LTAgentExists = True
            Catch
            End Try

            Try
                For Each LTAgentFile In LTAgentFiles
                    If File.Exists(Environment.ExpandEnvironmentVariables(LTAgentFile)) Then LTAgentExists = True
                Next
            Catch
            End Try

            Try
                For Each service As ServiceController In ServiceController.GetServices()
                    ' Substring match on the service name or display name, so any service
                    ' containing that text counts.
                    If service.ServiceName.Contains(LTAgentServiceName) OrElse service.DisplayName.Contains(LTAgentServiceName) Then
                        LTAgentExists = True
                        Exit For
                    End If
                Next
            Catch
            End Try
        End If

        Try
            If LTClientExists OrElse LTAgentExists Then
                Try
                    ' Pruning branch: only the agent's own subkeys are removed, and the rest of
                    ' the key is left for the other components.
                    Using regkey As RegistryKey = Registry.LocalMachine.OpenSubKey($"SOFTWARE\{MainRegkey}\", True)
                        If regkey IsNot Nothing Then
                            ' Substring(2) drops the first two characters, e.g. LTService gives
                            ' Service. A ServiceName shorter than two characters throws, and the
                            ' catch below logs it and skips this hive.
                            Dim keysToRemove = {ServiceName.Substring(2), "LabVNC", "Tray", "Probe", "ProbeService", "Plugins"}
                            RemoveSubKeyTrees(regkey, keysToRemove)
                        End If
                    End Using
                Catch ex As Exception
                    LogEvent($"Failed to delete registry keys at HKLM\SOFTWARE\{MainRegkey} - Error: {ex.Message}")
                End Try

                Try
                    ' SIDs with this prefix belong to local or domain user accounts. The _Classes
                    ' hives of the same users are skipped because they hold class registrations,
                    ' not a SOFTWARE tree.
                    Dim userPrefix As String = "S-1-5-21-"
                    Dim classesSuffix As String = "_Classes"
                    Using regkey As RegistryKey = Registry.Users
                        If regkey IsNot Nothing Then
                            For Each subKeyName In regkey.GetSubKeyNames()
                                If subKeyName.StartsWith(userPrefix) AndAlso
                                   Not subKeyName.EndsWith(classesSuffix) Then
                                    Using userRegkey As RegistryKey = regkey.OpenSubKey($"{subKeyName}\SOFTWARE\{MainRegkey}\", True)
                                        If userRegkey IsNot Nothing Then
                                            Dim keysToRemove = {ServiceName.Substring(2), "LabVNC", "Tray", "Probe", "ProbeService", "Plugins"}
                                            RemoveSubKeyTrees(userRegkey, keysToRemove)
                                        End If
                                    End Using
                                End If
                            Next
                        End If
                    End Using
                Catch ex As Exception
                    LogEvent($"Failed to delete registry keys at HKEY_USERS\...\SOFTWARE\{MainRegkey} - Error: {ex.Message}")
                End Try
            Else
                Try
                    ' DeleteSubKeyTree throws when the key is absent; that is only logged, and the
                    ' next hive is still tried.
                    Registry.LocalMachine.DeleteSubKeyTree($"SOFTWARE\{MainRegkey}")
                Catch ex As Exception
                    LogEvent($"Failed to delete registry key at HKLM\SOFTWARE\{MainRegkey} - Error: {ex.Message}")
                End Try
                Try
                    Registry.LocalMachine.DeleteSubKeyTree($"SOFTWARE\Wow6432Node\{MainRegkey}")
                Catch ex As Exception
                    LogEvent($"Failed to delete registry key at HKLM\SOFTWARE\Wow6432Node\{MainRegkey} - Error: {ex.Message}")
                End Try
                Try
                    Dim userPrefix As String = "S-1-5-21-"
                    Dim classesSuffix As String = "_Classes"
                    Using regkey As RegistryKey = Registry.Users
                        If regkey IsNot Nothing Then
                            For Each SubkeyName In regkey.GetSubKeyNames()
                                If SubkeyName.StartsWith(userPrefix) AndAlso
                                   Not SubkeyName.EndsWith(classesSuffix) Then
                                    Using userRegkey As RegistryKey = regkey.OpenSubKey(SubkeyName, True)
                                        Try
                                            userRegkey.DeleteSubKeyTree($"SOFTWARE\{MainRegkey}")
                                        Catch ex As Exception
                                            LogEvent($"Failed to delete registry key at HKEY_USERS\{SubkeyName}\SOFTWARE\{MainRegkey} - Error: {ex.Message}")
                                        End Try
                                    End Using
                                End If
                            Next
                        End If
                    End Using
                Catch ex As Exception
                    LogEvent($"Failed to delete registry keys at HKEY_USERS\...\SOFTWARE\{MainRegkey} - Error: {ex.Message}")
                End Try
            End If


            Try
                ' Product codes are converted into the packed form used by the Installer registry
                ' keys before RemoveInstallerInfo compares them with key and value names.
                RemoveInstallerInfo(ConvertGuidListToRegistryStringList(LTAddremoveGuids))
            Catch ex As Exception
                LogEvent($"Failed to remove registry entries for the Installer: {ex.Message}")
            End Try

            ' Only the default ServiceName gets the Uninstall and Dependencies cleanup, the
            ' ProgramData folder removal and the startup shortcut removal.
            If (ServiceName = "LTService") Then
                Dim lstKeysToDelete As New List(Of String)
                Dim regKeys As KeyValuePair(Of RegistryKey, String)() = {
                    New KeyValuePair(Of RegistryKey, String)(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"),
                    New KeyValuePair(Of RegistryKey, String)(Registry.LocalMachine, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\"),
                    New KeyValuePair(Of RegistryKey, String)(Registry.ClassesRoot, "Installer\Dependencies\")
                }

                For Each regKeysItem In regKeys
                    Try
                        ' Each of the three roots has its own Try, so a failure under one still
                        ' lets the others be scanned.
                        Using regkey As RegistryKey = regKeysItem.Key.OpenSubKey(regKeysItem.Value, True)
                            If regkey IsNot Nothing Then
                                Dim keysToRemove = {
                                                    "{206A1CA5-EB86-400E-8B60-B27869F18501}", ' LTSvc MSI Guid
                                                    "{3F460D4C-D217-46B4-80B6-B5ED50BD7CF5}", ' LabTechClient MSI GUID
                                                    "{04dec523-746f-4527-b75f-141e3cb0d0aa}", ' LTAgent Setup.exe Guid
                                                    "{a7e919b0-ab60-4ba7-a4e5-e1c87e23a5bf}"  ' RAV Setup.exe Guid
                                                   }
                                RemoveSubKeyTrees(regkey, keysToRemove)

                                ' GetSubKeyNames runs after RemoveSubKeyTrees, so the fixed codes
                                ' just deleted are not listed again. Matching entries are only
                                ' collected here and deleted after the loop.
                                For Each subKey In regkey.GetSubKeyNames()
                                    Using subkeyD As RegistryKey = regkey.OpenSubKey(subKey)
                                        Dim OldDisplayName As String = subkeyD.GetValue("OldDisplayName", "").ToString()
                                        Dim DisplayName As String = subkeyD.GetValue("DisplayName", "").ToString()
                                        Dim DeleteKey As Boolean = False

                                        For Each RemoteAgentIdentifier In RemoteAgentIdentifiers
                                            If OldDisplayName.Contains(RemoteAgentIdentifier) OrElse DisplayName.Contains(RemoteAgentIdentifier) Then
                                                DeleteKey = True
                                                Exit For
                                            End If
                                        Next
                                        ' Only the subkey name is stored, not its root, so
                                        ' DeleteKeysFromUnInstallAndDependencies later tries every
                                        ' collected name under all three roots.
                                        If DeleteKey Then lstKeysToDelete.Add(subKey)
                                    End Using
                                Next
                            End If
                        End Using
                    Catch ex As Exception
                        LogEvent($"Error Deleting Registry Key: {ex.Message}")
                    End Try
                Next

                If lstKeysToDelete.Count > 0 Then
                    DeleteKeysFromUnInstallAndDependencies(lstKeysToDelete)
                    ' The collected Uninstall subkey names are also used as folder-name prefixes
                    ' when searching the shared Package Cache.
                    DeleteInstallersFromPackageCache(lstKeysToDelete)
                End If

                Try
                    If Directory.Exists(Environment.ExpandEnvironmentVariables("%ALLUSERSPROFILE%\Labtech\")) Then Directory.Delete(Environment.ExpandEnvironmentVariables("%ALLUSERSPROFILE%\Labtech\"), True)
                Catch ex As Exception
                    LogEvent("Del Dir " & ex.Message)
                End Try

                Try
                    If File.Exists(Environment.ExpandEnvironmentVariables("%ALLUSERSPROFILE%\Start Menu\Programs\Startup\Network Monitoring Tray.lnk")) Then File.Delete(Environment.ExpandEnvironmentVariables("%ALLUSERSPROFILE%\Start Menu\Programs\Startup\Network Monitoring Tray.lnk"))
                Catch ex As Exception
                    LogEvent("Del Dir " & ex.Message)
                End Try
            End If

            Try
                ' DefaultTempPath may still hold environment variables at this point, so each path
                ' is expanded just before use.
                If Directory.Exists(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\LTCache")) Then Directory.Delete(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\LTCache"), True)
            Catch ex As Exception
                LogEvent("Del Dir " & ex.Message)
            End Try
            Try
                If Directory.Exists(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\LTUpdate")) Then Directory.Delete(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\LTUpdate"), True)
            Catch ex As Exception
                LogEvent("Del Dir " & ex.Message)
            End Try
            Try
                If Directory.Exists(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\_LTUpdate")) Then Directory.Delete(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\_LTUpdate"), True)
            Catch ex As Exception
                LogEvent("Del Dir " & ex.Message)
            End Try
            Try
                If Directory.Exists(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\LTApp")) Then Directory.Delete(Environment.ExpandEnvironmentVariables(DefaultTempPath & "\LTApp"), True)
            Catch ex As Exception
                LogEvent("Del Dir " & ex.Message)
            End Try


            Try
                ' This call must come before SystemAdminManaged is read, because it is the only
                ' code that sets the flag.
                Dim rkAUSettings As RegistryKey = GetAutoUpdateKey()
                If rkAUSettings IsNot Nothing Then
                    Dim rkWindowsUpdate As RegistryKey = rkAUSettings
                    ' Without a policy, the setting goes to the Auto Update subkey of the
                    ' non-policy key. With a policy, the server-redirect values are removed from
                    ' the policy key and its AU subkey is set back to automatic updates from
                    ' Windows Update. CreateSubKey opens the subkey if it already exists.
                    If Not SystemAdminManaged Then
                        rkAUSettings = rkAUSettings.CreateSubKey("Auto Update")
                    Else
                        Dim valuesToRemove = {
                                            "ElevateNonAdmins",
                                            "TargetGroup",
                                            "TargetGroupEnabled",
                                            "WUServer",
                                            "WUStatusServer",
                                            "DisableWindowsUpdateAccess"
                                           }
                        For Each valueName In valuesToRemove
                            ' DeleteValue with False does not throw when the value is absent.
                            rkAUSettings.DeleteValue(valueName, False)
                        Next

                        rkAUSettings = rkAUSettings.CreateSubKey("AU")
                        rkAUSettings.SetValue("NoAutoUpdate", 0)
                        rkAUSettings.SetValue("UseWUServer", 0)
                        rkAUSettings.SetValue("NoAutoRebootWithLoggedOnUsers", 1)
                    End If

                    rkAUSettings.SetValue("AUOptions", 2) 'Notify before Download 
                    ' rkWindowsUpdate keeps a reference to the parent key, so the parent is still
                    ' closed after rkAUSettings has been replaced by its subkey.
                    rkAUSettings.Close()
                    rkWindowsUpdate.Close()

                    Try
                        ' The notification and Security Center icon settings are changed only when
                        ' an update key was found, and each has its own Try.
                        rkAUSettings = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Security Center")
                        rkAUSettings.SetValue("UpdatesDisableNotify", 0) 'Notify of Updates Policy off
                        rkAUSettings.Close()
                    Catch ex As Exception
                        LogEvent($"Failed to set the value for Security Center: {ex.Message}")
                    End Try

                    Try
                        rkAUSettings = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Policies\Explorer")
                        rkAUSettings.DeleteValue("HideSCAHealth", False)
                        rkAUSettings.Close()
                    Catch ex As Exception
                        LogEvent($"Failed to delete the value for hiding the Security Center Icon: {ex.Message}")
                    End Try
                End If
            Catch ex As Exception
                LogEvent($"Failure altering Windows Update settings: {ex.Message}")
            End Try

            Try
                ' RunProcess swallows start failures and waits for each command to finish, so the
                ' commands run in sequence, and a rule that does not exist only makes netsh report
                ' an error.
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""Allow NetFasTalk""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""Allow Local VNC""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""Allow Local Redir""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""Allow Tunnel StunRelay""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""Allow Tunnel""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""AgentService""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""AgentMonitor""")
                RunProcess("CMD.exe", "/c netsh advfirewall firewall Delete rule name=""AgentTray""")
                ' Five consecutive UDP ports starting at TrayPort are closed; with the default
                ' 42000 these are 42000 to 42004.
                RunProcess("CMD.exe", "/c netsh firewall delete portopening udp " & TrayPort & " ")
                ' In VB + binds tighter than &, so TrayPort + 1 is added before concatenation,
                ' giving 42001 rather than 420001.
                RunProcess("CMD.exe", "/c netsh firewall delete portopening udp " & TrayPort + 1 & " ")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening udp " & TrayPort + 2 & " ")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening udp " & TrayPort + 3 & " ")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening udp " & TrayPort + 4 & " ")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening udp 162")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening tcp 4999")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening tcp 4998")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening tcp 4997")
                RunProcess("CMD.exe", "/c netsh firewall delete portopening tcp 4996")

                ' These use the older netsh firewall context and the BasePath already expanded
                ' above.
                RunProcess("netsh.exe", $"firewall delete allowedprogram {BasePath }\LTSVC.exe ")
                RunProcess("netsh.exe", $"firewall delete allowedprogram {BasePath }\LTSVCmon.exe")
                RunProcess("netsh.exe", $"firewall delete allowedprogram {BasePath }\LTTray.exe")
            Catch ex As Exception
                LogEvent($"Failed resetting Windows Firewall and removing exceptions: {ex.Message}")
            End Try

            ' An empty name opens HKLM itself for writing, so each entry below is a path relative
            ' to the hive root; RemoveSubKeyTrees skips any that are absent.
            Using localMchnRegKey = Registry.LocalMachine.OpenSubKey("", True)
                Dim keysToRemove = {
                                    $"SYSTEM\CurrentControlSet\Control\SafeBoot\Network\{ServiceName}",
                                    "SYSTEM\CurrentControlSet\Control\SafeBoot\Network\LabVNC",
                                    "SYSTEM\CurrentControlSet\Control\SafeBoot\Network\tvnserver",
                                    "SOFTWARE\Sysinternals",
                                    "SOFTWARE\Wow6432Node\Sysinternals",
                                    "SOFTWARE\UltraVNC",
                                    "SOFTWARE\ORL"
                                   }
                RemoveSubKeyTrees(localMchnRegKey, keysToRemove)
            End Using

            ' The tray's autostart entry is a value of the Run key.
            Using runRegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                If runRegKey IsNot Nothing Then runRegKey.DeleteValue("LabTech Tray Icon", False)
            End Using

            ' Removed only when the Tracing key exists; each named subkey is checked and deleted
            ' by RemoveSubKeyTrees.
            Using tracingRegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Tracing\", True)
                If tracingRegKey IsNot Nothing Then
                    Dim keysToRemove = {
                                        "LabtechRemoteAgentAutoInstall_RASAPI32",
                                        "LabtechRemoteAgentAutoInstall_RASMANCS",
                                        "LTSVC_RASAPI32",
                                        "LTSVC_RASMANCS",
                                        "LTSvcMon_RASAPI32",
                                        "LTSvcMon_RASMANCS"
                                       }
                    RemoveSubKeyTrees(tracingRegKey, keysToRemove)
                End If
            End Using
        Catch ex As Exception
            ' Reached only by failures outside the inner Try blocks, such as opening HKLM for
            ' writing; every step after the failing one is then skipped.
            LogEvent("RegKey " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses which key Main edits. When the AU policy key has an AUOptions value, updates are
    ''' policy-managed, so the flag is set and the writable policy WindowsUpdate key is returned.
    ''' Otherwise the writable non-policy WindowsUpdate key is returned. The result is Nothing when
    ''' the chosen key is missing, which makes Main skip the update settings; the caller closes the
    ''' returned key.
    ''' </summary>
    Private Function GetAutoUpdateKey() As RegistryKey
        Using auPolicyKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU", False)
            If auPolicyKey IsNot Nothing AndAlso auPolicyKey.GetValue("AUOptions") IsNot Nothing Then
                SystemAdminManaged = True
                Return Registry.LocalMachine.OpenSubKey("SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate", True)
            Else
                Return Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate", True)
            End If
        End Using
    End Function

    ''' <summary>
    ''' Deletes each named subkey tree under baseKey, opening each one read-only first so absent
    ''' keys are skipped without error. Names may be nested paths relative to baseKey. Each failure
    ''' is logged on its own and does not stop the rest, and the log line shows the full key name.
    ''' </summary>
    Private Sub RemoveSubKeyTrees(baseKey As RegistryKey, ParamArray subKeysToRemove As String())
        For Each subKey In subKeysToRemove
            Try
                Using existingKey = baseKey.OpenSubKey(subKey)
                    If existingKey IsNot Nothing Then baseKey.DeleteSubKeyTree(subKey)
                End Using
            Catch ex As Exception
                LogEvent($"Failed to delete SubKeyTree '{baseKey}\{subKey}': {ex.Message}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Keeps the input order; one malformed entry throws out of the whole conversion, which Main
    ''' catches and logs.
    ''' </summary>
    Public Function ConvertGuidListToRegistryStringList(ByVal guids As List(Of String)) As List(Of String)
        Dim registryGuidStrings As New List(Of String)
        For Each g In guids
            registryGuidStrings.Add(ConvertGuidToRegistryString(g))
        Next
        Return registryGuidStrings
    End Function

    ''' <summary>
    ''' Converts a dashed GUID without braces into the packed form used by the Installer keys. The
    ''' first three groups are each reversed whole, and the last eight bytes are reversed within
    ''' each pair of hex digits; letter case is kept as given.
    ''' </summary>
    Public Function ConvertGuidToRegistryString(ByVal guid As String) As String

        ' Create the string, ex: "5b675b9177dbb0745a29930812fe0728"
        Dim builder As New StringBuilder
        ' After this the text must be exactly 32 hex digits: braces would shift every Substring
        ' offset, and shorter input throws ArgumentOutOfRangeException.
        guid = guid.Replace("-", String.Empty)
        ' Now, let's reverse the digits
        ' I'm doing this the slow way in order to keep this easier to understand
        builder.Append(StrReverse(guid.Substring(0, 8)))
        ' For 12345678-9ABC-DEF0-1234-56789ABCDEF0, 12345678 becomes 87654321, 9ABC becomes CBA9
        ' and DEF0 becomes 0FED. The pairs 12 34 56 78 9A BC DE F0 become 21 43 65 87 A9 CB ED 0F,
        ' giving 87654321CBA90FED21436587A9CBED0F.
        builder.Append(StrReverse(guid.Substring(8, 4)))
        builder.Append(StrReverse(guid.Substring(12, 4)))
        builder.Append(StrReverse(guid.Substring(16, 2)))
        builder.Append(StrReverse(guid.Substring(18, 2)))
        builder.Append(StrReverse(guid.Substring(20, 2)))
        builder.Append(StrReverse(guid.Substring(22, 2)))
        builder.Append(StrReverse(guid.Substring(24, 2)))
        builder.Append(StrReverse(guid.Substring(26, 2)))
        builder.Append(StrReverse(guid.Substring(28, 2)))
        builder.Append(StrReverse(guid.Substring(30, 2)))

        ' Return the result, ex: "8701be3382140829bc3a1906c5f31200"
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Removes Windows Installer registration in three passes. The first handles machine-wide
    ''' products whose ProductName exactly matches an identifier, together with their upgrade-code
    ''' links and cached MSI. The second handles per-SID product and component records, and the
    ''' third handles upgrade-code values naming a packed code in registryProductGuid. The list
    ''' entries must be upper-case, because value names are upper-cased before the lookup.
    ''' </summary>
    Public Sub RemoveInstallerInfo(ByVal registryProductGuid As List(Of String))
        ' If Installer\Products is missing, regkey is Nothing and the exception leaves the method
        ' uncaught, skipping the later passes; Main catches and logs it.
        Using regkey As RegistryKey = Registry.ClassesRoot.OpenSubKey("Installer\Products", True)
            ' GetSubKeyNames returns a snapshot array, so deleting keys inside the loop does not
            ' disturb the iteration.
            For Each subKey In regkey.GetSubKeyNames()
                Dim isRemoteAgent As Boolean = False
                Dim msiName As String = Nothing
                Try
                    Using subkeyD As RegistryKey = regkey.OpenSubKey(subKey)
                        Dim productName As String = subkeyD.GetValue("ProductName", String.Empty).ToString()
                        isRemoteAgent = RemoteAgentIdentifiers.Contains(productName)
                        If isRemoteAgent Then
                            Dim packageCode As String = subkeyD.GetValue("PackageCode", String.Empty).ToString()
                            Using sourceList As RegistryKey = subkeyD.OpenSubKey("SourceList")
                                Dim lastSource As String = sourceList.GetValue("LastUsedSource", String.Empty).ToString()
                                ' LastUsedSource holds semicolon-separated fields, and the folder
                                ' is taken from after the last one; e.g. n;1;C:\Temp\ with
                                ' PackageName agent.msi gives C:\Temp\agent.msi. A missing
                                ' SourceList throws into the catch below, leaving msiName Nothing
                                ' while isRemoteAgent stays True, and File.Exists then returns
                                ' False.
                                msiName = IO.Path.Combine(lastSource.Substring(lastSource.LastIndexOf(";"c) + 1), sourceList.GetValue("PackageName", String.Empty).ToString())
                            End Using
                        End If
                    End Using
                Catch
                End Try

                If isRemoteAgent Then
                    Try
                        Using regkey2 As RegistryKey = Registry.ClassesRoot.OpenSubKey("Installer\UpgradeCodes", True)
                            For Each upCode In regkey2.GetSubKeyNames()
                                Dim listsProduct As Boolean = False
                                Using regkey3 As RegistryKey = regkey2.OpenSubKey(upCode)
                                    Dim vn As New List(Of String)(regkey3.GetValueNames())
                                    ' An upgrade-code subkey is removed when it lists this
                                    ' product's packed code as one of its value names.
                                    listsProduct = vn.Contains(subKey)
                                End Using
                                If listsProduct Then
                                    Try
                                        regkey2.DeleteSubKeyTree(upCode)
                                    Catch
                                    End Try
                                End If
                            Next
                        End Using
                        ' The product key is deleted only after the upgrade-code scan succeeds; an
                        ' exception there skips both this deletion and the file deletion.
                        regkey.DeleteSubKeyTree(subKey)
                        If File.Exists(msiName) Then
                            Try
                                File.Delete(msiName)
                            Catch
                            End Try
                        End If
                    Catch
                    End Try
                End If
            Next
        End Using

        ' HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\{PRODCODE}\InstallProperties
        Using regKey2 As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData", True)
            ' Each subkey is a user SID. A SID without Products or Components makes OpenSubKey
            ' return Nothing, and the exception that follows is swallowed, so the next part is
            ' still processed.
            For Each subKey2 In regKey2.GetSubKeyNames()

                ' HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\*\InstallProperties
                Try
                    Using regkeySubKey2Products As RegistryKey = regKey2.OpenSubKey($"{subKey2}\Products", True)
                        For Each productGuid In regkeySubKey2Products.GetSubKeyNames()
                            Dim isLTSVC As Boolean = False
                            Try
                                Using installPropertiesKey As RegistryKey = regkeySubKey2Products.OpenSubKey($"{productGuid}\InstallProperties")
                                    Dim displayName As String = installPropertiesKey.GetValue("DisplayName", String.Empty).ToString()
                                    ' Exact match of the whole DisplayName, unlike the substring
                                    ' tests in Main.
                                    isLTSVC = RemoteAgentIdentifiers.Contains(displayName)
                                End Using
                            Catch : End Try
                            If isLTSVC Then
                                Try
                                    regkeySubKey2Products.DeleteSubKeyTree(productGuid)
                                Catch : End Try
                            End If
                        Next
                    End Using
                Catch : End Try

                Try
                    Using regkeySubKey2Components As RegistryKey = regKey2.OpenSubKey($"{subKey2}\Components", True)
                        For Each componentsSubkey In regkeySubKey2Components.GetSubKeyNames()
                            Using subkeyD As RegistryKey = regkeySubKey2Components.OpenSubKey(componentsSubkey)
                                ' Writes one progress line per component key to the console, which
                                ' stays hidden when the program runs without a window.
                                Console.WriteLine("Checking key: " & componentsSubkey)
                                For Each valueName In subkeyD.GetValueNames()
                                    ' Value names under a component key are packed product codes,
                                    ' and a component used by any listed product is deleted whole.
                                    ' If several of its values match, the later delete attempts
                                    ' fail quietly.
                                    If registryProductGuid.Contains(valueName.ToUpperInvariant()) Then
                                        Try
                                            regkeySubKey2Components.DeleteSubKeyTree(componentsSubkey)
                                        Catch : End Try
                                    End If
                                Next
                            End Using
                        Next
                    End Using
                Catch : End Try
            Next
        End Using

        ' HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UpgradeCodes
        Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UpgradeCodes", True)
            ' Matching values are removed first; any key then left with no values, including one
            ' that had none to begin with, is deleted.
            For Each subKey3 In regKey.GetSubKeyNames()
                Dim removeKey3 = False
                Using regKey3 As RegistryKey = regKey.OpenSubKey(subKey3, True)
                    For Each valueName In regKey3.GetValueNames()
                        If registryProductGuid.Contains(valueName.ToUpperInvariant()) Then
                            Try
                                regKey3.DeleteValue(valueName)
                            Catch : End Try
                        End If
                    Next
                    ' ValueCount is read before the key is closed, so it already reflects the
                    ' deletions above.
                    If regKey3.ValueCount = 0 Then removeKey3 = True
                End Using
                If removeKey3 Then
                    Try
                        regKey.DeleteSubKeyTree(subKey3)
                    Catch : End Try
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Starts the program hidden through the shell and blocks until it exits, with no timeout.
    ''' Start failures, including a Nothing result from Process.Start, are swallowed, and True is
    ''' returned in every case, so callers cannot tell whether the command ran.
    ''' </summary>
    Friend Function RunProcess(ByVal ProcessName As String, ByVal ProcessArgs As String) As Boolean
        Try
            Dim startedProcess As Process = Process.Start(New ProcessStartInfo(ProcessName, ProcessArgs) With {.CreateNoWindow = True, .UseShellExecute = True, .WindowStyle = ProcessWindowStyle.Hidden})
            startedProcess.WaitForExit()
        Catch : End Try
        Return True
    End Function

    ''' <summary>
    ''' Appends one line per call to LTErrors.txt in the Windows temp folder: assembly name,
    ''' major.minor version, local time and the message ending in :::. Any failure to write is
    ''' ignored, so logging never interrupts the cleanup.
    ''' </summary>
    Sub LogEvent(ByVal message As String)
        Try
            ' True opens the file for appending and creates it if it is absent.
            Dim sw As New StreamWriter(Environment.ExpandEnvironmentVariables("%Windir%\TEMP\LTErrors.txt"), True)
            sw.WriteLine([Assembly].GetExecutingAssembly().GetName().Name & "  v" & [Assembly].GetExecutingAssembly().GetName().Version.Major & "." & [Assembly].GetExecutingAssembly().GetName().Version.Minor & vbTab & " - " & Now & vbTab & " - " & message & ":::")
            sw.Close()
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Cuts the name at the first dot, e.g. LTTray.exe becomes LTTray, because GetProcessesByName
    ''' takes names without an extension. Each match is first asked to close its main window and is
    ''' killed if that request cannot be sent; a second pass kills whatever remains. Any exception
    ''' ends the method, is logged, and gives False.
    ''' </summary>
    Friend Function KillProcess(ByVal ProcessName As String) As Boolean
        Try
            If ProcessName.IndexOf(".") <> -1 Then
                ProcessName = ProcessName.Substring(0, ProcessName.IndexOf("."))
            End If
            Dim Proc As Process
            For Each Proc In Process.GetProcessesByName(ProcessName.ToLower)
                If Proc.CloseMainWindow = False Then
                    Proc.Kill()
                End If
            Next
            For Each Proc In Process.GetProcessesByName(ProcessName)
                Proc.Kill()
            Next
            Return True
        Catch ex As Exception
            LogEvent("KillProcess " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Tries each name in guidList under the native and 32-bit Uninstall keys and under
    ''' Installer\Dependencies in the classes root. A name missing under a given root makes
    ''' DeleteSubKeyTree throw, which is ignored, so every name is attempted everywhere.
    ''' </summary>
    Friend Sub DeleteKeysFromUnInstallAndDependencies(ByVal guidList As List(Of String))
        Dim regKeys As KeyValuePair(Of RegistryKey, String)() = {
                    New KeyValuePair(Of RegistryKey, String)(Registry.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"),
                    New KeyValuePair(Of RegistryKey, String)(Registry.LocalMachine, "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\"),
                    New KeyValuePair(Of RegistryKey, String)(Registry.ClassesRoot, "Installer\Dependencies\")
        }

        For Each regKeysItem In regKeys
            Using regkey As RegistryKey = regKeysItem.Key.OpenSubKey(regKeysItem.Value, True)
                If regkey IsNot Nothing Then
                    For Each guidItem In guidList
                        Try
                            regkey.DeleteSubKeyTree(guidItem)
                        Catch
                        End Try
                    Next

                End If
            End Using
        Next

    End Sub

    ''' <summary>
    ''' Runs installutil in uninstall mode against the service executable, passing the service name
    ''' under the argument that executable expects: name for the main service, ServiceName for the
    ''' monitor. Only the first installutil found is used, checking .NET 2.0 before 4.0 and the
    ''' 64-bit framework before the 32-bit one; if none exists, nothing runs.
    ''' </summary>
    Public Sub RemoveLabTechService(ByVal basePath As String, ByVal file As String, ByVal serviceName As String, ByVal _serviceType As ServiceType)
        Dim serviceArgument As String = If(_serviceType = ServiceType.LTService, "name", "ServiceName")
        LogEvent("Removing Service Monitor")
        Try
            If IO.File.Exists(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework64\v2.0.50727\installutil.exe")) Then
                ' With the default values and %windir% as C:\Windows, the main service gets
                ' /name=LTService /u C:\Windows\LTSvc\LTSVC.exe as its arguments.
                RunProcess(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework64\v2.0.50727\installutil.exe"), Environment.ExpandEnvironmentVariables($"/{serviceArgument}={serviceName} /u {basePath }\{file}"))
            ElseIf IO.File.Exists(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework\v2.0.50727\installutil.exe")) Then
                RunProcess(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework\v2.0.50727\installutil.exe"), Environment.ExpandEnvironmentVariables($"/{serviceArgument}={serviceName} /u {basePath }\{file}"))
            ElseIf IO.File.Exists(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework64\v4.0.30319\installutil.exe")) Then
                RunProcess(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework64\v4.0.30319\installutil.exe"), Environment.ExpandEnvironmentVariables($"/{serviceArgument}={serviceName} /u {basePath }\{file}"))
            ElseIf IO.File.Exists(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework\v4.0.30319\installutil.exe")) Then
                RunProcess(Environment.ExpandEnvironmentVariables("%WINDIR%\Microsoft.NET\Framework\v4.0.30319\installutil.exe"), Environment.ExpandEnvironmentVariables($"/{serviceArgument}={serviceName} /u {basePath }\{file}"))
            End If
        Catch ex As Exception
            LogEvent($"Remove {serviceName} update. Ex: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Reads Agent_Uninstall.exe from the running assembly's folder and turns each appended data
    ''' block into a key/value pair. Returns Nothing when the file or its data is absent; otherwise
    ''' it returns a dictionary, which may be partial or empty if parsing failed.
    ''' </summary>
    Public Function CheckAndParseAppendedInformation() As Dictionary(Of String, String)
        Dim foundProperties As New Dictionary(Of String, String)
        Try
            Dim executionPath As String = Path.GetDirectoryName([Assembly].GetExecutingAssembly.Location)
            executionPath = $"{executionPath}\Agent_Uninstall.exe"
            LogEvent($"Looking for appended information in file: {executionPath}")
            If Not File.Exists(executionPath) Then
                LogEvent($"Could not find file: {executionPath}")
                Return Nothing
            End If

            LogEvent("Found file, looking for appended info.")

            Dim dataOnFile As New LabTechCommonBase.Utilities.FileAppendedInformation(File.ReadAllBytes(executionPath))
            If dataOnFile.GetDataCount <= 0 Then
                LogEvent("No appended information found attached to file.")
                Return Nothing
            End If

            For Each info In dataOnFile.GetAppendedInformation()
                ' Each block is UTF-16 text of the form key=value. The split is at the first =, so
                ' a value may itself contain = signs.
                Dim s As String = Encoding.Unicode.GetString(info)
                Dim prop As String = s.Substring(0, s.IndexOf("="c))
                Dim val As String = s.Substring(s.IndexOf("="c) + 1)
                val = val.Trim()
                ' Trimming and dropping NUL characters removes padding, e.g. TrayPort=42010
                ' followed by NULs gives key TrayPort and value 42010. The key is not trimmed, and
                ' Main's lookups are case-sensitive.
                val = val.Replace(Chr(0), "")
                ' A block without = makes Substring throw, and a repeated key makes Add throw.
                ' Either way the catch ends parsing, and the pairs found so far are returned.
                foundProperties.Add(prop, val)
                LogEvent($"Found appended information: {prop}={val}")

            Next
        Catch ex As Exception
            LogEvent($"Error getting appended information: {ex.Message}")
        End Try
        Return foundProperties
    End Function

    ''' <summary>
    ''' For each name, deletes every folder in the shared Package Cache whose name starts with it.
    ''' Vista and later look under ProgramData, older systems under the All Users Application Data
    ''' folder. A missing cache folder throws and only skips that name.
    ''' </summary>
    Public Sub DeleteInstallersFromPackageCache(ByVal Keys As List(Of String))
        For Each item In Keys
            If Not String.IsNullOrEmpty(item) Then
                Try
                    Dim commonAppDataPath As String = String.Empty
                    If ISVista() Then
                        commonAppDataPath = Environment.ExpandEnvironmentVariables("%programdata%")
                        If String.IsNullOrEmpty(commonAppDataPath) Then Continue For
                    Else
                        commonAppDataPath = Environment.ExpandEnvironmentVariables("%allusersprofile%")
                        If String.IsNullOrEmpty(commonAppDataPath) Then Continue For
                        commonAppDataPath = $"{commonAppDataPath}\Application Data"
                    End If

                    ' The trailing wildcard makes this a prefix match, e.g. item {ABC} matches
                    ' both {ABC} and {ABC}_x; only top-level folders are searched.
                    Dim installerPaths As String() = Directory.GetDirectories($"{commonAppDataPath.TrimEnd("\"c)}\Package Cache\", $"{item}*", SearchOption.TopDirectoryOnly)
                    For Each installerPackagePath In installerPaths
                        Try
                            LogEvent($"Deleting Cached Packaged:{item}. Path: {installerPackagePath}")
                            Directory.Delete(installerPackagePath, True)
                        Catch ex As Exception
                            LogEvent($"Failed to delete Cached Packaged Directory: {installerPackagePath}. Ex: {ex.Message}")
                        End Try
                    Next
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tells RemoveLabTechService which installutil argument name to pass the service name under.
    ''' </summary>
    Enum ServiceType
        LTService = 1
        LTServiceMon = 2
    End Enum

End Module
