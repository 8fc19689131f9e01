' Builds SQL literal text from VB values, checks date strings, splits '$'-separated fields and
' opens SQL Server connections. FormatValue picks a literal form by the runtime type name. It uses
' EscapeQuotes for strings, ReplaceFirstSemicolon for floating and decimal numbers and
' IsValidDateString for dates. CreateConnection builds its connection string from the module-level
' ServerAddress and Password fields, so these must be set before any connection is made.
' ExecuteScript runs a ';'-separated script through CreateConnection and finishes with
' CloseConnections, which clears every SqlClient pool in the process.
Imports System.Data.SqlClient

Namespace LegacyDataAccess
Module DataHelpers

#Region "Metodos Conexão"

    ''' <summary>
    ''' CreateConnection puts ServerAddress and Password into the connection string; the catalog
    ''' name is fixed in that string.
    ''' </summary>
    Friend ServerAddress As String
    Public UserName As String = ""
    Public DatabaseName As String = ""
    Public Password As String = ""

    ''' <summary>
    ''' On Error Resume Next ignores failures while closing or disposing, so the pool clear still
    ''' runs. ClearAllPools empties every SqlClient pool in the process, not only connections made
    ''' here.
    ''' </summary>
    Public Sub CloseConnections()
        On Error Resume Next
        If PendingConnection IsNot Nothing Then

            PendingConnection.Close()
            PendingConnection.Dispose()
            PendingConnection = Nothing
        End If
        SqlConnection.ClearAllPools()
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Returns text to splice into SQL, chosen by TypeName. TipoBanco is the constant "Access", so
    ''' only the Access branches run. Type names not listed, such as DBNull or Nothing, leave result
    ''' empty and return "". For example, "O'Brien" gives 'O''Brien' and 42 gives 42.
    ''' </summary>
    Public Function FormatValue(value As Object, Optional s As Boolean = False) As String
        Const TipoBanco As String = "Access"
        Dim result = ""

        Select Case TypeName(value)
            Case "String"

                Select Case TipoBanco
                    Case "MySQL"
                        result = "'" & EscapeQuotes(value) & "'"
                    Case "Access"
                        result = "'" & EscapeQuotes(value) & "'"
                    Case "SQL"
                        result = "'" & EscapeQuotes(value) & "'"
                End Select

            Case "Boolean", "Byte", "Short", "Long"

                Select Case TipoBanco
                    Case "MySQL"
                        ' Assigning the Object to the String result converts it, so a Boolean
                        ' becomes True or False and a number becomes its digits.
                        result = value
                    Case "Access"
                        result = value
                    Case "SQL"
                        result = value
                End Select

            Case "Double", "Single", "Decimal"

                Select Case TipoBanco
                    Case "MySQL"
                        ' The number's text has only its first ';' changed to '$'.
                        result = ReplaceFirstSemicolon(value)
                    Case "Access"
                        result = ReplaceFirstSemicolon(value)
                    Case "SQL"
                        result = ReplaceFirstSemicolon(value)
                End Select


            Case "Date"

                ' A date that IsValidDateString rejects, including any before 1950, is replaced by
                ' 1 January 1900. So 3 May 1940 is written as #01/01/1900#.
                If Not IsValidDateString(CStr(value)) Then value = CDate("01/01/1900")

                Select Case TipoBanco
                    Case "MySQL"
                        result = "'" & Format(CDate(value), "MM/dd/yyyy") & "'"
                    Case "Access"
                        If IsDBNull(value) Then
                            result = "null"
                        Else
                            ' Access date literals use # delimiters with the month first, so 5
                            ' March 2020 becomes #03/05/2020#.
                            result = "#" & Format(CDate(value), "MM/dd/yyyy") & "#"
                        End If
                    Case "SQL"
                        result = "'" & Format(CDate(value), "yyyy-MM-dd") & "'"
                End Select

            Case "Integer"


                Select Case TipoBanco
                    Case "MySQL"
                        result = CStr(value)
                    Case "Access"
                        result = CStr(value)
                    Case "SQL"
                        result = CStr(value)
                End Select

        End Select

        Return result
    End Function

    ''' <summary>
    ''' Normalises the input to MM/dd/yyyy and returns True only for a date in 1950 or later whose
    ''' day fits its month. Any conversion error jumps to Sair and returns False.
    ''' </summary>
    Public Function IsValidDateString(value As String) As Boolean
        Dim x_year As Integer
        On Error GoTo Sair
        value = Format(CDate(value), "MM/dd/yyyy")

        If Len(value) > 7 Then
            If Trim(value) <> "" Then
                If IsDate(value) Then
                    If Year(CDate(value)) > 1949 Then
                        Dim x_day, x_month As Integer
                        Dim x_januaryFirst As Date, x_februaryFirst As Date

                        ' For "02/29/2024", pos is 2, so the month is "02". The second '/' is at
                        ' 6, so the day is characters 4-5 ("29") and the year is characters 7-10
                        ' ("2024").
                        Dim pos As Integer = InStr(1, value, "/", CompareMethod.Binary) - 1


                        x_month = CInt(Mid(value, 1, pos))

                        Dim pos2 = InStr(pos + 2, value, "/", CompareMethod.Binary)
                        x_day = CInt(Mid(value, pos2 - 2, 2))
                        x_year = CInt(Mid(value, pos2 + 1, 4))

                        x_januaryFirst = CDate(Format(CDate("01/01/" & x_year), "MM/dd/yyyy"))
                        x_februaryFirst = CDate(Format(CDate("02/01/" & x_year), "MM/dd/yyyy"))

                        ' Each month group sets its own day limit: 31 for long months and 30 for
                        ' short ones.
                        If x_month > 0 And x_month < 13 Then
                            Select Case x_month
                                Case 1, 3, 5, 7, 8, 10, 12
                                    If x_day < 32 And x_day > 0 Then
                                        IsValidDateString = True
                                    Else
                                        IsValidDateString = False
                                    End If

                                Case 4, 6, 9, 11
                                    If x_day < 31 And x_day > 0 Then
                                        IsValidDateString = True
                                    Else
                                        IsValidDateString = False
                                    End If

                                Case 2
                                    ' February's limit depends on this count: a count of 364
                                    ' allows days 1-28, and any other count allows 1-29. The
                                    ' January 1 to February 1 span is 31 days, so days up to 29
                                    ' pass.
                                    Dim x_days As Integer = CInt(DateDiff("d", x_januaryFirst, x_februaryFirst))
                                    If x_days = 364 Then
                                        If x_day < 29 And x_day > 0 Then
                                            IsValidDateString = True
                                        Else
                                            IsValidDateString = False
                                        End If
                                    Else
                                        If x_day < 30 And x_day > 0 Then
                                            IsValidDateString = True
                                        Else
                                            IsValidDateString = False
                                        End If
                                    End If

                            End Select
                        Else
                            IsValidDateString = False
                        End If


                    Else
                        IsValidDateString = False
                    End If
                Else
                    IsValidDateString = False
                End If


            Else
                IsValidDateString = True
            End If
            If IsValidDateString = True Then
                If x_year < 1950 Then
                    Return False
                End If
            End If
        Else
            Return False
        End If

        Return IsValidDateString
