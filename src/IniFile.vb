''' <summary>
''' Reads an .ini file in managed code, as Windows' profile calls do: sections and keys are
''' matched without regard to case, the first of a repeated key counts, lines starting with ';'
''' are comments, and values are trimmed.
''' </summary>
Public Class IniFile
    Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal path As String)
        Dim keys As Dictionary(Of String, String) = Nothing
        For Each line In IO.File.ReadAllLines(path)
            line = line.Trim()
            If line.StartsWith("[") AndAlso line.Contains("]") Then
                Dim section As String = line.Substring(1, line.IndexOf("]"c) - 1).Trim()
                If Not sections.TryGetValue(section, keys) Then
                    keys = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    sections.Add(section, keys)
                End If
            ElseIf keys IsNot Nothing AndAlso Not line.StartsWith(";") AndAlso line.Contains("=") Then
                Dim key As String = line.Substring(0, line.IndexOf("="c)).Trim()
                If Not keys.ContainsKey(key) Then keys.Add(key, line.Substring(line.IndexOf("="c) + 1).Trim())
            End If
        Next
    End Sub

    Public Function GetString(ByVal section As String, ByVal key As String, ByVal defaultValue As String) As String
        Dim keys As Dictionary(Of String, String) = Nothing
        Dim value As String = Nothing
        If sections.TryGetValue(section, keys) AndAlso keys.TryGetValue(key, value) Then Return value
        Return defaultValue
    End Function

    ''' <summary>
    ''' Like Windows, the number at the start of the value counts, and a value without one gives 0.
    ''' </summary>
    Public Function GetInteger(ByVal section As String, ByVal key As String, ByVal defaultValue As Integer) As Integer
        Dim value As String = GetString(section, key, Nothing)
        If value Is Nothing Then Return defaultValue
        Return CInt(Fix(Val(value)))
    End Function
End Class
