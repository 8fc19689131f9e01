Imports IniStorage

Public Class IniFileTests
    <Fact>
    Public Sub ReadValueFindsTheValueOrFallsBackToTheDefault()
        Dim lsPath As String = Path.GetTempFileName()
        ' Name also sits in an earlier section, and the wanted key has different case and padding
        ' around it and its value. Empty has no value at all.
        File.WriteAllText(lsPath, "[Other]" & vbLf & "Name=wrong" & vbLf & "[Conexion]" & vbLf & "  NAME =  catalog.txt  " & vbLf & "Empty=" & vbLf)
        Dim loIni As New IniFile
        Try
            ' The section and key must match regardless of case, the padding must be trimmed, and
            ' only the named section's Name may be used.
            Assert.Equal("catalog.txt", loIni.ReadValue(lsPath, "conexion", "Name", "def"))
            Assert.Equal("def", loIni.ReadValue(lsPath, "Conexion", "Missing", "def"))
            Assert.Equal("def", loIni.ReadValue(lsPath, "Missing", "Name", "def"))
            ' A file that does not exist is expected to give the default, not an exception.
            Assert.Equal("def", loIni.ReadValue(lsPath & ".none", "Conexion", "Name", "def"))
            ' A key that is present but has an empty value is expected to fall back to the
            ' default.
            Assert.Equal("def", loIni.ReadValue(lsPath, "Conexion", "Empty", "def"))
        Finally
            File.Delete(lsPath)
        End Try
    End Sub
End Class