' Reached only through On Error GoTo, since every normal path returns above.
Sair:
        Return False
    End Function

    ''' <summary>
    ''' Converts value to text, with Nothing giving "". Only the first ';' is replaced by '$', the
    ''' separator GetSplitField splits on, so "1;5;2" becomes "1$5;2".
    ''' </summary>
    Public Function ReplaceFirstSemicolon(value As Object) As String
        Dim text As String
        Dim position As Integer

        text = "" & value

        position = InStr(text, ";", CompareMethod.Binary)

        If position <> 0 Then
            Mid(text, position, 1) = "$"
        End If

        Return text
    End Function

    Public Function EscapeQuotes(value As Object) As String
        Dim position, start As Integer
        Dim text As String

        ' DBNull yields an empty string rather than doubled quotes.
        If IsDBNull(value) Then Return ""

        start = 1
        text = CStr(value)

        While start <= Len(text)
            ' start = position + 2 steps past both quotes, so the inserted quote is not found again.
            ' "O'Brien" becomes "O''Brien".
            position = InStr(start, text, "'", CompareMethod.Binary)
            If position Then
                text = Left(text, position) & "'" & Right(text, Len(text) - position)
                start = position + 2
            Else
                start = Len(text) + 1
            End If
        End While

        Return text
    End Function

    ''' <summary>
    ''' fieldNumber is 1-based. For "a$b$c", fieldNumber = 3 gives "c" and fieldNumber = 4 gives "".
    ''' </summary>
    Public Function GetSplitField(text As String, fieldNumber As Integer) As String
        Dim fields() As String

        fields = Split(text, "$")

        If UBound(fields) > 0 Then

            ' fieldNumber must be at least 1 here, because 0 or less would index below the array.
            If fieldNumber - 1 > UBound(fields) Then ' Item Not Found
                Return ""
            End If

            Return fields(fieldNumber - 1)
        Else
            ' Text with no '$' counts as a single field, returned only for fieldNumber = 1 and only
            ' when it is not blank.
            If Trim(text) <> "" And fieldNumber = 1 Then
                Return text
            Else
                Return ""
            End If

        End If

    End Function

    ''' <summary>
    ''' Splits the script at every ';', so a ';' inside a string literal also splits a statement.
    ''' Each piece runs in order on one connection opened during the first pass. Under On Error
    ''' Resume Next, a failing piece is skipped and later pieces still run; one example is the empty
    ''' piece after a trailing ';'.
    ''' </summary>
    Friend Sub ExecuteScript(script As String)
        On Error Resume Next
        Dim command As SqlCommand
        Dim statements() As String = script.Split(";"c)
        Dim i As Integer
        For i = 0 To UBound(statements)
            ' Only the first iteration creates the command and opens its connection; later pieces
            ' reuse it by swapping CommandText.
            If command Is Nothing Then
                command = New SqlCommand(statements(i), CreateConnection())
                command.Connection.Open()
            End If
            command.CommandText = statements(i)
            command.ExecuteNonQuery()
        Next i
        ' Closes and disposes the script's own connection, then CloseConnections clears every
        ' pool.
        command.Connection.Close()
        command.Connection.Dispose()
        command.Connection = Nothing
        command.Dispose()
        command = Nothing
        CloseConnections()
        statements = Nothing
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Holds a connection built by CreateConnection. It is cleared as soon as it is returned, so
    ''' the caller owns the connection it gets and must close it.
    ''' </summary>
    Friend PendingConnection As SqlConnection
    Public Function CreateConnection(Optional userId As String = "", Optional userPassword As String = "", Optional timeout As Int32 = 300) As SqlConnection
        Dim connectionString As String = ""

        ' The userId and userPassword arguments are overwritten, so values callers pass have no
        ' effect. The user name is fixed here and the password comes from the Password field.
        userId = "db_user"

        userPassword = Password

        connectionString = "Data Source=" + ServerAddress + ";Initial Catalog=SampleDb;User ID=" + userId + ";Password=" + userPassword + ";"

        ' A new SqlConnection is built only when none is pending. If other code left one in
        ' PendingConnection, that one is returned with its existing connection string.
        If PendingConnection Is Nothing Then
            PendingConnection = New SqlConnection
            PendingConnection.ConnectionString = connectionString
        End If

        CreateConnection = PendingConnection
        PendingConnection = Nothing
    End Function

#End Region


End Module
End Namespace
