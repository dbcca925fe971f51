''' <summary>
''' The Windows token calls that IsElevated makes, with Windows' own values. They run only on
''' Windows: ISVista() is False elsewhere, so IsElevated is never called there.
''' </summary>
Public Module LibWrap
    Public Const TOKEN_QUERY As Integer = &H8

    Public Declare Function OpenProcessToken Lib "advapi32.dll" (ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean

    ''' <summary>
    ''' TokenInformation is the buffer's address as a 32-bit integer, as IsElevated passes it;
    ''' the executable prefers 32 bits for that reason.
    ''' </summary>
    Public Declare Function GetTokenInformation Lib "advapi32.dll" (ByVal TokenHandle As IntPtr, ByVal TokenInformationClass As TOKEN_INFORMATION_CLASS, ByVal TokenInformation As Integer, ByVal TokenInformationLength As Integer, ByRef ReturnLength As Integer) As Boolean

    Public Declare Function CloseHandle Lib "kernel32.dll" (ByVal hObject As IntPtr) As Boolean
End Module

Public Enum TOKEN_INFORMATION_CLASS
    TokenElevationType = 18
End Enum

Public Enum TOKEN_ELEVATION_TYPE
    TokenElevationTypeFull = 2
End Enum

Public Structure TOKEN_ELEVATION
    Public TokenIsElevated As Integer
End Structure
