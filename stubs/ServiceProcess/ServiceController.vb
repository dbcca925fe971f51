' Stand-in for Windows' service control manager. A service is the registry key
' HKLM\SYSTEM\CurrentControlSet\Services\<name>, where Windows registers services too: its
' string value Status holds Running or Stopped, DisplayName the display name, and Commands the
' custom commands received, each followed by a space.

Public Enum ServiceControllerStatus
    Stopped = 1
    Running = 4
End Enum

Public Class ServiceController
    Implements IDisposable

    Private Const ServicesKey As String = "SYSTEM\CurrentControlSet\Services"

    Public ReadOnly Property ServiceName As String

    Public Sub New(ByVal name As String)
        ServiceName = name
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException, as Windows does, when the service is not installed.
    ''' </summary>
    Private Function OpenKey(ByVal writable As Boolean) As RegistryKey
        Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey($"{ServicesKey}\{ServiceName}", writable)
        If key Is Nothing Then Throw New InvalidOperationException($"Service {ServiceName} was not found on computer '.'.")
        Return key
    End Function

    Public ReadOnly Property DisplayName As String
        Get
            Using key = OpenKey(False)
                Return key.GetValue("DisplayName", ServiceName).ToString()
            End Using
        End Get
    End Property

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Using key = OpenKey(False)
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), key.GetValue("Status", "Stopped").ToString()), ServiceControllerStatus)
            End Using
        End Get
    End Property

    Public Sub ExecuteCommand(ByVal command As Integer)
        Using key = OpenKey(True)
            key.SetValue("Commands", $"{key.GetValue("Commands", "")}{command} ")
        End Using
    End Sub

    Public Sub [Stop]()
        Using key = OpenKey(True)
            key.SetValue("Status", ServiceControllerStatus.Stopped.ToString())
        End Using
    End Sub

    Public Sub WaitForStatus(ByVal desiredStatus As ServiceControllerStatus, ByVal timeout As TimeSpan)
        Dim deadline As Date = Now + timeout
        Do Until Status = desiredStatus
            If Now > deadline Then Throw New TimeoutException($"Service {ServiceName} did not reach {desiredStatus} in time.")
            Threading.Thread.Sleep(250)
        Loop
    End Sub

    Public Sub Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    Public Shared Function GetServices() As ServiceController()
        Using key = Registry.LocalMachine.OpenSubKey(ServicesKey)
            If key Is Nothing Then Return {}
            Return key.GetSubKeyNames().Select(Function(name) New ServiceController(name)).ToArray()
        End Using
    End Function
End Class
