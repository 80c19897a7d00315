Imports System.Globalization
Imports System.Threading

Public Class FormattingTests

    Public Sub New()
        ' xUnit creates a new instance for every test, so each test starts in en-US: dates read
        ' month first (3/2/2020 is March 2) and currency shows $.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
    End Sub

    <Fact>
    Public Sub NullIntNullStringAndNullDdlTurnEmptyValuesToNothing()
        ' A negative number becomes 0.
        Assert.Equal(0, Formatting.NullInt(-3))
        Assert.Equal(4, Formatting.NullInt(4))
        Assert.Null(Formatting.NullString(""))
        Assert.Equal("n", Formatting.NullString("", "n"))
        Assert.Equal("a", Formatting.NullString("a", "n"))
        Dim ddl As New DropDownList
        ddl.Items.Add(New ListItem("", "0"))
        ddl.Items.Add(New ListItem("Ohio", "5"))
        ddl.Items.Add(New ListItem("Utah", "x"))
        ' Nothing is selected yet, so the first item counts as selected; its value "0" is treated
        ' as empty, giving Nothing or the given default.
        Assert.Null(Formatting.NullDdl(ddl))
        Assert.Equal("-1", Formatting.NullDdl(ddl, "-1"))
        ddl.SelectedIndex = 1
        Assert.Equal("5", Formatting.NullDdl(ddl))
        Assert.Equal("5", Formatting.NullDdl(ddl, "-1"))
        ddl.SelectedIndex = 2
        ' The non-numeric value "x" also gives the default.
        Assert.Equal("-1", Formatting.NullDdl(ddl, "-1"))
    End Sub

    <Fact>
    Public Sub NullDateAndFormatDateReplaceWhatIsNotADate()
        Assert.Equal(New DateTime(1900, 1, 1), Formatting.NullDate("soon"))
        ' A text that is not a date gives 1900-01-01, and the days argument is not added to it.
        Assert.Equal(New DateTime(1900, 1, 1), Formatting.NullDate("soon", 2))
        ' The second argument adds days: March 2 plus 2 gives March 4.
        Assert.Equal(New DateTime(2020, 3, 4), Formatting.NullDate("3/2/2020", 2))
        Assert.Equal("Mar 2, 2020 1:05 PM", Formatting.FormatDate("3/2/2020 13:05", "-"))
        Assert.Equal("2020-03-02", Formatting.FormatDate("3/2/2020", "-", "yyyy-MM-dd"))
        ' 1900-01-01, the empty date, shows the placeholder just as a non-date does.
        Assert.Equal("-", Formatting.FormatDate("1/1/1900", "-"))
        Assert.Equal("-", Formatting.FormatDate("soon", "-"))
    End Sub

    <Fact>
    Public Sub TruncateCutsAtAWordBoundary()
        ' Cutting at 12 gives "The quick br", which is trimmed back to the last space before "..."
        ' is added.
        Assert.Equal("The quick...", Formatting.Truncate("The quick brown fox", 12))
        Assert.Equal("The quick...", Formatting.Truncate("The quick brown fox", 9))
        ' With no space to go back to, the cut is hard, at 10 characters.
        Assert.Equal("Thequickbr...", Formatting.Truncate("Thequickbrown", 10))
        Assert.Equal("short", Formatting.Truncate("short", 10))
    End Sub

    <Fact>
    Public Sub ConvertEmptyReplacesAnEmptyValue()
        Dim f As New Formatting
        ' ConvertEmpty is an instance method; without a replacement it gives "N/A".
        Assert.Equal("N/A", f.ConvertEmpty(Nothing))
        Assert.Equal("none", f.ConvertEmpty("", "none"))
        Assert.Equal("x", f.ConvertEmpty("x"))
    End Sub

    <Fact>
    Public Sub FormatCurrencyShowsDollarsOrZero()
        Assert.Equal("$1,234.50", Formatting.FormatCurrency("1234.5"))
        Assert.Equal("$0.00", Formatting.FormatCurrency("abc"))
    End Sub

    <Fact>
    Public Sub IsValidQuerystringNeedsANumericValue()
        ' IsValidQuerystring reads HttpContext.Current, so the test sets a context with its own
        ' query and clears it in Finally, so no other test sees it.
        HttpContext.Current = New HttpContext(New HttpRequest("Default.aspx", "http://localhost/Default.aspx", "id=5&name=x"), New HttpResponse(New StringWriter))
        Try
            Assert.True(Formatting.IsValidQuerystring("id"))
            Assert.False(Formatting.IsValidQuerystring("name"))
            Assert.False(Formatting.IsValidQuerystring("page"))
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub ConvertToAlphNumKeepsLettersDigitsDashAndUnderscore()
        ' A space becomes "_" by default and "!" is dropped; the second call replaces spaces with
        ' "+" and drops ".".
        Assert.Equal("Acme-Co_2", Formatting.ConvertToAlphNum("Acme-Co 2!"))
        Assert.Equal("a+b", Formatting.ConvertToAlphNum("a b.", "+"))
    End Sub

End Class
