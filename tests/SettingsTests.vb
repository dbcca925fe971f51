''' <summary>
''' Settings appended to the program, some overridden by Update.ini (written in other letter case),
''' with a custom service and a program of the agent's running from its folder.
''' </summary>
Public Class SettingsMachine
    Inherits Machine

    ''' <summary>12345678-9ABC-DEF0-1234-56789ABCDEF0, packed as Windows Installer names it.</summary>
    Public Const PackedIniGuid As String = "87654321CBA90FED21436587A9CBED0F"
    ''' <summary>
    ''' Started before Run and held here, so KillsProgramsRunningFromTheAgentFolder can check
    ''' afterwards that the run ended it.
    ''' </summary>
    Public ReadOnly Tray As Process

    Public Sub New()
        ' Appended values that Update.ini overrides: BasePath, ServiceName, DefaultTempPath,
        ' TrayPort and VNCServiceName. MainRegkey appears only here, so SOFTWARE\AppKey is the key
        ' expected to be removed.
        AppendSettings("BasePath=%windir%\Old", "ServiceName=Appended", "MainRegkey=AppKey", "DefaultTempPath=%windir%\AppTemp", "TrayPort=43000", "VNCServiceName=AppVNC" & New String(ChrW(0), 4))
        ' BasePath has forward slashes: on Linux the path a process reports has no backslash.
        WriteIni(String.Join(vbLf, "[custom]", "basepath=%windir%/Agent", "ServiceName=Custom", "DefaultTempPath=%windir%\IniTemp",
                             "TrayPort=44000", "VNCServiceName=IniVNC", "[Uninstall]", "AddremoveGuid=12345678-9ABC-DEF0-1234-56789ABCDEF0"))
        ' This file lies under the appended BasePath and must survive the run, which shows the
        ' ini's basepath took precedence.
        AddFile("Windows\Old\LTSVC.exe")
        ' The VNC program in the ini's folder is a copy of the command file. Its line is expected
        ' as "-Remove IniVNC", the ini's VNC service name.
        AddFile("Windows\Agent\LabVNC.exe", Path.Combine(Stubs, "command"))
        ' /bin/sleep copied as LTTray.exe and started with 60 seconds, so it is still running from
        ' the agent's folder when Run starts the program.
        AddFile("Windows\Agent\LTTray.exe", "/bin/sleep")
        AddKey("LocalMachine", "SOFTWARE\AppKey\Service")
        ' The test expects Custom and Custommon stopped, but LTSvcMon left Running, so the monitor
        ' handled is the one named after the ini's ServiceName.
        For Each service In {"Custom", "Custommon", "LTSvcMon"}
            AddKey("LocalMachine", DefaultMachine.Services & service, "Status", "Running")
        Next
        ' The ini's temp folder must be cleaned out, while the appended one must be left alone.
        AddFile("Windows\IniTemp\LTCache\file.tmp")
        AddFile("Windows\AppTemp\LTCache\file.tmp")
        AddKey("ClassesRoot", "Installer\Products")
        ' A2 names the ini's AddremoveGuid in packed form and must be removed. B2 names the
        ' default code and must stay, so the ini's GUID replaces the default.
        AddKey("LocalMachine", DefaultMachine.UserData & "Components\A2", PackedIniGuid, "")
        AddKey("LocalMachine", DefaultMachine.UserData & "Components\B2", DefaultMachine.Packed, "")
        ' The default agent's uninstall entry and ProgramData folder. With a custom service name,
        ' KeepsTheDefaultAgentsEntriesForACustomService expects both to remain.
        AddKey("LocalMachine", DefaultMachine.Uninstall & "{206A1CA5-EB86-400E-8B60-B27869F18501}")
        AddFile("ProgramData\Labtech\settings.xml")
        Tray = Process.Start(PathOf("Windows/Agent/LTTray.exe"), "60")
        Run()
    End Sub
End Class

Public Class SettingsTests
    Implements IClassFixture(Of SettingsMachine)

    Private ReadOnly m As SettingsMachine

    Public Sub New(ByVal machine As SettingsMachine)
        m = machine
    End Sub

    <Fact>
    Public Sub UsesTheAppendedSettings_UpdateIniOverridingThem()
        Assert.True(File.Exists(m.PathOf("Windows/Old/LTSVC.exe")))
        Assert.False(Directory.Exists(m.PathOf("Windows/Agent")))
        Assert.Matches("installutil\.exe /name=Custom /u ", m.Commands)
        Assert.False(m.HasKey("LocalMachine", "SOFTWARE\AppKey"))
        Assert.False(Directory.Exists(m.PathOf("Windows/IniTemp/LTCache")))
        Assert.True(Directory.Exists(m.PathOf("Windows/AppTemp/LTCache")))
        ' The udp ports start at TrayPort. With the ini's 44000 the last of the five is 44004,
        ' while the appended 43000 must appear nowhere.
        Assert.Contains("portopening udp 44004" & vbLf, m.Commands)
        Assert.DoesNotContain("portopening udp 43000", m.Commands)
        Assert.Contains("LabVNC.exe -Remove IniVNC" & vbLf, m.Commands)
        Assert.False(m.HasKey("LocalMachine", DefaultMachine.UserData & "Components\A2"))
        Assert.True(m.HasKey("LocalMachine", DefaultMachine.UserData & "Components\B2"))
    End Sub

    <Fact>
    Public Sub KillsProgramsRunningFromTheAgentFolder()
        ' HasExited is true only if the sleep process ended within the run, well before its 60
        ' seconds.
        Assert.True(m.Tray.HasExited)
    End Sub

    <Fact>
    Public Sub StopsTheCustomServiceAndItsMonitor()
        Assert.Equal("Stopped", m.Value("LocalMachine", DefaultMachine.Services & "Custom", "Status"))
        Assert.Equal("Stopped", m.Value("LocalMachine", DefaultMachine.Services & "Custommon", "Status"))
        Assert.Equal("Running", m.Value("LocalMachine", DefaultMachine.Services & "LTSvcMon", "Status"))
    End Sub

    <Fact>
    Public Sub KeepsTheDefaultAgentsEntriesForACustomService()
        Assert.True(m.HasKey("LocalMachine", DefaultMachine.Uninstall & "{206A1CA5-EB86-400E-8B60-B27869F18501}"))
        Assert.True(Directory.Exists(m.PathOf("ProgramData/Labtech")))
    End Sub
End Class

''' <summary>A server's machine, whose appended TrayPort is not a number.</summary>
Public Class ServerMachine
    Inherits Machine

    ''' <summary>
    ''' The subkeys that must be removed from SOFTWARE\LabTech when a service with the LabMySQL
    ''' Server display name exists. The extra Other subkey must stay.
    ''' </summary>
    Public Shared ReadOnly AgentSubkeys As String() = {"Service", "LabVNC", "Tray", "Probe", "ProbeService", "Plugins"}

    Public Sub New()
        ' TrayPort comes before VNCServiceName. The test expects an error in the log, the default
        ' udp port 42000, and the default VNC name LabVNC, so the value After is never applied.
        AppendSettings("TrayPort=abc", "VNCServiceName=After")
        AddFile("Windows\LTSvc\LabVNC.exe", Path.Combine(Stubs, "command"))
        ' This service is recognised only through its DisplayName, so the key needs no Status
        ' value.
        AddKey("LocalMachine", DefaultMachine.Services & "MySQL57", "DisplayName", "LabMySQL Server")
        For Each key In AgentSubkeys.Append("Other")
            AddKey("LocalMachine", $"SOFTWARE\LabTech\{key}")
        Next
        Run()
    End Sub
