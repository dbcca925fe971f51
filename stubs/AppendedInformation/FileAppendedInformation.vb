' Stand-in for the maker's common library: reads the settings appended to an executable.
' Layout at the end of the file: each item's bytes followed by its length (4 bytes, little
' endian), item after item; then the number of items (4 bytes, little endian); then the 8 ASCII
' bytes "APPENDED".
Namespace LabTechCommonBase.Utilities
    Public Class FileAppendedInformation
        Private Const Marker As String = "APPENDED"
        Private ReadOnly items As New List(Of Byte())

        Public Sub New(ByVal fileBytes As Byte())
            Dim position As Integer = fileBytes.Length - Marker.Length
            If position < 4 OrElse Text.Encoding.ASCII.GetString(fileBytes, position, Marker.Length) <> Marker Then Return
            position -= 4
            Dim count As Integer = BitConverter.ToInt32(fileBytes, position)
            For i = 1 To count
                Dim length As Integer = BitConverter.ToInt32(fileBytes, position - 4)
                position -= 4 + length
                Dim item(length - 1) As Byte
                Array.Copy(fileBytes, position, item, 0, length)
                items.Insert(0, item)
            Next
        End Sub

        Public Function GetDataCount() As Integer
            Return items.Count
        End Function

        Public Function GetAppendedInformation() As List(Of Byte())
            Return items
        End Function
    End Class
End Namespace
