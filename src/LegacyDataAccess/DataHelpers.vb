Imports System.Data.SqlClient

Namespace LegacyDataAccess
Module DataHelpers

#Region "Metodos Conexão"

    Friend ServerAddress As String
    Public UserName As String = ""
    Public DatabaseName As String = ""
    Public Password As String = ""

    Public Sub CloseConnections()
        ' Errors while closing are ignored so the pools are still cleared.
        On Error Resume Next
        If PendingConnection IsNot Nothing Then

            PendingConnection.Close()
            PendingConnection.Dispose()
            PendingConnection = Nothing
        End If
        ' Clears the pools for every connection string, not only this module's.
        SqlConnection.ClearAllPools()
        On Error GoTo 0
    End Sub


    Public Function FormatValue(o As Object, Optional s As Boolean = False) As String
        ' Fixed at "Access", so only the Access branches below ever run.
        Const TipoBanco As String = "Access"
        Dim x = ""

        Select Case TypeName(o)
            Case "String"

                Select Case TipoBanco
                    Case "MySQL"
                        x = "'" & EscapeQuotes(o) & "'"
                    Case "Access"
                        x = "'" & EscapeQuotes(o) & "'"
                    Case "SQL"
                        x = "'" & EscapeQuotes(o) & "'"
                End Select

            Case "Boolean", "Byte", "Short", "Long"

                Select Case TipoBanco
                    Case "MySQL"
                        x = o
                    Case "Access"
                        x = o
                    Case "SQL"
                        x = o
                End Select

            Case "Double", "Single", "Decimal"

                Select Case TipoBanco
                    Case "MySQL"
                        x = RemoveFirstQuote(o)
                    Case "Access"
                        x = RemoveFirstQuote(o)
                    Case "SQL"
                        x = RemoveFirstQuote(o)
                End Select


            Case "Date"

                ' A date that fails the check is written as 01/01/1900 instead.
                If Not IsValidDateString(CStr(o)) Then o = CDate("01/01/1900")

                Select Case TipoBanco
                    Case "MySQL"
                        x = "'" & Format(CDate(o), "MM/dd/yyyy") & "'"
                    Case "Access"
                        If IsDBNull(o) Then
                            x = "null"
                        Else
                            x = "#" & Format(CDate(o), "MM/dd/yyyy") & "#"
                        End If
                    Case "SQL"
                        x = "'" & Format(CDate(o), "yyyy-MM-dd") & "'"
                End Select

            Case "Integer"


                Select Case TipoBanco
                    Case "MySQL"
                        x = CStr(CInt(o))
                    Case "Access"
                        x = CStr(CInt(o))
                    Case "SQL"
                        x = CStr(CInt(o))
                End Select

        End Select

        ' Types not listed above, including DBNull and Nothing, produce "".
        Return x
    End Function

    Public Function IsValidDateString(o As String) As Boolean
        Dim x_year As Integer
        On Error GoTo Sair
        ' Text CDate cannot parse jumps to Sair and returns False.
        o = Format(CDate(o), "MM/dd/yyyy")

        If Len(o) > 7 Then
            If Trim(o) <> "" Then
                If IsDate(o) Then
                    ' Years before 1950 are rejected.
                    If Year(CDate(o)) > 1949 Then
                        Dim x_day, x_month As Integer
                        Dim x_today As Date, x_date As Date

                        Dim pos As Integer = InStr(1, o, "/", CompareMethod.Binary) - 1


                        x_month = CInt(Mid(o, 1, pos))

                        Dim pos2 = InStr(pos + 2, o, "/", CompareMethod.Binary)
                        x_day = CInt(Mid(o, pos2 - 2, 2))
                        x_year = CInt(Mid(o, pos2 + 1, 4))

                        x_today = CDate(Format(CDate("01/01/" & x_year), "MM/dd/yyyy"))
                        x_date = CDate(Format(CDate("02/01/" & x_year), "MM/dd/yyyy"))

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
                                    Dim x_rt4 As Integer = CInt(DateDiff("d", x_today, x_date))
                                    If x_rt4 = 364 Then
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
Sair:
        Return False
    End Function

    Public Function RemoveFirstQuote(o As Object) As String
        Dim x As String
        Dim p As Integer

        x = "" & o

        ' Replaces only the first ';' with '$'. "1;5" becomes "1$5".
        p = InStr(x, ";", CompareMethod.Binary)

        If p <> 0 Then
            Mid(x, InStr(x, ";", CompareMethod.Binary), 1) = "$"
        End If

        Return x
    End Function

    Public Function EscapeQuotes(o As Object) As String
        Dim s As String = ""
        Dim x, p As Integer
        Dim helpString As String

        ' DBNull gives "", not the text NULL.
        If IsDBNull(o) Then Return ""

        p = 1
        helpString = CStr(o)

        While p <= Len(helpString)
            ' p = x + 2 steps past both quotes, so the inserted quote is not found again.
            ' "O'Brien" becomes "O''Brien".
            x = InStr(p, helpString, "'", CompareMethod.Binary)
            If x Then
                helpString = Left(helpString, x) & "'" & Right(helpString, Len(helpString) - x)
                p = x + 2
            Else
                p = Len(helpString) + 1
            End If
        End While

        s = helpString

        Return s
    End Function

    ''' <summary>
    ''' s is 1-based. For "a$b$c", s = 3 gives "c" and s = 4 gives "".
    ''' </summary>
    Public Function GetSplitField(o As String, s As Integer) As String
        Dim x() As String

        x = Split(o, "$")

        If UBound(x) > 0 Then

            If s - 1 > UBound(x) Then ' Item Not Found
                Return ""
            End If

            Return x(s - 1)
        Else
            ' Text with no '$' counts as a single field, returned only for s = 1 and only when it
            ' is not blank.
            If Trim(o) <> "" And s = 1 Then
                Return o
            Else
                Return ""
            End If

        End If

    End Function

    ''' <summary>
    ''' Runs each ';'-separated part as its own statement over one shared connection. A ';' inside a
    ''' quoted literal also splits the text.
    ''' </summary>
    Friend Sub ExecuteScript(o As String)
        ' A failing statement is skipped and the rest still run, and no error reaches the caller.
        ' A trailing ';' yields an empty statement whose error is dropped the same way.
        On Error Resume Next
        Dim v As SqlCommand
        Dim statusCommands() As String = o.Split(";"c)
        Dim i As Integer
        For i = 0 To UBound(statusCommands)
            ' The connection is opened once, on the first statement, and reused for the others.
            If v Is Nothing Then
                v = New SqlCommand(statusCommands(i), CreateConnection())
                v.Connection.Open()
            End If
            v.CommandText = statusCommands(i)
            v.ExecuteNonQuery()
        Next i
        v.Connection.Close()
        v.Connection.Dispose()
        v.Connection = Nothing
        v.Dispose()
        v = Nothing
        ' Also clears the connection pools, so no pooled connection outlives the script.
        CloseConnections()
        statusCommands = Nothing
        On Error GoTo 0
    End Sub


    Friend PendingConnection As SqlConnection
    ''' <summary>
    ''' Each call returns a new, unopened connection, which the caller must open and dispose. The
    ''' login is always db_user with the stored Password, whatever arguments are passed.
    ''' </summary>
    Public Function CreateConnection(Optional o As String = "", Optional s As String = "", Optional x As Int32 = 300) As SqlConnection
        Dim connectionString As String = ""

        o = "db_user"

        s = Password

        connectionString = "Data Source=" + ServerAddress + ";Initial Catalog=SampleDb;User ID=" + o + ";Password=" + s + ";"

        If PendingConnection Is Nothing Then
            PendingConnection = New SqlConnection
            PendingConnection.ConnectionString = connectionString
        End If

        CreateConnection = PendingConnection
        ' Clearing the field means the next call builds a fresh connection instead of handing this
        ' one out again.
        PendingConnection = Nothing
    End Function

#End Region


End Module
End Namespace