End Class

Public Class ServerTests
    Implements IClassFixture(Of ServerMachine)

    Private ReadOnly m As ServerMachine

    Public Sub New(ByVal machine As ServerMachine)
        m = machine
    End Sub

    <Fact>
    Public Sub ANonNumericTrayPort_IsLogged_KeepsTheDefaultPort_AndSkipsTheSettingsAfterIt()
        Assert.Contains("Error while setting appended information", m.Log)
        Assert.Contains("portopening udp 42000" & vbLf, m.Commands)
        Assert.Contains("LabVNC.exe -Remove LabVNC" & vbLf, m.Commands)
    End Sub

    <Fact>
    Public Sub WithTheServersService_RemovesOnlyTheAgentsSubkeys()
        For Each key In ServerMachine.AgentSubkeys
            Assert.False(m.HasKey("LocalMachine", $"SOFTWARE\LabTech\{key}"), key)
        Next
        Assert.True(m.HasKey("LocalMachine", "SOFTWARE\LabTech\Other"))
    End Sub
End Class

''' <summary>A machine with the client installed, whose Windows Update is set by policy.</summary>
Public Class ClientMachine
    Inherits Machine

    ''' <summary>
    ''' The user's SID starts with "S-", which ClientTests uses to tell a user's root from the
    ''' machine's.
    ''' </summary>
    Public Const User As String = "S-1-5-21-9-9-9-500"

    Public Sub New()
        ' The client's program file. With it present, ClientTests expects only the Service and
        ' Tray subkeys to be removed, for both the machine and the user.
        AddFile("Program Files\LabTech Client\LTClient.exe")
        AddUser(User)
        For Each key In {"Service", "Tray", "Other"}
            AddKey("LocalMachine", $"SOFTWARE\LabTech\{key}")
            AddKey("Users", $"{User}\SOFTWARE\LabTech\{key}")
        Next
        ' Policy values written as int. UnderPolicy_ReenablesAutomaticUpdates expects NoAutoUpdate
        ' "0", UseWUServer "0", NoAutoRebootWithLoggedOnUsers "1" and AUOptions "2" afterwards.
        AddKey("LocalMachine", "SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU", "AUOptions", 4, "NoAutoUpdate", 1)
        Run()
    End Sub
End Class

Public Class ClientTests
    Implements IClassFixture(Of ClientMachine)

    Private ReadOnly m As ClientMachine

    Public Sub New(ByVal machine As ClientMachine)
        m = machine
    End Sub

    <Fact>
    Public Sub WithTheClient_RemovesOnlyTheAgentsSubkeys_ForTheMachineAndEachUser()
        For Each root In {"SOFTWARE\LabTech", $"{ClientMachine.User}\SOFTWARE\LabTech"}
            ' A root that begins with the SID belongs under HKEY_USERS; any other root is under
            ' the local machine.
            Dim hive As String = If(root.StartsWith("S-"), "Users", "LocalMachine")
            Assert.False(m.HasKey(hive, $"{root}\Service"), root)
            Assert.False(m.HasKey(hive, $"{root}\Tray"), root)
            Assert.True(m.HasKey(hive, $"{root}\Other"), root)
        Next
    End Sub

    <Fact>
    Public Sub UnderPolicy_ReenablesAutomaticUpdates()
        Dim au As String = "SOFTWARE\Policies\Microsoft\Windows\WindowsUpdate\AU"
        Assert.Equal("0", m.Value("LocalMachine", au, "NoAutoUpdate"))
        Assert.Equal("0", m.Value("LocalMachine", au, "UseWUServer"))
        Assert.Equal("1", m.Value("LocalMachine", au, "NoAutoRebootWithLoggedOnUsers"))
        Assert.Equal("2", m.Value("LocalMachine", au, "AUOptions"))
    End Sub
End Class
