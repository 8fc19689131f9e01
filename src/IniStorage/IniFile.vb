' Wraps the kernel32 profile-string functions to read, write and delete entries in an INI file
' whose path is passed to each method. Reads copy text into null-filled buffers and cut it to the
' length the API returns. The section and name readers split their multi-string results on null
' characters. Deletes reuse WritePrivateProfileString, with zero passed where the API expects
' null. GetCallingDirectory stands apart and gives the directory of the calling assembly.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace IniStorage
Friend Class IniFile
    ''' <summary>
    ''' Several declarations alias the same ANSI export with Integer parameters, so 0 can be passed
    ''' where the API expects a null pointer.
    ''' </summary>
    Private Declare Ansi Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesA" (ByVal returnBuffer As String, ByVal size As Integer, ByVal fileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal sectionName As String, ByVal returnBuffer As String, ByVal size As Integer, ByVal fileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal sectionName As String, ByVal keyName As String, ByVal defaultValue As String, ByVal returnBuffer As String, ByVal size As Integer, ByVal fileName As String) As Integer
    Private Declare Ansi Function GetPrivateProfileStringAllKeys Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal sectionName As String, ByVal keyName As Integer, ByVal defaultValue As String, ByVal returnBuffer As String, ByVal size As Integer, ByVal fileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal sectionName As String, ByVal keyName As String, ByVal value As String, ByVal fileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileKeyDelete Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal sectionName As String, ByVal keyName As String, ByVal value As Integer, ByVal fileName As String) As Integer
    Private Declare Ansi Function WritePrivateProfileSectionDelete Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal sectionName As String, ByVal keyName As Integer, ByVal value As Integer, ByVal fileName As String) As Integer

    ''' <summary>
    ''' ReadSectionEntries and ReadSectionNames share this field, and each call replaces it with
    ''' that call's trimmed result.
    ''' </summary>
    Private buffer As String

    Public Sub DeleteEntry(
        filePath As String,
        section As String,
        Optional key As String = "")
        ' An empty key passes a null key and value, which removes the whole section; otherwise
        ' only the value is null, which removes just that key.
        If Len(key) = 0 Then WritePrivateProfileSectionDelete(section, 0, 0, filePath) Else WritePrivateProfileKeyDelete(section, key, 0, filePath)
    End Sub

    Public Sub DeleteSection(
        filePath As String,
        section As String)
        WritePrivateProfileSectionDelete(section, 0, 0, filePath)
    End Sub

    Public Function ReadValue(
        filePath As String,
        section As String,
        key As String,
        Optional defaultValue As String = "") As String
        Dim length As Integer
        ' The 255-character buffer caps how much of a value can be read.
        Dim valueBuffer As String = New String(ControlChars.NullChar, 255)
        length = GetPrivateProfileString(section, key, defaultValue, valueBuffer, Len(valueBuffer), filePath)
        ' The API also returns zero when the stored value is empty, so that case yields
        ' defaultValue as well.
        If length = 0 Then Return defaultValue Else Return Left(valueBuffer, length)
    End Function

    Public Sub WriteValue(
        filePath As String,
        section As String,
        key As String,
        value As String)
        WritePrivateProfileString(section, key, value, filePath)
    End Sub

    Public Function ReadSectionEntries(
        filePath As String,
        section As String) As String()
        ' When the API returns nothing, the array holds one Nothing element.
        Dim entries(0) As String
        buffer = New String(ControlChars.NullChar, 32767)
        Dim length As Integer = GetPrivateProfileSection(section, buffer, buffer.Length, filePath)
        If length > 0 Then
            buffer = buffer.Substring(0, length - 1).TrimEnd
            ' Splitting on both null and '=' puts keys and values in one flat array: a returned
            ' length of 8 over "a=1", null, "b=2", null cuts to "a=1", null, "b=2", which splits
            ' into a, 1, b, 2.
            entries = buffer.Split(ControlChars.NullChar, "="c)
        End If
        Return entries
    End Function

    Public Function ReadSectionNames(filePath As String) As String()
        Dim length As Integer
        Dim names(0) As String
        buffer = New String(ControlChars.NullChar, 32767)
        length = GetPrivateProfileSectionNames(buffer, buffer.Length, filePath)
        If length > 0 Then
            buffer = buffer.Substring(0, length - 1).TrimEnd
            names = buffer.Split(ControlChars.NullChar)
        End If
        Return names
    End Function

    ''' <summary>
    ''' Disabling inlining keeps GetCallingAssembly reporting the assembly that called this method.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Shared Function GetCallingDirectory(Optional appendSeparator As Boolean = False) As String
        Dim directory As String = Path.GetDirectoryName(Assembly.GetCallingAssembly.Location)
        If appendSeparator Then directory &= StringDecoder.GetString(0)
        Return directory
    End Function
End Class
End Namespace
