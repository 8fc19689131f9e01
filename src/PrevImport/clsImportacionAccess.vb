' Runs a database update and then exports its pending output lines to a dated text file. The
' public method first calls the internal step, which reads a login and a name from an ini file
' beside the application. It resolves SQL Server credentials through ServerCatalog into the shared
' DataHelpers settings and then runs an initial statement. Only if that succeeds does the export
' run, using those same DataHelpers settings. State passes between the steps through the three
' fields below, so the call order in the public method matters.
Imports System.IO
Imports System.Text
Imports LegacyDataAccess
Imports IniStorage
Imports ServerSettings

Namespace PrevImport
Public Class clsImportacionAccess
    ''' <summary>
    ''' Error flag shared by all steps; the public method returns its negation.
    ''' </summary>
    Private mbError As Boolean
    ''' <summary>
    ''' Last error text; each failing step overwrites it.
    ''' </summary>
    Private msError As String
    ''' <summary>
    ''' Name of the renamed export file, without its directory; keeps its default unless a file was
    ''' opened.
    ''' </summary>
    Private msArchivoHTML As String
    ''' <summary>
    ''' Funcion principal de actualizacion que obtiene el archivo
    ''' de "lanzamiento" de la actualizacion
    ''' </summary>
    ''' <param name="lsArchivoHTML">Devuelve el archivo html que se generara 
    ''' con los resultados de la importacion</param>
    ''' <param name="lsError">mensaje de error en caso de que falle al 
    ''' realizar la actualizacion</param>
    ''' <returns>Verdadero si todo ha ido correctamente y falso si
    ''' hubiese algun error</returns>
    ''' <remarks>Historia de cambios por posible errores
    ''' 13/12/2012  Creado</remarks>
    Public Function mfbRealizarActualizacion(ByRef lsArchivoHTML As String, ByRef lsError As String) As Boolean
        ' The internal step sets mbError to True at its start and never clears it, so it must be
        ' reset here on success or a good run would still report failure.
        If mfbRealizarActualizacionInterno Then
            mbError = False
            mfAdaptarActualizacion()
        End If
        ' Both outputs are copied from the fields whether or not the export ran.
        lsArchivoHTML = msArchivoHTML
        lsError = msError
        Return Not mbError
    End Function
    ''' <summary>
    ''' Exporta los registros pendientes a un fichero en el
    ''' directorio de exportacion
    ''' </summary>
    ''' <remarks>Historia de cambios por posible errores
    ''' 16/12/2012  Creado</remarks>
    Private Sub mfAdaptarActualizacion()
        ' Reads export settings, checks that the series exists, then streams the rows of a query
        ' to a file, which is renamed at the end with a status marker.
        Dim lsSQL As String
        Dim loComando As SqlClient.SqlCommand
        Dim loReader As SqlClient.SqlDataReader
        Dim lsCodSerieExportacion As String
        Dim lbExisten As Boolean
        Dim lsDirectorioExportacion As String
        Dim lsFichero As String
        Dim lbInsertados As Boolean
        Dim lsLinea As String
        Dim lswStream As StreamWriter
        Dim lsFicheroFinal As String
        Dim lsFicheroRenombrado As String
        Try
            ' Runs the same statement as mfbActualizarEstructura again, with the command timeout
            ' raised to 600 seconds.
            lsSQL = StringDecoder.GetString(6)
            loComando = New SqlClient.SqlCommand(lsSQL, DataHelpers.CreateConnection("", "", 300))
            loComando.CommandTimeout = 600
            loComando.Connection.Open()
            loComando.ExecuteNonQuery()
            lsSQL = StringDecoder.GetString(36)
            loComando.CommandText = lsSQL
            ' Only the first row of this settings query is used; with no row, the error is set at
            ' the final Else.
            loReader = loComando.ExecuteReader()
            If loReader.Read Then
                ' IIf evaluates both branches, so the column is read either way; a null value
                ' becomes an empty string.
                lsCodSerieExportacion = IIf(Not IsDBNull(loReader(StringDecoder.GetString(232))), loReader(StringDecoder.GetString(232)), "")
                lsDirectorioExportacion = IIf(Not IsDBNull(loReader(StringDecoder.GetString(272))), loReader(StringDecoder.GetString(272)), "")
                lsFichero = IIf(Not IsDBNull(loReader(StringDecoder.GetString(286))), loReader(StringDecoder.GetString(286)), "")
                ' The reader is closed before the command is reused, because its connection cannot
                ' run another reader while one is open.
                loReader.Close()
                lbExisten = False
                ' The series code is placed between two fixed SQL fragments, and existence is
                ' decided only by HasRows; a blank code skips the check and leads to the not-found
                ' error.
                If Trim(lsCodSerieExportacion) <> "" Then
                    lsSQL = StringDecoder.GetString(312)
                    lsSQL = lsSQL & StringDecoder.GetString(482) & lsCodSerieExportacion & StringDecoder.GetString(522)
                    loComando.CommandText = lsSQL
                    loReader = loComando.ExecuteReader()
                    lbExisten = loReader.HasRows
                    loReader.Close()
                End If
                If lbExisten Then
                    ' The directory gets a subfolder named from the current time; the
                    ' trailing-string check is repeated after creation so the file name can be
                    ' joined directly.
                    lsDirectorioExportacion = lsDirectorioExportacion & IIf(lsDirectorioExportacion.EndsWith(StringDecoder.GetString(0)), "", StringDecoder.GetString(0))
                    lsDirectorioExportacion = lsDirectorioExportacion & Replace(Format(Now, StringDecoder.GetString(528)), StringDecoder.GetString(546), StringDecoder.GetString(552))
                    If Not Directory.Exists(lsDirectorioExportacion) Then
                        Directory.CreateDirectory(lsDirectorioExportacion)
                    End If
                    lsDirectorioExportacion = lsDirectorioExportacion & IIf(lsDirectorioExportacion.EndsWith(StringDecoder.GetString(0)), "", StringDecoder.GetString(0))
                    ' The file name is the formatted time plus a suffix; at the rename this suffix
                    ' is stripped and put back after a status marker.
                    lsFicheroFinal = Format(Now, StringDecoder.GetString(558)) & StringDecoder.GetString(592)
                    loReader.Close()
                    ' Starts True, so a query with no rows leaves it True, writes no file and
                    ' still sets the error below.
                    lbInsertados = True
                    lsSQL = StringDecoder.GetString(604)
                    ' The query gets three values formatted by DataHelpers.FormatValue (1, empty
                    ' string, 1), joined by the same separator fragment.
                    lsSQL = lsSQL & StringDecoder.GetString(664) & DataHelpers.FormatValue(1, False) & StringDecoder.GetString(670) & DataHelpers.FormatValue("", False) & StringDecoder.GetString(670) & DataHelpers.FormatValue(1, False)
                    loComando.CommandText = lsSQL
                    ' A CommandTimeout of 0 lets the export query run without a time limit.
                    loComando.CommandTimeout = 0
                    loReader = loComando.ExecuteReader()
                    If loReader.HasRows Then
                        ' Overwrites any existing file of that name, using the encoding named by
                        ' the decoded string.
                        lswStream = New StreamWriter(lsDirectorioExportacion & lsFicheroFinal, False, Encoding.GetEncoding(StringDecoder.GetString(678)))
                        Do While loReader.Read
                            ' Reassigned on every row, so the last row decides; null becomes 0,
                            ' and any non-zero value converts to True.
                            lbInsertados = IIf(Not IsDBNull(loReader(StringDecoder.GetString(700))), loReader(StringDecoder.GetString(700)), 0)
                            ' Each row becomes one line of the file; a null becomes an empty line.
                            lsLinea = IIf(Not IsDBNull(loReader(StringDecoder.GetString(726))), loReader(StringDecoder.GetString(726)), "")
                            lswStream.WriteLine(lsLinea)
                        Loop
                    End If
                    If lbInsertados Then
                        mbError = True
                        ' The message combines the file name without its suffix, a marker and the
                        ' directory; in this branch the IIf picks the 918 marker.
                        msError = StringDecoder.GetString(740) & Replace(lsFicheroFinal, StringDecoder.GetString(592), "") & IIf(lbInsertados, StringDecoder.GetString(918), StringDecoder.GetString(934)) & StringDecoder.GetString(944) & lsDirectorioExportacion & StringDecoder.GetString(984)
                    End If
                Else
                    lbExisten = False
                    msError = StringDecoder.GetString(1036) & lsCodSerieExportacion & StringDecoder.GetString(1086)
                    mbError = True
                End If
            Else
                lbExisten = False
                msError = StringDecoder.GetString(1284)
                mbError = True
            End If
            loReader.Close()
            loReader = Nothing
        Catch ex As Exception
            ' Forcing lbInsertados to True makes the rename in Finally use the 918 marker, and the
            ' message is also written into the file when one is open.
            msError = ex.Message
            mbError = True
            lbInsertados = True
            If Not lswStream Is Nothing Then lswStream.WriteLine(StringDecoder.GetString(1766) & msError & StringDecoder.GetString(2072))
        Finally
            ' The file is renamed only if it was opened. For example, a name base+S becomes
            ' base+M+S, where M is the marker chosen from lbInsertados.
            If Not lswStream Is Nothing Then
                lswStream.Close()
                lswStream.Dispose()
                lswStream = Nothing
                lsFicheroRenombrado = Replace(lsFicheroFinal, StringDecoder.GetString(592), "") & IIf(lbInsertados, StringDecoder.GetString(918), StringDecoder.GetString(934)) & StringDecoder.GetString(592)
                File.Move(lsDirectorioExportacion & lsFicheroFinal, lsDirectorioExportacion & lsFicheroRenombrado)
                msArchivoHTML = lsFicheroRenombrado
            End If
            If Not loReader Is Nothing Then
                If Not loReader.IsClosed Then loReader.Close()
                loReader = Nothing
            End If
            ' The connection is closed only if still open, then disposed with the command.
            If Not loComando Is Nothing Then
                If loComando.Connection.State = ConnectionState.Open Then
                    loComando.Connection.Close()
                End If
                loComando.Connection.Dispose()
                loComando.Connection = Nothing
                loComando.Dispose()
                loComando = Nothing
            End If
        End Try
        ' Runs after every path, since the Catch swallows exceptions.
        DataHelpers.CloseConnections()
    End Sub
    ''' <summary>
    ''' Realiza la actualizacion de estructuras de datos
    ''' </summary>
    ''' <returns>Verdadero si todo ha ido conrrectamente y
    ''' falso en caso contrario</returns>
    ''' <remarks>Historia de cambios por posibles errores
    ''' 13/12/2012  Creado</remarks>
    Private Function mfbRealizarActualizacionInterno() As Boolean
        ' Returns True only when the ini values are present, servers load and the initial
        ' statement succeeds; mbError is left True in all cases.
        Dim llbRes As Boolean
        Dim lsPath As String = AppDomain.CurrentDomain.BaseDirectory()
        Dim loIni As IniFile
        Dim lcNombre As String = ""
        Dim lcLogin As String = ""
        Dim lnServidores As Integer
        ' A base directory without a trailing separator gets one before the ini name is appended.
        lsPath = lsPath & IIf(lsPath.EndsWith(StringDecoder.GetString(0)), "", StringDecoder.GetString(0))
        ' Appends the ini file name to the base directory.
        lsPath = lsPath & StringDecoder.GetString(2104)
        msError = ""
        mbError = True
        llbRes = False
        Try
            loIni = New IniFile
            ' Both keys come from the same section and default to an empty string, so a missing
            ' key counts as blank.
            lcNombre = loIni.ReadValue(lsPath, StringDecoder.GetString(2134), StringDecoder.GetString(2156), "")
            lcLogin = loIni.ReadValue(lsPath, StringDecoder.GetString(2134), StringDecoder.GetString(2202), "")
            ' Either value being blank returns False before ServerCatalog is touched, with a
            ' message that includes the ini path.
            If Trim(lcNombre) = "" Or Trim(lcLogin) = "" Then
                mbError = True
                msError = StringDecoder.GetString(2240)
                msError &= StringDecoder.GetString(2370) & lsPath & StringDecoder.GetString(2392)
                msError &= StringDecoder.GetString(2400)
                Exit Function
            Else
                ServerCatalog.Initialize()
                ServerCatalog.Configure(lcLogin, lcNombre, StringDecoder.GetString(2510))
                ' LoadServers fills lnServidores and, on failure, msError by reference, so that
                ' message reaches the caller unchanged.
                If ServerCatalog.LoadServers(ServerCatalog.ServerType.SQL_SERVER, lnServidores, msError) Then
                    ' Credentials for one fixed entry are copied into the shared DataHelpers
                    ' settings that the other methods' connections use.
                    DataHelpers.UserName = ServerCatalog.GetUserName(StringDecoder.GetString(2572))
                    DataHelpers.Password = ServerCatalog.GetPassword(StringDecoder.GetString(2572))
                    DataHelpers.DatabaseName = ServerCatalog.GetDatabaseName(StringDecoder.GetString(2572))
                    DataHelpers.ServerAddress = ServerCatalog.GetServerName(StringDecoder.GetString(2572))
                    ' A non-empty instance name is appended after the separator string; server A
                    ' with instance B gives A, the separator, then B.
                    DataHelpers.ServerAddress &= IIf(ServerCatalog.GetInstanceName(StringDecoder.GetString(2572)) <> "", StringDecoder.GetString(0) & ServerCatalog.GetInstanceName(StringDecoder.GetString(2572)), "")
                    If mfbActualizarEstructura() Then
                        llbRes = True
                    End If
                Else
                    mbError = True
                End If
            End If
            ' Cleanup runs on both the success and failure branches, but an exception skips it.
            ServerCatalog.Clear()
            ServerCatalog.Terminate()
        Catch ex As Exception
            msError = ex.Message
            mbError = True
        End Try
        Return llbRes
    End Function
    ''' <summary>
    ''' Ejecuta la sentencia inicial de actualizacion sobre la base de datos
    ''' </summary>
    ''' <returns>Verdadero si todo ha ido correctamente y falso
    ''' si ha habido algun error</returns>
    ''' <remarks>Historia de cambios por posibles errores
    ''' 13/12/2012  Creado</remarks>
    Private Function mfbActualizarEstructura() As Boolean
        ' Runs the initial statement alone, with the command's default timeout; any exception is
        ' replaced by a fixed message.
        Dim llbRes As Boolean = False
        Dim lsSQL As String
        Dim loComando As SqlClient.SqlCommand
        Try
            lsSQL = StringDecoder.GetString(6)
            loComando = New SqlClient.SqlCommand(lsSQL, DataHelpers.CreateConnection("", "", 300))
            loComando.Connection.Open()
            loComando.ExecuteNonQuery()
            llbRes = True
        Catch ex As Exception
            msError = StringDecoder.GetString(2594)
            mbError = True
        Finally
            ' The same close-then-dispose sequence as the export; the shared connections are then
            ' closed after the Try.
            If Not loComando Is Nothing Then
                If loComando.Connection.State = ConnectionState.Open Then
                    loComando.Connection.Close()
                End If
                loComando.Connection.Dispose()
                loComando.Connection = Nothing
                loComando.Dispose()
                loComando = Nothing
            End If
        End Try
        DataHelpers.CloseConnections()
        Return llbRes
    End Function
    ''' <summary>
    ''' Comprueba si existe el fichero .ini que indica los datos de conexion
    ''' </summary>
    ''' <param name="lsPath">Path donde se podria encontrar el fichero</param>
    ''' <returns>Verdadero si existe el fichero y se puede hacer la actualizacion
    ''' y falso en caso contrario</returns>
    ''' <remarks>Historia de cambios por posibles errores
    ''' 13/12/2012  Creado</remarks>
    Private Function mfbExisteFicheroIni(ByVal lsPath As String) As Boolean
        ' Returns True only if the file exists and the key read into DataHelpers.ServerAddress is
        ' not blank; the shared address is overwritten even when blank.
        Dim llbRes As Boolean = False
        Dim loIni As IniFile
        Try
            If File.Exists(lsPath) Then
                loIni = New IniFile
                DataHelpers.ServerAddress = loIni.ReadValue(lsPath, StringDecoder.GetString(2134), StringDecoder.GetString(2692), "")
                If Trim(DataHelpers.ServerAddress) <> "" Then
                    llbRes = True
                Else
                    msError = StringDecoder.GetString(2712)
                    mbError = True
                End If
            Else
                msError = StringDecoder.GetString(3224)
                mbError = True
            End If
        Catch ex As Exception
            msError = ex.Message
            mbError = True
        Finally
            ' The reader object is released on every path.
            loIni = Nothing
        End Try
        Return llbRes
    End Function
End Class
End Namespace
