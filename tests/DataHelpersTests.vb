Imports LegacyDataAccess

Public Class DataHelpersTests
    <Fact>
    Public Sub FormatValueQuotesStringsAndWritesNumbersAndDates()
        ' A single quote inside the text is doubled and the whole value is wrapped in single
        ' quotes, so "O'Brien's" becomes 'O''Brien''s'.
        Assert.Equal("'O''Brien''s'", DataHelpers.FormatValue("O'Brien's", False))
        Assert.Equal("1", DataHelpers.FormatValue(1, False))
        Assert.Equal("5", DataHelpers.FormatValue(5L, False))
        ' Dates are expected as month/day/year between # signs, so 25 December 2020 gives
        ' #12/25/2020#.
        Assert.Equal("#12/25/2020#", DataHelpers.FormatValue(New Date(2020, 12, 25), False))
    End Sub

    <Fact>
    Public Sub CreateConnectionUsesServerAndPasswordAndIsNewEachCall()
        ' ServerAddress and Password are shared settings, so any later test sees these values
        ' unless it sets its own.
        DataHelpers.ServerAddress = "dbhost\inst"
        DataHelpers.Password = "secret"
        Dim loPrimera = DataHelpers.CreateConnection("", "", 300)
        Dim loSegunda = DataHelpers.CreateConnection("", "", 300)
        Assert.Contains("Data Source=dbhost\inst;", loPrimera.ConnectionString)
        Assert.Contains("Password=secret;", loPrimera.ConnectionString)
        ' Each call is expected to build a new connection object rather than hand back a cached
        ' one.
        Assert.NotSame(loPrimera, loSegunda)
    End Sub
End Class
