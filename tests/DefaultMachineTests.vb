''' <summary>
''' The agent with its default settings (no Update.ini, nothing appended), no client and no
''' server: one run of the program, each job checked on what it left behind.
''' </summary>
Public Class DefaultMachine
    Inherits Machine

    ''' <summary>
    ''' Display name of the agent. RunsOnlyTheAgentsRegisteredUninstallers expects two uninstallers
    ''' to run: the entry whose DisplayName equals this name, and the entry whose OldDisplayName is
    ''' this name followed by " 2".
    ''' </summary>
    Public Const Agent As String = "VelriRen Automate Remote Agent"
    ''' <summary>
    ''' Each key path ends in a backslash, so a subkey name can be appended directly, as in Services
    ''' &amp; "LTService". The other test files reuse these constants through DefaultMachine.
    ''' </summary>
    Public Const Services As String = "SYSTEM\CurrentControlSet\Services\"
    Public Const Uninstall As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\"
    ''' <summary>
    ''' Installer data kept under the LocalSystem SID S-1-5-18, where per-machine products are
    ''' recorded.
    ''' </summary>
    Public Const UserData As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\"
    Public Const UpgradeCodes As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Installer\UpgradeCodes\"
    ''' <summary>The default AddremoveGuid 3F460D4C-D217-46B4-80B6-B5ED50BD7CF5, packed as Windows Installer names it.</summary>
    Public Const Packed As String = "C4D064F3712D4B64086B5BDE05DBC75F"
    Public Const Tracing As String = "SOFTWARE\Microsoft\Tracing\"
    Public Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    ''' <summary>
    ''' Keys the run must delete. An unrelated tracing key is laid out beside them, so
    ''' RemovesTheSafeBootRunVncAndTracingKeys can show that only these names go, not everything
    ''' under Tracing.
    ''' </summary>
    Public Shared ReadOnly RemovedKeys As String() = {
        "SYSTEM\CurrentControlSet\Control\SafeBoot\Network\LTService", "SYSTEM\CurrentControlSet\Control\SafeBoot\Network\LabVNC",
        "SYSTEM\CurrentControlSet\Control\SafeBoot\Network\tvnserver", "SOFTWARE\Sysinternals",
        "SOFTWARE\Wow6432Node\Sysinternals", "SOFTWARE\UltraVNC", "SOFTWARE\ORL",
        Tracing & "LabtechRemoteAgentAutoInstall_RASAPI32", Tracing & "LabtechRemoteAgentAutoInstall_RASMANCS", Tracing & "LTSVC_RASAPI32",
        Tracing & "LTSVC_RASMANCS", Tracing & "LTSvcMon_RASAPI32", Tracing & "LTSvcMon_RASMANCS"}

    ''' <summary>
    ''' The whole machine is laid out and the program is run once, here in the constructor. xUnit's
    ''' IClassFixture shares this single instance across every test in DefaultMachineTests, so the
    ''' tests only read what the run left behind.
    ''' </summary>
    Public Sub New()
        ' Empty files are enough where the program only deletes a file or names its path.
        ' UninstallsTheServiceAndMonitorUnderBothNames only needs a path ending in LTSVC.exe in
        ' the installutil line.
        For Each f In {"LTSVC.exe", "wodVpn.dll", "Plugins\plugin.dll"}
            AddFile($"Windows\LTSvc\{f}")
        Next
        For Each f In {"LabVNC.exe", "tvnserver.exe"}
            ' These two programs are launched, so they are copies of the command file from the
            ' stubs folder rather than empty files. RemovesVnc looks for their command lines in
            ' Commands.
            AddFile($"Windows\LTSvc\{f}", Path.Combine(Stubs, "command"))
        Next
        ' AddKey writes Integer values with type int. Afterwards the whole SOFTWARE\LabTech key
        ' must be gone.
        AddKey("LocalMachine", "SOFTWARE\LabTech\Service", "ID", 1)
        AddKey("LocalMachine", "SOFTWARE\Wow6432Node\LabTech\Service")
        ' AddUser creates the SID folder plus a lower-case link to it, so the user's hive can be
        ' both listed and opened. The user's SOFTWARE\LabTech must be removed, while the same key
        ' in the _Classes hive must remain.
        AddUser("S-1-5-21-1-2-3-1001")
        AddKey("Users", "S-1-5-21-1-2-3-1001\SOFTWARE\LabTech\Tray")
        AddKey("Users", "S-1-5-21-1-2-3-1001_Classes\SOFTWARE\LabTech")
        For Each service In {"LTService", "LTSvcMon", "LabVNC"}
            ' ServiceController reads Status from this value and writes Stopped to it.
            ' ExecuteCommand appends each number followed by a space to the Commands value.
            AddKey("LocalMachine", Services & service, "Status", "Running")
        Next

        ' Registered uninstallers: two of the agent's (by display name and by old display name)
        ' and another program's.
        For Each f In {"agent-uninstall.exe", "old-uninstall.exe", "other.exe"}
            ' Copies of the command file, so that running the two agent uninstallers can be seen
            ' in Commands. other.exe must never appear there.
            AddFile($"Program Files\Agent\{f}", Path.Combine(Stubs, "command"))
        Next
        AddKey("LocalMachine", Uninstall & "{aa000000-0000-0000-0000-000000000001}", "DisplayName", Agent, "UninstallString", PathOf("Program Files/Agent/agent-uninstall.exe"))
        AddKey("LocalMachine", Uninstall & "{aa000000-0000-0000-0000-000000000002}", "OldDisplayName", $"{Agent} 2", "UninstallString", PathOf("Program Files/Agent/old-uninstall.exe"))
        AddKey("LocalMachine", Uninstall & "{bb000000-0000-0000-0000-000000000003}", "DisplayName", "Other Program", "UninstallString", PathOf("Program Files/Agent/other.exe"))
        ' The default agent's fixed uninstall entry. It is removed here, but SettingsTests expects
        ' it to stay when a custom service name is set.
        AddKey("LocalMachine", Uninstall & "{206A1CA5-EB86-400E-8B60-B27869F18501}")
        AddKey("ClassesRoot", "Installer\Dependencies\{04dec523-746f-4527-b75f-141e3cb0d0aa}")
        ' The package cache folder is named after the first entry's GUID plus "v1".
        ' RemovesTheDefaultAgentsEntriesCacheAndShortcut expects the whole folder to be deleted.
        AddFile("ProgramData\Application Data\Package Cache\{aa000000-0000-0000-0000-000000000001}v1\setup.exe")
        AddFile("ProgramData\Labtech\settings.xml")
        AddFile("ProgramData\Start Menu\Programs\Startup\Network Monitoring Tray.lnk")

        ' Installer records of the agent (packed code C4D0...) and of another product.
        AddKey("ClassesRoot", $"Installer\Products\{Packed}", "ProductName", Agent)
        ' LastUsedSource and PackageName together name the cached package
        ' Windows/Installer/agent.msi. RemovesTheAgentsInstallerRecordsOnly expects that file to
        ' be deleted.
        AddKey("ClassesRoot", $"Installer\Products\{Packed}\SourceList", "LastUsedSource", $"n;1;{PathOf("Windows/Installer")}/", "PackageName", "agent.msi")
        AddFile("Windows\Installer\agent.msi")
        ' Another product's record under a different packed code. It must survive, which shows
        ' that removal is tied to the agent's code.
        AddKey("ClassesRoot", "Installer\Products\0000000000000000000000000000000A", "ProductName", "Other Product")
        ' Mono lists key names in lower case, so the value that names the product key is too.
        AddKey("ClassesRoot", "Installer\UpgradeCodes\1111", Packed.ToLowerInvariant(), "")
        ' UserData product keys carry no packed code in their names, so they differ only by the
        ' DisplayName under InstallProperties. A1 must go and B1 must stay.
        AddKey("LocalMachine", UserData & "Products\A1\InstallProperties", "DisplayName", Agent)
        AddKey("LocalMachine", UserData & "Products\B1\InstallProperties", "DisplayName", "Other Product")
        ' A component key lists product codes as value names. A2 names only the agent and must go;
        ' B2 names another product and must stay.
        AddKey("LocalMachine", UserData & "Components\A2", Packed, "")
        AddKey("LocalMachine", UserData & "Components\B2", "0000000000000000000000000000000A", "")
        ' A3 holds only the agent's code and must vanish entirely. B3 also holds another product's
        ' code, so only the agent's value is deleted and the key stays.
        AddKey("LocalMachine", UpgradeCodes & "A3", Packed, "")
        AddKey("LocalMachine", UpgradeCodes & "B3", Packed, "", "0000000000000000000000000000000A", "")

        ' Each temp folder has a file in it, so it is not empty when the run removes it.
        For Each f In {"LTCache", "LTUpdate", "_LTUpdate", "LTApp"}
            AddFile($"Windows\Temp\{f}\file.tmp")
        Next
        ' There is no Auto Update subkey under this key. RestoresWindowsUpdate expects the run to
        ' create one with AUOptions "2", to set UpdatesDisableNotify to 0, and to delete
        ' HideSCAHealth.
        AddKey("LocalMachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate")
        AddKey("LocalMachine", "SOFTWARE\Microsoft\Security Center", "UpdatesDisableNotify", 1)
        AddKey("LocalMachine", "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", "HideSCAHealth", 1, "NoDrives", 0)
        ' In the Run key, only the tray entry must be deleted. The Other entry must keep its
        ' value.
        AddKey("LocalMachine", RunKey, "LabTech Tray Icon", "LTTray.exe", "Other", "other.exe")
        ' Enumerable.Append returns a new sequence, so RemovedKeys itself keeps only the keys the
        ' run must delete.
        For Each key In RemovedKeys.Append(Tracing & "Other_RASAPI32")
            AddKey("LocalMachine", key)
        Next
        ' Run starts start.sh through bash and waits for it. It then loads ExitCode, and reads
        ' Commands and Log from the machine's Windows/Temp folder, using an empty string for a
        ' missing file.
        Run()
    End Sub
