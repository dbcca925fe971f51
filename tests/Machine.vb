''' <summary>
''' A stand-in Windows machine in a folder of its own: a test lays it out, then runs a copy of the
''' built program on it once through stubs/windows/start.sh. Mono keeps the registry under
''' ROOT/registry as one folder a key, named in lower case, with the values in values.xml.
''' </summary>
Public Class Machine
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "uninstall-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Program As String = Path.Combine(Root, "app", "Agent_Uninstall.exe")
    Public Shared ReadOnly Stubs As String = FindStubs(AppDomain.CurrentDomain.BaseDirectory)
    Public ExitCode As Integer
    Public Commands As String
    Public Log As String

    Public Sub New()
        Directory.CreateDirectory(Path.GetDirectoryName(Program))
        For Each name In {"Agent_Uninstall.exe", "AppendedInformation.dll", "System.ServiceProcess.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(Root, "app", name))
        Next
    End Sub

    Private Shared Function FindStubs(ByVal folder As String) As String
        Do Until Directory.Exists(Path.Combine(folder, "stubs", "windows"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        Loop
        Return Path.Combine(folder, "stubs", "windows")
    End Function

    Public Function PathOf(ByVal relative As String) As String
        Return Path.Combine(Root, relative.Replace("\"c, "/"c))
    End Function

    ''' <summary>Lays out a file, empty or a copy of another (the command stand-in, say).</summary>
    Public Sub AddFile(ByVal relative As String, Optional ByVal copyOf As String = Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(PathOf(relative)))
        If copyOf Is Nothing Then File.WriteAllText(PathOf(relative), "") Else File.Copy(copyOf, PathOf(relative))
    End Sub

    Private Function KeyFolder(ByVal hive As String, ByVal key As String) As String
        Return PathOf($"registry/{hive}/{key.ToLowerInvariant()}")
    End Function

    ''' <summary>Lays out a key with values given as name, value, name, value...</summary>
    Public Sub AddKey(ByVal hive As String, ByVal key As String, ParamArray namesAndValues() As Object)
        Directory.CreateDirectory(KeyFolder(hive, key))
        Dim values As New XElement("values")
        For i = 0 To namesAndValues.Length - 1 Step 2
            values.Add(New XElement("value", New XAttribute("name", namesAndValues(i)), New XAttribute("type", If(TypeOf namesAndValues(i + 1) Is Integer, "int", "string")), namesAndValues(i + 1)))
        Next
        File.WriteAllText(Path.Combine(KeyFolder(hive, key), "values.xml"), values.ToString())
    End Sub

    ''' <summary>
    ''' A user's hive under HKEY_USERS: the SID's folder in upper case, as Windows lists it, and a
    ''' lower-case link to it, by which Mono opens it.
    ''' </summary>
    Public Sub AddUser(ByVal sid As String)
        Directory.CreateDirectory(PathOf($"registry/Users/{sid}"))
        Process.Start("ln", $"-s {sid} {PathOf($"registry/Users/{sid.ToLowerInvariant()}")}").WaitForExit()
    End Sub

    Public Function HasKey(ByVal hive As String, ByVal key As String) As Boolean
        Return Directory.Exists(KeyFolder(hive, key))
    End Function

    Public Function Value(ByVal hive As String, ByVal key As String, ByVal name As String) As String
        Dim file As String = Path.Combine(KeyFolder(hive, key), "values.xml")
        If Not IO.File.Exists(file) Then Return Nothing
        Return XElement.Load(file).Elements("value").Where(Function(v) v.@name = name).Select(Function(v) v.Value).FirstOrDefault()
    End Function

    ''' <summary>Appends settings to the program as the installer does: UTF-16 "key=value" items.</summary>
    Public Sub AppendSettings(ParamArray items() As String)
        Using writer As New BinaryWriter(New FileStream(Program, FileMode.Append))
            For Each item In items
                Dim bytes As Byte() = Text.Encoding.Unicode.GetBytes(item)
                writer.Write(bytes)
                writer.Write(bytes.Length)
            Next
            writer.Write(items.Length)
            writer.Write(Text.Encoding.ASCII.GetBytes("APPENDED"))
        End Using
    End Sub

    Public Sub WriteIni(ByVal text As String)
        File.WriteAllText(Path.Combine(Root, "app", "Update.ini"), text)
    End Sub

    Public Sub Run()
        Using p = Process.Start(New ProcessStartInfo("bash", $"""{Path.Combine(Stubs, "start.sh")}"" ""{Root}"" ""{Program}""") With {.UseShellExecute = False})
            p.WaitForExit()
            ExitCode = p.ExitCode
        End Using
        Commands = If(File.Exists(PathOf("Windows/Temp/commands.log")), File.ReadAllText(PathOf("Windows/Temp/commands.log")), "")
        Log = If(File.Exists(PathOf("Windows/Temp/LTErrors.txt")), File.ReadAllText(PathOf("Windows/Temp/LTErrors.txt")), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("rm", $"-rf {Root}").WaitForExit()
    End Sub
End Class
