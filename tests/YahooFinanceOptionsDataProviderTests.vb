''' <summary>
''' Calls the provider as the host does, on copies of samples/ in one cache folder: settings
''' and expiration dates are Shared, so every test passes DataSource and sees the same folder.
''' </summary>
Public Class YahooFinanceOptionsDataProviderTests
    Private Shared ReadOnly Cache As String = Directory.CreateTempSubdirectory("renlalix-").FullName

    ''' <summary>
    ''' Each call builds a new provider, but all of them are given the same Cache folder, so
    ''' anything a provider writes there, such as expdates.txt, carries over to later providers and
    ''' later tests.
    ''' </summary>
    Private Shared Function Provider(dataSource As String) As YahooFinanceOptionsDataProvider
        Dim result As New YahooFinanceOptionsDataProvider
        result.Initialize(New Dictionary(Of String, Object) From {{"DataCacheDirectory", Cache}, {"DataSource", dataSource}})
        Return result
    End Function

    ' A copy under a new name each time, since a file is deleted at most once per process.
    Private Shared Function CopySample(name As String) As String
        ' The random prefix keeps names unique, and the sample's own name stays at the end, so a
        ' copy of "AAPL-1210.xml" still ends in "-AAPL-1210.xml".
        Dim fileName As String = Path.Combine(Cache, Path.GetRandomFileName() & "-" & name)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "samples", name), fileName)
        Return fileName
    End Function

    ''' <summary>
    ''' Quote asserts that the return value is 0 before handing back the values, so a file that
    ''' fails to parse fails the test here. The case-insensitive dictionary matches the lookups the
    ''' tests make.
    ''' </summary>
    Private Shared Function Quote(dataSource As String, sample As String, ParamArray keys As String()) As Dictionary(Of String, Object)
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Assert.Equal(0, Provider(dataSource).GetDataFromFile(keys, values, CopySample(sample)))
        Return values
    End Function

    <Fact>
    Public Sub KeyNamesMonthlyXmlOrDailyHtmlFile()
        ' The four-part form and the packed single symbol are expected to give the same month-only
        ' xml key.
        Assert.Equal("AAPL-1210.xml", Provider("xml").GetDataKey({"AAPL", "2012-10-20", "622.5", "C"}))
        Assert.Equal("AAPL-1210.xml", Provider("xml").GetDataKey({"AAPL121020C00622500"}))
        ' The test also expects "CALL" and a numeric date to be accepted in place of "C" and an
        ' ISO date.
        Assert.Equal("AAPL-1210.xml", Provider("xml").GetDataKey({"AAPL", "41202", "622.5", "CALL"}))
        Assert.Equal("AAPL-141024.htm", Provider("html").GetDataKey({"AAPL", "2014-10-24", "102", "C"}))
        Assert.Equal("AAPL-141024.htm", Provider("html").GetDataKey({"AAPL7141024C00102000"}))
        ' Pages before the cutoff date stay in the XML feed.
        Assert.Equal("AAPL-1210.xml", Provider("html").GetDataKey({"AAPL121020C00622500"}))
    End Sub

    <Fact>
    Public Sub AddressAsksForMonthlyFeedOrMiniContractPage()
        ' The xml address is expected to ask only for the year and month "2012-10", which matches
        ' the month-only key.
        Assert.Equal("http://query.yahooapis.com/v1/public/yql?q=select%20*%20from%20yahoo.finance.options%20where%20symbol%20in%20(%22AAPL%22)%20and%20expiration=%222012-10%22&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys",
                     Provider("xml").GetDataUrl({"AAPL", "2012-10-20", "622.5", "C"}))
        ' The test expects the "AAPL7" root to give a page address with "size=mini" and no date.
        Assert.Equal("http://finance.yahoo.com/q/op?s=AAPL&size=mini", Provider("html").GetDataUrl({"AAPL7", "2014-11-21", "102", "P"}))
    End Sub

    <Fact>
    Public Sub XmlQuoteHasPricesMarkChangeAndNeighbourStrikes()
        Dim values = Quote("xml", "AAPL-1210.xml", "AAPL", "2012-10-20", "622.5", "C")
        Assert.Equal(0.43, values("Last"))
        Assert.Equal(0.36, values("Bid"))
        Assert.Equal(0.43, values("Ask"))
        Assert.Equal(0.04, values("Change"))
        Assert.Equal(152, values("Volume"))
        Assert.Equal(2310, values("OpenInt"))
        ' Mark is expected to be the midpoint of bid and ask: (0.36 + 0.43) / 2 = 0.395.
        Assert.Equal(0.395, CDbl(values("Mark")), 9)
        ' The expected base is last minus change, 0.43 − 0.04 = 0.39.
        Assert.Equal(0.04 / 0.39, CDbl(values("ChangeInPercent")), 9)
        ' These are the listed strikes on either side of 622.5.
        Assert.Equal(620.0, values("Strike-1"))
        Assert.Equal(625.0, values("Strike+1"))
        Assert.False(values.ContainsKey("strikePrice"))
    End Sub

    <Fact>
    Public Sub HtmlQuoteHasPricesAndRemembersExpirationDates()
        Dim values = Quote("html", "AAPL-141024.htm", "AAPL141024C00102000")
        Assert.Equal(3.05, values("Last"))
        Assert.Equal(3.0, values("Bid"))
        Assert.Equal(3.1, values("Ask"))
        Assert.Equal(2615, values("Volume"))
        Assert.Equal(8340, values("OpenInt"))
        Assert.Equal(0.2539, CDbl(values("ImpliedVolatility")), 9)
        ' Here the midpoint is (3.0 + 3.1) / 2 = 3.05.
        Assert.Equal(3.05, CDbl(values("Mark")), 9)
        Assert.Equal(100.0, values("Strike-1"))
        Assert.Equal(105.0, values("Strike+1"))

        Assert.Equal("http://finance.yahoo.com/q/op?s=AAPL&date=1414713600", Provider("html").GetDataUrl({"AAPL", "2014-10-31", "102", "C"}))
        Assert.Contains("141031=1414713600", File.ReadAllText(Path.Combine(Cache, "expdates.txt")))
    End Sub

    <Fact>
    Public Sub UnlistedStrikeGivesNearestStrikesAndUnlistedSeriesDeletesFile()
        ' 621 falls between the listed strikes 620 and 622.5. The test expects those two strikes
        ' as the bracket and rtd_StaticValues = 1, with no prices.
        Dim values = Quote("xml", "AAPL-1210.xml", "AAPL", "2012-10-20", "621", "C")
        Assert.Equal(620.0, values("Strike-0"))
        Assert.Equal(622.5, values("Strike+0"))
        Assert.Equal(1, values("rtd_StaticValues"))
        Assert.False(values.ContainsKey("Last"))

        ' The copy's name is kept here, unlike in Quote, so the test can check afterwards that the
        ' file is gone.
        Dim fileName As String = CopySample("AAPL-141024.htm")
        Dim puts As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Assert.Equal(0, Provider("html").GetDataFromFile({"AAPL141024P00102000"}, puts, fileName))
        Assert.False(puts.ContainsKey("rtd_StaticValues"))
        Assert.False(File.Exists(fileName))
    End Sub

    <Fact>
    Public Sub KeysThatDoNotParseGiveNoKeyOrAddress()
        ' The type name must be written out because the local variable "provider" hides the Shared
        ' function Provider.
        Dim provider = YahooFinanceOptionsDataProviderTests.Provider("html")
        Dim cases As String()() = {
            New String() {}, New String() {"AAPL", "2012-10-20", "C"}, New String() {"AAPL", "2012-10-20", "622.5", "X"},
            New String() {"AAPL", "2012-10-20", "abc", "C"}, New String() {"AAPL", "20th", "622.5", "C"}, New String() {"AAPL"}}
        For Each keys As String() In cases
            Assert.Null(provider.GetDataKey(keys))
            Assert.Null(provider.GetDataUrl(keys))
        Next
    End Sub

    <Fact>
    Public Sub MissingFileFailsAndUnavailableValuesAreNothing()
        Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' This case bypasses Quote, since Quote would assert 0 rather than -1.
        Assert.Equal(-1, Provider("xml").GetDataFromFile({"AAPL121020C00622500"}, values, Path.Combine(Cache, "missing.xml")))

        Dim xml = Quote("xml", "AAPL-1210.xml", "AAPL121020C00625000")
        ' Bid and Ask that are not available are expected as keys holding Nothing, while Mark is
        ' left out entirely.
        Assert.Null(xml("Bid"))
        Assert.Null(xml("Ask"))
        Assert.False(xml.ContainsKey("Mark"))

        Dim html = Quote("html", "AAPL-141024.htm", "AAPL141024C00105000")
        Assert.Null(html("Bid"))
        Assert.Null(html("ImpliedVolatility"))
        Assert.Equal(10214, html("OpenInt"))
    End Sub
End Class