End Class

''' <summary>
''' Each test checks one area of the shared DefaultMachine's single run. No test changes the
''' machine, so the order in which xUnit runs them does not matter.
''' </summary>
Public Class DefaultMachineTests
    Implements IClassFixture(Of DefaultMachine)

    Private ReadOnly m As DefaultMachine

    Public Sub New(ByVal machine As DefaultMachine)
        m = machine
    End Sub

    <Fact>
    Public Sub RemovesTheAgentFolderAndSettingsKey_AndLogs()
        ' The log must contain the banner exactly, including the two spaces before the version.
        Assert.Equal(0, m.ExitCode)
        Assert.False(Directory.Exists(m.PathOf("Windows/LTSvc")))
        Assert.False(m.HasKey("LocalMachine", "SOFTWARE\LabTech"))
        Assert.Contains("Agent_Uninstall  v1.0", m.Log)
    End Sub

    <Fact>
    Public Sub StopsTheServices_SendingTheAgentItsCommandsFirst()
        For Each service In {"LTService", "LTSvcMon", "LabVNC"}
            Assert.Equal("Stopped", m.Value("LocalMachine", DefaultMachine.Services & service, "Status"))
        Next
        ' ExecuteCommand appends one number and a space per call. "141 142 " therefore means two
        ' commands were sent to LTService, 141 first and then 142, each once.
        Assert.Equal("141 142 ", m.Value("LocalMachine", DefaultMachine.Services & "LTService", "Commands"))
    End Sub

    <Fact>
    Public Sub RemovesVnc()
        ' Each expected line ends in vbLf, so a line with extra arguments after the service name
        ' does not match.
        Assert.Contains("LabVNC.exe -Remove LabVNC" & vbLf, m.Commands)
        Assert.Contains("tvnserver.exe -stop -silent" & vbLf, m.Commands)
        Assert.Contains("tvnserver.exe -remove -silent" & vbLf, m.Commands)
    End Sub

    <Fact>
    Public Sub UninstallsTheServiceAndMonitorUnderBothNames()
        ' The pattern \S* accepts any folder before the executable. The monitor must be
        ' uninstalled under both LTServiceMon and LTSvcMon.
        Assert.Matches("installutil\.exe /name=LTService /u \S*LTSVC\.exe\n", m.Commands)
        Assert.Matches("installutil\.exe /ServiceName=LTServiceMon /u \S*LTSVCMon\.exe\n", m.Commands)
        Assert.Matches("installutil\.exe /ServiceName=LTSvcMon /u \S*LTSVCMon\.exe\n", m.Commands)
    End Sub

    <Fact>
    Public Sub UnregistersWodVpn()
        Assert.Matches("Regsvr32\.exe /u /s \S*wodVpn\.dll\n", m.Commands)
    End Sub

    <Fact>
    Public Sub RunsOnlyTheAgentsRegisteredUninstallers()
        Assert.Contains("agent-uninstall.exe /quiet" & vbLf, m.Commands)
        Assert.Contains("old-uninstall.exe /quiet" & vbLf, m.Commands)
        ' Matching on "other.exe" alone rules out the other program's uninstaller with any
        ' arguments.
        Assert.DoesNotContain("other.exe", m.Commands)
    End Sub

    <Fact>
    Public Sub RemovesTheSettingsKeyForWow64AndEachUser()
        Assert.False(m.HasKey("LocalMachine", "SOFTWARE\Wow6432Node\LabTech"))
        Assert.False(m.HasKey("Users", "S-1-5-21-1-2-3-1001\SOFTWARE\LabTech"))
        Assert.True(m.HasKey("Users", "S-1-5-21-1-2-3-1001_Classes\SOFTWARE\LabTech"))
    End Sub

    <Fact>
    Public Sub RemovesTheAgentsInstallerRecordsOnly()
        Assert.False(m.HasKey("ClassesRoot", $"Installer\Products\{DefaultMachine.Packed}"))
        Assert.False(File.Exists(m.PathOf("Windows/Installer/agent.msi")))
        Assert.False(m.HasKey("ClassesRoot", "Installer\UpgradeCodes\1111"))
        Assert.True(m.HasKey("ClassesRoot", "Installer\Products\0000000000000000000000000000000A"))
        Assert.False(m.HasKey("LocalMachine", DefaultMachine.UserData & "Products\A1"))
        Assert.True(m.HasKey("LocalMachine", DefaultMachine.UserData & "Products\B1"))
        Assert.False(m.HasKey("LocalMachine", DefaultMachine.UserData & "Components\A2"))
        Assert.True(m.HasKey("LocalMachine", DefaultMachine.UserData & "Components\B2"))
        Assert.False(m.HasKey("LocalMachine", DefaultMachine.UpgradeCodes & "A3"))
        ' Value returns Nothing for a missing value name. Null here and NotNull below mean that
        ' only the agent's value was deleted from B3.
        Assert.Null(m.Value("LocalMachine", DefaultMachine.UpgradeCodes & "B3", DefaultMachine.Packed))
        Assert.NotNull(m.Value("LocalMachine", DefaultMachine.UpgradeCodes & "B3", "0000000000000000000000000000000A"))
    End Sub

    <Fact>
    Public Sub RemovesTheDefaultAgentsEntriesCacheAndShortcut()
        Assert.False(m.HasKey("LocalMachine", DefaultMachine.Uninstall & "{206A1CA5-EB86-400E-8B60-B27869F18501}"))
        Assert.False(m.HasKey("LocalMachine", DefaultMachine.Uninstall & "{aa000000-0000-0000-0000-000000000001}"))
        Assert.True(m.HasKey("LocalMachine", DefaultMachine.Uninstall & "{bb000000-0000-0000-0000-000000000003}"))
        Assert.False(m.HasKey("ClassesRoot", "Installer\Dependencies\{04dec523-746f-4527-b75f-141e3cb0d0aa}"))
        Assert.False(Directory.Exists(m.PathOf("ProgramData/Application Data/Package Cache/{aa000000-0000-0000-0000-000000000001}v1")))
        Assert.False(Directory.Exists(m.PathOf("ProgramData/Labtech")))
        Assert.False(File.Exists(m.PathOf("ProgramData/Start Menu/Programs/Startup/Network Monitoring Tray.lnk")))
    End Sub

    <Fact>
    Public Sub RemovesTheTempFolders()
        For Each f In {"LTCache", "LTUpdate", "_LTUpdate", "LTApp"}
            Assert.False(Directory.Exists(m.PathOf($"Windows/Temp/{f}")), f)
        Next
    End Sub

    <Fact>
    Public Sub RestoresWindowsUpdate()
        ' Values are read back from values.xml as text, so numbers compare as "2" and "0".
        Assert.Equal("2", m.Value("LocalMachine", "SOFTWARE\Microsoft\Windows\CurrentVersion\WindowsUpdate\Auto Update", "AUOptions"))
        Assert.Equal("0", m.Value("LocalMachine", "SOFTWARE\Microsoft\Security Center", "UpdatesDisableNotify"))
        Assert.Null(m.Value("LocalMachine", "Software\Microsoft\Windows\CurrentVersion\Policies\Explorer", "HideSCAHealth"))
    End Sub

    <Fact>
    Public Sub DeletesTheFirewallRulesPortsAndPrograms()
        For Each rule In {"Allow NetFasTalk", "Allow Local VNC", "Allow Local Redir", "Allow Tunnel StunRelay", "Allow Tunnel", "AgentService", "AgentMonitor", "AgentTray"}
            Assert.Contains($"CMD.exe /c netsh advfirewall firewall Delete rule name={rule}" & vbLf, m.Commands)
        Next
        For Each port In {"udp 42000", "udp 42001", "udp 42002", "udp 42003", "udp 42004", "udp 162", "tcp 4999", "tcp 4998", "tcp 4997", "tcp 4996"}
            ' The ports run in pairs of five udp and four tcp numbers. With the default settings
            ' the udp ports start at 42000.
            Assert.Contains($"CMD.exe /c netsh firewall delete portopening {port}" & vbLf, m.Commands)
        Next
        For Each program In {"LTSVC.exe", "LTSVCmon.exe", "LTTray.exe"}
            Assert.Matches($"netsh\.exe firewall delete allowedprogram \S*{program}\n", m.Commands)
        Next
    End Sub

    <Fact>
    Public Sub RemovesTheSafeBootRunVncAndTracingKeys()
        For Each key In DefaultMachine.RemovedKeys
            Assert.False(m.HasKey("LocalMachine", key), key)
        Next
        ' Only the agent's tracing keys from RemovedKeys are removed; this other key under Tracing
        ' must remain.
        Assert.True(m.HasKey("LocalMachine", DefaultMachine.Tracing & "Other_RASAPI32"))
        Assert.Null(m.Value("LocalMachine", DefaultMachine.RunKey, "LabTech Tray Icon"))
        Assert.Equal("other.exe", m.Value("LocalMachine", DefaultMachine.RunKey, "Other"))
    End Sub
End Class
