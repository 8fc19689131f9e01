''' <summary>
''' Stand-in for the maker's server catalog. The catalog is a plain text file whose path is
''' Configure's name, one server a line: key;type;server;instance;database;user;password.
''' </summary>
Namespace ServerSettings
Public Module ServerCatalog
    Public Enum ServerType
        SQL_SERVER
    End Enum

    Private msCatalogo As String
    Private moServidores As New Dictionary(Of String, String())

    Public Sub Initialize()
        Terminate()
    End Sub

    Public Sub Configure(login As String, name As String, source As String)
        msCatalogo = name
    End Sub

    Public Function LoadServers(type As ServerType, ByRef count As Integer, ByRef [error] As String) As Boolean
        Dim loTipo As ServerType
        Clear()
        If Not IO.File.Exists(msCatalogo) Then
            [error] = "Server catalog not found: " & msCatalogo
            Return False
        End If
        For Each lsLinea As String In IO.File.ReadAllLines(msCatalogo)
            Dim lsCampos() As String = lsLinea.Split(";"c)
            If lsCampos.Length = 7 AndAlso [Enum].TryParse(Trim(lsCampos(1)), True, loTipo) AndAlso loTipo = type Then
                moServidores(Trim(lsCampos(0))) = lsCampos
            End If
        Next
        count = moServidores.Count
        If count = 0 Then
            [error] = "No server of type " & type.ToString() & " in " & msCatalogo
            Return False
        End If
        Return True
    End Function

    Private Function GetField(key As String, index As Integer) As String
        If moServidores.ContainsKey(key) Then Return Trim(moServidores(key)(index))
        Return ""
    End Function

    Public Function GetServerName(key As String) As String
        Return GetField(key, 2)
    End Function

    Public Function GetInstanceName(key As String) As String
        Return GetField(key, 3)
    End Function

    Public Function GetDatabaseName(key As String) As String
        Return GetField(key, 4)
    End Function

    Public Function GetUserName(key As String) As String
        Return GetField(key, 5)
    End Function

    Public Function GetPassword(key As String) As String
        Return GetField(key, 6)
    End Function

    Public Sub Clear()
        moServidores.Clear()
    End Sub

    Public Sub Terminate()
        Clear()
        msCatalogo = Nothing
    End Sub
End Module
End Namespace
