' Turns option keys into cache file names and Yahoo Finance request URLs, then reads one option's
' quote from a cached XML or HTML chain file into a values dictionary. GetParameters normalizes
' either a single option code or four separate keys into symbol, expiration, strike and type, and
' every public method starts with it. GetDataFromFile finds the option code in the file text,
' hands the matching XML element or HTML table row to GetXMLData or GetHTMLData, and
' FindNeighborStrikes adds the adjacent listed strikes. HTML pages also feed a shared table of
' expiration dates, persisted to expdates.txt, which GetDataUrl uses to add a date parameter to
' HTML URLs. All state is Shared, so every instance sees the same settings, date table and
' deleted-file set.
Imports System.Text
Imports System.IO
Imports System.Globalization
Imports System.Xml

''' <summary>
''' Realtime options prices from Yahoo Finance
''' </summary>
''' <remarks></remarks>
Public Class YahooFinanceOptionsDataProvider
    Implements IDataProvider2

    ''' <summary>
    ''' Only XML element names listed here are stored by AddValue, and the type name picks the
    ''' conversion; lookups ignore case.
    ''' </summary>
    Private Shared ColumnTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"strikePrice", "Double"}, {"lastPrice", "Double"}, {"change", "Double"}, {"bid", "Double"}, {"ask", "Double"}, {"vol", "Integer"}, {"openInt", "Integer"}}
    ''' <summary>
    ''' XML element names copied to the names the HTML path uses, so both sources give "Strike",
    ''' "Last" and "Volume".
    ''' </summary>
    Private Shared ColumnSynonyms As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {{"strikePrice", "Strike"}, {"lastPrice", "Last"}, {"vol", "Volume"}}
    ''' <summary>
    ''' Set by Initialize; LoadExpirationDates falls back to it when no expiration-date file name is
    ''' set yet.
    ''' </summary>
    Private Shared DataCacheDirectory As String
    ''' <summary>
    ''' UseHTML is true only when DataSource equals "html", ignoring case; together with the
    ''' expiration cutoff it chooses between HTML and XML files and URLs.
    ''' </summary>
    Private Shared DataSource As String
    Private Shared UseHTML As Boolean

    ''' <summary>
    ''' Remembers data files already deleted for lacking the requested option, so each file is
    ''' deleted at most once per process.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Serializes reads and writes of the expiration-date file.
    ''' </summary>
    Private Shared CriticalLock As New Object

    ''' <summary>
    ''' Outputs are left untouched unless parsing succeeds far enough; symb is assigned last in the
    ''' four-key branch, so callers treat an empty symb as failure.
    ''' </summary>
    Friend Shared Sub GetParameters(keys As IList(Of String), ByRef optionCode As String, ByRef symb As String, ByRef exp As DateTime, ByRef strike As Double, ByRef optionType As String)
        ' A single key is a full option code such as "AAPL121020C00622500".
        If keys.Count = 1 Then
            optionCode = keys(0)
            ParseOptionCode(optionCode, symb, exp, strike, optionType)
            Return
        End If

        ' Four keys are symbol, expiration, strike and type; any other count leaves everything
        ' unset.
        If keys.Count <> 4 Then Return

        Dim oaDate As Double = 0.0
        ' Tries the text formats first; a plain number such as "41202" falls through to the OLE
        ' Automation date branch.
        If Not DateTime.TryParseExact(keys(1), {"yyyy-MM-dd", "yyMMdd", "MMMdd,yy", "MMMdd\'yy"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, exp) Then
            If Not Double.TryParse(keys(1), NumberStyles.Float, CultureInfo.InvariantCulture, oaDate) Then Return
            exp = DateTime.FromOADate(oaDate)
        End If

        ' "C"/"CALL" and "P"/"PUT" are accepted in any case; anything else aborts before symb is
        ' set.
        If String.Equals(keys(3), "C", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(keys(3), "CALL", StringComparison.OrdinalIgnoreCase) Then
            optionType = "CALL"
        ElseIf String.Equals(keys(3), "P", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(keys(3), "PUT", StringComparison.OrdinalIgnoreCase) Then
            optionType = "PUT"
        Else
            Return
        End If

        If Double.TryParse(keys(2), NumberStyles.Float, CultureInfo.InvariantCulture, strike) Then
            symb = keys(0)
            ' Rebuilds the code so both input forms yield the same option code.
            optionCode = GetYahooOptionCode(symb, exp, strike, optionType)
        End If
    End Sub

    ''' <summary>
    ''' Trace for "AAPL121020C00622500": the first '1' or '2' is at 4, the next 'C' or 'P' after it
    ''' at 10, date "121020", strike "00622500" of length 8 gives 622.5, symbol "AAPL". Outputs
    ''' assigned before a failed step keep their values.
    ''' </summary>
    Friend Shared Sub ParseOptionCode(optionCode As String, ByRef symb As String, ByRef exp As DateTime, ByRef strike As Double, ByRef optionType As String)
        If String.IsNullOrEmpty(optionCode) Then Return

        ' The first '1' or '2' marks where the yyMMdd date can start, so a 'C' or 'P' inside the
        ' symbol before it is skipped.
        Dim index As Integer = optionCode.IndexOfAny({"1"c, "2"c})
        If index < 0 Then Return

        index = optionCode.IndexOfAny({"C"c, "P"c}, index)
        ' At least six date digits plus a one-character symbol must precede the type letter; a
        ' missing letter gives -1 and also returns here.
        If index < 7 Then Return

        If optionCode.Substring(index, 1) = "C" Then
            optionType = "CALL"
        Else
            optionType = "PUT"
        End If

        If Not DateTime.TryParseExact(optionCode.Substring(index - 6, 6), "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, exp) Then Return

        If Not Double.TryParse(optionCode.Substring(index + 1), NumberStyles.AllowLeadingWhite, CultureInfo.InvariantCulture, strike) Then Return

        ' The digit count sets the implied decimals: eight digits are thousandths, seven
        ' hundredths, six tenths; other lengths keep the parsed value.
        Select Case optionCode.Substring(index + 1).Length
            Case 8
                strike = strike / 1000.0
            Case 7
                strike = strike / 100.0
            Case 6
                strike = strike / 10.0
        End Select

        symb = optionCode.Substring(0, index - 6)
        ' A leading "." is stripped unless it is the whole symbol.
        If symb.Length > 1 AndAlso symb.StartsWith(".", StringComparison.Ordinal) Then
            symb = symb.Substring(1)
        End If
    End Sub

    ''' <summary>
    ''' Example: "aapl", yyMMdd 121020, 622.5, "call" gives "AAPL121020C00622500"; the strike times
    ''' 1000 is padded to eight digits, the form FindNeighborStrikes compares as text.
    ''' </summary>
    Friend Shared Function GetYahooOptionCode(symb As String, exp As DateTime, strike As Double, optionType As String) As String
        Return symb.ToUpperInvariant & exp.ToString("yyMMdd", CultureInfo.InvariantCulture) & optionType.Substring(0, 1).ToUpperInvariant & (strike * 1000.0).ToString("00000000", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Drops one trailing "7" or "1", so "AAPL7" and "AAPL" share a cache file.
    ''' </summary>
    Friend Shared Function GetStockSymb(symb As String) As String
        If String.IsNullOrEmpty(symb) Then Return symb

        If symb.EndsWith("7", StringComparison.Ordinal) OrElse symb.EndsWith("1", StringComparison.Ordinal) Then
            Return symb.Substring(0, symb.Length - 1)
        End If

        Return symb
    End Function

    ''' <summary>
    ''' Returns Nothing for "N/A" or "NaN", a Double when the text parses, and otherwise the raw
    ''' string, so callers must check the type.
    ''' </summary>
    Friend Shared Function GetDouble(value As String) As Object
        Dim result As Double = 0.0
        If String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) Then Return Nothing

        If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result

        Return value
    End Function

    ''' <summary>
    ''' "9.16%" becomes 0.0916; empty, "N/A" and "NaN" give Nothing, and unparseable text is
    ''' returned as is.
    ''' </summary>
    Friend Shared Function GetPercent(value As String) As Object
        Dim result As Double = 0.0
        If String.IsNullOrEmpty(value) Then Return Nothing

        If String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) Then Return Nothing

        If Double.TryParse(value.Replace("%", ""), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result / 100.0

        Return value
    End Function

    ''' <summary>
    ''' Accepts sign, surrounding spaces and thousands separators, so "1,234" gives 1234.
    ''' </summary>
    Friend Shared Function GetInteger(value As String) As Object
        Dim result As Integer = 0
        If Integer.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) Then Return result

        If String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) Then Return Nothing

        Return value
    End Function

    Private Shared _ExpDateFileName As String
    Public Shared Property ExpDateFileName() As String
        Get
            Return _ExpDateFileName
        End Get
        Set(ByVal value As String)
            _ExpDateFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Keys absent from settings leave the current shared values in place.
    ''' </summary>
    Public Sub Initialize(ByVal settings As IDictionary(Of String, Object)) Implements IDataProvider2.Initialize
        If settings.ContainsKey("DataCacheDirectory") Then
            DataCacheDirectory = CStr(settings("DataCacheDirectory"))
        End If
        If settings.ContainsKey("DataSource") Then
            DataSource = CStr(settings("DataSource"))
            UseHTML = String.Equals(DataSource, "html", StringComparison.OrdinalIgnoreCase)
        End If
    End Sub

    ''' <summary>
    ''' Returns the cache file name, or Nothing when the keys do not parse.
    ''' </summary>
    Public Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider.GetDataKey
        If keys Is Nothing OrElse keys.Count = 0 Then Return Nothing

        Dim optionCode As String = Nothing
        Dim symb As String = Nothing
        Dim exp As DateTime = Nothing
        Dim strike As Double = 0.0
        Dim optionType As String = Nothing

        GetParameters(keys, optionCode, symb, exp, strike, optionType)

        If String.IsNullOrEmpty(symb) Then Return Nothing

        ' HTML applies only to expirations after a fixed cutoff and only when the html data source
        ' is configured.
        Dim useHtmlSource As Boolean = (exp > New DateTime(2014, 10, 23) AndAlso YahooFinanceOptionsDataProvider.UseHTML)

        If useHtmlSource Then
            ' HTML pages are cached per expiration day, e.g. "AAPL-121020.htm", while XML is
            ' cached per month, e.g. "AAPL-1210.xml", so all options of one month share an XML
            ' file.
            Return GetStockSymb(symb) & "-" & exp.ToString("yyMMdd", CultureInfo.InvariantCulture) & ".htm"
        Else
            Return GetStockSymb(symb) & "-" & exp.ToString("yyMM", CultureInfo.InvariantCulture) & ".xml"
        End If

    End Function

    Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 Then Return Nothing

        Dim optionCode As String = Nothing
        Dim symb As String = Nothing
        Dim exp As DateTime = Nothing
        Dim strike As Double = 0.0
        Dim optionType As String = Nothing

        GetParameters(keys, optionCode, symb, exp, strike, optionType)

        If String.IsNullOrEmpty(symb) Then Return Nothing

        Dim stockSymb As String
        ' Unlike GetStockSymb, only a trailing "7" is removed here, and only from symbols longer
        ' than one character.
        If symb.Length > 1 AndAlso symb.EndsWith("7", System.StringComparison.Ordinal) Then
            stockSymb = symb.Substring(0, symb.Length - 1)
        Else
            stockSymb = symb
        End If

        Dim useHtmlSource As Boolean = (exp > New DateTime(2014, 10, 23) AndAlso YahooFinanceOptionsDataProvider.UseHTML)

        If Not useHtmlSource Then
            Return String.Format(CultureInfo.InvariantCulture, "http://query.yahooapis.com/v1/public/yql?q=select%20*%20from%20yahoo.finance.options%20where%20symbol%20in%20(%22{0}%22)%20and%20expiration=%22{1}%22&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys", stockSymb, exp.ToString("yyyy-MM", CultureInfo.InvariantCulture))
        Else
            Dim b As New StringBuilder("http://finance.yahoo.com/q/op?s=")
            b.Append(stockSymb)
            If symb.Length > 1 AndAlso symb.EndsWith("7", System.StringComparison.Ordinal) Then b.Append("&size=mini")
            Dim expDate As String = Nothing
            ' Loads the shared date table on demand; the date parameter is added only when an HTML
            ' page has already supplied an entry for this yyMMdd expiration.
            If Not ExpDatesLoaded Then
                LoadExpirationDates()
            End If
            If ExpDates.TryGetValue(exp.ToString("yyMMdd", CultureInfo.InvariantCulture), expDate) Then
                b.Append("&date=")
                b.Append(expDate)
            End If
            Return b.ToString
        End If

    End Function

    ''' <summary>
    ''' Returns 0 after parsing, also when the keys have no symbol or the option is absent, and -1
    ''' for bad arguments or a caught I/O, operation or format exception.
    ''' </summary>
    Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider.GetDataFromFile
        If keys Is Nothing OrElse keys.Count = 0 Then Return -1
        If values Is Nothing Then Return -1
        If String.IsNullOrEmpty(fileName) Then Return -1
        Try

            Dim optionCode As String = Nothing
            Dim symb As String = Nothing
            Dim exp As DateTime = Nothing
            Dim strike As Double = 0.0
            Dim optionType As String = Nothing

            GetParameters(keys, optionCode, symb, exp, strike, optionType)

            If String.IsNullOrEmpty(symb) Then Return 0 ' Nothing to parse

            Dim text As String = File.ReadAllText(fileName) ' IO exceptions
            ' Any file not starting with an XML declaration is treated as an HTML page.
            Dim isHTML = Not text.StartsWith("<?xml", StringComparison.Ordinal)

            If isHTML Then
                ' Harvests the page's expiration list before the option lookup, so dates are
                ' collected even when the option is missing.
                SaveExpirationDates(text, fileName)
            End If

            Dim yahooOptionCode As String = GetYahooOptionCode(symb, exp, strike, optionType)

            ' These identifying fields are filled from the keys alone, before the file text is
            ' searched.
            values("OptionSymbol") = symb
            values("OptionCode") = yahooOptionCode
            ' Uses the non-short-circuit Or; both tests run, and a trailing "7" or "1" is dropped
            ' as in GetStockSymb.
            values("Symbol") = If(symb.EndsWith("7", System.StringComparison.Ordinal) Or symb.EndsWith("1", System.StringComparison.Ordinal), symb.Substring(0, symb.Length - 1), symb)
            values("Exp") = exp
            values("ExpDate") = exp
            values("Strike") = strike
            values("Type") = optionType

            Dim index As Integer = text.IndexOf(yahooOptionCode, StringComparison.Ordinal)
            If index < 0 Then

                ' Searches the whole file, since there is no matching row or element to narrow the
                ' range.
                FindNeighborStrikes(text, If(isHTML, ">", " symbol="""), yahooOptionCode, values)

                ' If neighbor strikes exist the file is valid and only this strike is unlisted, so
                ' the static fields are flagged and the file is kept.
                If values.ContainsKey("Strike-0") OrElse values.ContainsKey("Strike+0") Then
                    values("rtd_StaticValues") = 1
                Else
                    ' No strikes for this symbol, date and type exist, so the file is deleted; a
                    ' failed delete is ignored and retried on a later call.
                    If Not DeletedDataFiles.Contains(fileName) Then
                        Try
                            File.Delete(fileName)
                            DeletedDataFiles.Add(fileName)
                        Catch ex As Exception

                        End Try
                    End If
                End If
                Return 0
            End If

            If isHTML Then
                GetHTMLData(text, index, yahooOptionCode, values)
            Else
                GetXMLData(text, index, yahooOptionCode, values)
            End If

            ' Mark is the midpoint of bid and ask, set only when both are Doubles; "N/A" entries
            ' hold Nothing and are skipped.
            If values.ContainsKey("bid") AndAlso values.ContainsKey("ask") AndAlso TypeOf (values("bid")) Is Double AndAlso TypeOf (values("ask")) Is Double Then
                values("Mark") = (CDbl(values("bid")) + CDbl(values("ask"))) / 2
            End If

            If values.ContainsKey("Last") AndAlso values.ContainsKey("Change") AndAlso TypeOf (values("Last")) Is Double AndAlso TypeOf (values("Change")) Is Double Then
                ' Example: Last 0.43 and Change 0.04 give a previous price of 0.39 and
                ' ChangeInPercent of about 0.1026; a zero previous price leaves both percent keys
                ' unset.
                Dim prevVal As Double = CDbl(values("Last")) - CDbl(values("Change"))
                If prevVal <> 0 Then
                    values("ChangeInPercent") = CDbl(values("Change")) / prevVal
                    values("PercentChange") = values("ChangeInPercent")
                End If
            End If
            Return 0
        Catch ex As FileNotFoundException
        Catch ex As DirectoryNotFoundException
        Catch ex As IOException
        Catch ex As InvalidOperationException
        Catch ex As NotSupportedException
        End Try
        Return -1

    End Function

    ''' <summary>
    ''' The code sits inside the option element's opening tag, so the last '&lt;' before it starts
    ''' that element.
    ''' </summary>
    Private Sub GetXMLData(text As String, index As Integer, optionCode As String, values As IDictionary(Of String, Object))

        index = text.Substring(0, index).LastIndexOf("<"c)

        ' Takes the element through its closing tag so it parses as one standalone XML fragment.
        Dim optionContents As String = text.Substring(index, text.IndexOf("</option>", index, StringComparison.Ordinal) - index + "</option>".Length)

        GetValues(optionContents, values)

        If values.Count > 0 Then
            ' Copies each synonym, then removes the three originals, so callers see only the
            ' HTML-style names.
            For Each name As String In ColumnSynonyms.Keys
                If values.ContainsKey(name) Then
                    values(ColumnSynonyms(name)) = values(name)
                End If
            Next
            values.Remove("strikePrice")
            values.Remove("vol")
            values.Remove("lastPrice")
        End If

        ' Widens the search window to the previous and next option elements, which is enough to
        ' find the adjacent strikes.
        Dim optionStart As Integer = text.Substring(0, index).LastIndexOf("<option ", StringComparison.Ordinal)
        Dim optionEnd As Integer = text.IndexOf("</option>", index + optionContents.Length + 1, StringComparison.Ordinal) + "</option>".Length

        If optionStart < 0 Then optionStart = index
        ' When no later element exists IndexOf returns -1, and -1 plus the 9 characters of the
        ' closing tag gives 8, hence the test against 10; the window then ends with the current
        ' element.
        If optionEnd < 10 Then optionEnd = index + optionContents.Length

        FindNeighborStrikes(text.Substring(optionStart, optionEnd - optionStart), " symbol=""", optionCode, values)

    End Sub

    ''' <summary>
    ''' The code is in the row's first cell, so the last "&lt;tr" before it starts the row.
    ''' </summary>
    Private Sub GetHTMLData(text As String, index As Integer, optionCode As String, values As IDictionary(Of String, Object))

        index = text.Substring(0, index).LastIndexOf("<tr", StringComparison.Ordinal)

        Dim optionContents As String = text.Substring(index, text.IndexOf("</tr>", index, StringComparison.Ordinal) - index + "</tr>".Length)

        Dim optionData As New List(Of String)
        ExtractHtmlRowValues(optionContents, optionData)

        ' Cell order follows the sample rows: 0 code, 1 strike, 2 last, 3 bid, 4 ask, 5 change, 6
        ' change percent, 7 volume, 8 open interest, 9 implied volatility; rows with fewer than
        ' ten cells set none of these.
        If optionData.Count > 9 Then
            values("Last") = GetDouble(optionData(2))
            values("Bid") = GetDouble(optionData(3))
            values("Ask") = GetDouble(optionData(4))
            values("Change") = GetDouble(optionData(5))
            values("Volume") = GetInteger(optionData(7))
            values("OpenInt") = GetInteger(optionData(8))
            values("ImpliedVolatility") = GetPercent(optionData(9))
        End If

        ' Window of the previous, current and next rows; a missing next row gives -1 + 5 = 4,
        ' below 10, so the window stops at the current row.
        Dim optionStart As Integer = text.Substring(0, index).LastIndexOf("<tr", StringComparison.Ordinal)
        Dim optionEnd As Integer = text.IndexOf("</tr>", index + optionContents.Length + 1, StringComparison.Ordinal) + "</tr>".Length

        If optionStart < 0 Then optionStart = index
        If optionEnd < 10 Then optionEnd = index + optionContents.Length

        FindNeighborStrikes(text.Substring(optionStart, optionEnd - optionStart), ">", optionCode, values)

    End Sub

    ''' <summary>
    ''' Fills Strike-1 and Strike+1 with the nearest listed strikes below and above, and
    ''' Strike-0/Strike+0 with the exact strike when listed, else with those neighbors. Example:
    ''' asking for 621 with 620 and 622.5 listed gives Strike-0 = 620 and Strike+0 = 622.5.
    ''' </summary>
    Friend Shared Sub FindNeighborStrikes(text As String, searchBase As String, optionCode As String, values As IDictionary(Of String, Object))
        Dim optionCodeBase As String = GetOptionCodeBase(optionCode)
        If String.IsNullOrEmpty(optionCodeBase) Then Return

        ' The prefix (">" for HTML cell text, " symbol=""" for XML attributes) restricts matches
        ' to where a code starts, not to link targets.
        Dim baseEntry As String = searchBase & optionCodeBase
        Dim exactEntry As String = searchBase & optionCode
        Dim optionCodeLength As Integer = exactEntry.Length

        Dim index As Integer = text.IndexOf(baseEntry, StringComparison.Ordinal)
        Dim lowerIndex As Integer = -1
        Dim exactIndex As Integer = -1
        Dim higherIndex As Integer = -1
        Do While index >= 0
            ' Each entry is cut to the exact entry's length, so only the eight strike digits
            ' differ between candidates.
            Dim entry As String = text.Substring(index, optionCodeLength)

            ' The strike part is eight zero-padded digits, so plain string order matches
            ' numeric order: "AAPL121020C00620000" sorts before "AAPL121020C00622500".
            ' lowerIndex ends as the last lower entry, and the first higher entry ends the scan.
            If entry < exactEntry Then
                lowerIndex = index
            ElseIf entry > exactEntry Then
                higherIndex = index
                Exit Do
            Else
                exactIndex = index
            End If
            index = text.IndexOf(baseEntry, index + 1, StringComparison.Ordinal)
        Loop

        If lowerIndex >= 0 Then
            ' The strike digits follow the base, with the same count as in the requested code.
            values("Strike-1") = GetOptionStrike(text.Substring(lowerIndex + baseEntry.Length, optionCode.Length - optionCodeBase.Length))
            values("Strike-0") = values("Strike-1")
        End If

        If higherIndex >= 0 Then
            values("Strike+1") = GetOptionStrike(text.Substring(higherIndex + baseEntry.Length, optionCode.Length - optionCodeBase.Length))
            values("Strike+0") = values("Strike+1")
        End If

        ' Runs last, so an exact match overrides the neighbor values set above.
        If exactIndex >= 0 Then
            values("Strike-0") = GetOptionStrike(text.Substring(exactIndex + baseEntry.Length, optionCode.Length - optionCodeBase.Length))
            values("Strike+0") = values("Strike-0")
        End If

    End Sub

    ''' <summary>
    ''' Same scan as ParseOptionCode; "AAPL121020C00622500" gives "AAPL121020C", or Nothing when no
    ''' type letter follows a '1' or '2' at position 7 or later.
    ''' </summary>
    Friend Shared Function GetOptionCodeBase(optionCode As String) As String
        If String.IsNullOrEmpty(optionCode) Then Return Nothing

        Dim index As Integer = optionCode.IndexOfAny({"1"c, "2"c})
        If index < 0 Then Return Nothing

        index = optionCode.IndexOfAny({"C"c, "P"c}, index)
        If index < 7 Then Return Nothing

        Return optionCode.Substring(0, index + 1).ToUpperInvariant
    End Function

    Friend Shared Function GetOptionStrike(value As String) As Double
        Dim strike As Double

        ' Text that does not parse gives 0.0.
        If Not Double.TryParse(value, strike) Then Return 0.0

        ' Only digit-only text is scaled, e.g. "00622500" gives 622.5; text with a decimal point
        ' is returned as parsed.
        If value.IndexOf("."c) < 0 Then
            Select Case value.Length
                Case 8
                    strike = strike / 1000.0
                Case 7
                    strike = strike / 100.0
                Case 6
                    strike = strike / 10.0
            End Select
        End If

        Return strike

    End Function

    Friend Shared Sub ExtractHtmlRowValues(s As String, values As IList(Of String))
        '<tr bgcolor="#ffffff" height="63" valign="middle" align="center">
        '<td><a target=_blank href="/q?s=AAPL121020C00622500">AAPL121020C00622500</a></td>
        '<td><a target=_blank href="/q/op?s=AAPL+Option+Chain&k=622.5">622.50</a></td>
        '<td><b>0.43</b></td>
        '<td>0.36</td>
        '<td>0.43</td>
        '<td class="pos_chg">+0.04</td>
        '<td class="pos_chg_pct">+9.16%</td>
        '<td>1</td>
        '<td>2</td>
        '<td class="details-info">0.00%</td>
        '</tr>
        '<tr bgcolor="#ffffcc" height="63" valign="middle" align="center">
        '<td><a target=_blank href="/q?s=AAPL121020P00622500">AAPL121020P00622500</a></td>
        '<td><a target=_blank href="/q/op?s=AAPL+Option+Chain&k=622.5">622.50</a></td>
        '<td><b>543.80</b></td>
        '<td>0.00</td>
        '<td>0.43</td>
        '<td class="neg_chg">-0.90</td>
        '<td class="neg_chg_pct">-1.63%</td>
        '<td>1</td>
        '<td>40</td>
        '<td class="details-info">0.00%</td>
        '</tr>

        Dim index As Integer = s.IndexOf("<"c)
        ' Holds the position of the last '>', so text between a tag's end and the next '<' is a
        ' cell's content.
        Dim previousIndex As Integer = index - 1

        Do While index >= 0
            ' Content is appended to the newest cell, so text spread over nested tags such as
            ' "<b>0.43</b>" joins into "0.43"; text before the first cell is dropped when the list
            ' starts empty.
            If index > previousIndex + 1 AndAlso values.Count > 0 Then
                values(values.Count - 1) = values(values.Count - 1) & s.Substring(previousIndex + 1, index - previousIndex - 1).Trim()
            End If
            ' Each opening cell tag starts a new empty entry, so empty cells still keep their
            ' column position.
            If s.Substring(index, 3) = "<td" Then
                values.Add(String.Empty)
            End If
            ' Stops at the row's end, so only one row is read.
            If s.Substring(index, 4) = "</tr" Then
                Exit Do
            End If
            previousIndex = s.IndexOf(">"c, index + 1)
            index = s.IndexOf("<"c, previousIndex + 1)
        Loop
    End Sub

    Private Shared Sub GetValues(text As String, values As IDictionary(Of String, Object))
        ' Closing the XML reader also closes the string reader; the string reader is closed
        ' directly only when the XML reader was never created.
        Dim reader As XmlTextReader = Nothing

        Dim responseReader As StringReader = Nothing 'This handmade reader should only be closed when reader is NOT initialized
        Try
            responseReader = New StringReader(text)
            reader = New XmlTextReader(responseReader)
            ' With no resolver, external entities and DTDs are not fetched while parsing.
            reader.XmlResolver = Nothing
            GetValues(reader, values)
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            Else
                If responseReader IsNot Nothing Then
                    responseReader.Close()
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Text is assigned to the most recent element name; attributes are not read, and empty
    ''' elements store Nothing.
    ''' </summary>
    Private Shared Sub GetValues(reader As XmlTextReader, values As IDictionary(Of String, Object))
        Dim propertyName As String = Nothing

        Do While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    propertyName = reader.Name
                    If reader.IsEmptyElement Then
                        AddValue(values, propertyName, Nothing)
                    End If
                Case XmlNodeType.Text
                    AddValue(values, propertyName, reader.Value)
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Names missing from ColumnTypes are ignored; conversion errors store Nothing instead of
    ''' failing, e.g. vol "1,234" makes XmlConvert.ToInt32 throw FormatException.
    ''' </summary>
    Private Shared Sub AddValue(values As IDictionary(Of String, Object), name As String, value As String)
        Dim typeName As String = Nothing
        Dim result As Object = Nothing
        Try
            If ColumnTypes.TryGetValue(name, typeName) Then
                If String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) Then
                    result = Nothing
                ElseIf value IsNot Nothing Then
                    Select Case typeName
                        Case "String"
                            result = value
                        Case "Integer"
                            result = XmlConvert.ToInt32(value)
                        Case "Double"
                            result = XmlConvert.ToDouble(value)
                        Case "Percent"
                            result = XmlConvert.ToDouble(value.Replace("%", "")) / 100.0
                        Case "DateTime"
                            result = XmlConvert.ToDateTime(value, "M/d/yyyy")
                        Case "DateTimeSQL"
                            result = XmlConvert.ToDateTime(value, "yyyy-MM-dd")
                        Case "TimeSpan"
                            result = DateTime.MinValue.Date.Add(XmlConvert.ToDateTime(value, "h:mmtt").TimeOfDay)
                        Case Else
                            result = value
                    End Select
                Else
                    ' An element without text stores an empty string for String columns and
                    ' Nothing for the rest.
                    If typeName = "String" Then
                        result = String.Empty
                    Else
                        result = Nothing
                    End If
                End If
                values(name) = result
            End If
        Catch ex As NullReferenceException
            values(name) = Nothing
        Catch ex As ArgumentNullException
            values(name) = Nothing
        Catch ex As FormatException
            values(name) = Nothing
        Catch ex As OverflowException
            values(name) = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Maps yyMMdd expiration keys to the date value used in HTML URLs; shared by all instances.
    ''' </summary>
    Friend Shared ExpDates As New Dictionary(Of String, String)
    Private Shared ExpDatesLoaded As Boolean
    ''' <summary>
    ''' The first call points the date file at expdates.txt beside the data file and loads it, so
    ''' later saves merge rather than overwrite.
    ''' </summary>
    Friend Shared Sub SaveExpirationDates(text As String, fileName As String)
        If Not ExpDatesLoaded Then
            ExpDateFileName = Path.Combine(Path.GetDirectoryName(fileName), "expdates.txt")
            LoadExpirationDates()
        End If

        Dim initialCount As Integer = ExpDates.Count

        GetExpirationDates(text, ExpDates)

        ' Only a larger count triggers a rewrite; changed values for existing keys alone do not.
        If initialCount = ExpDates.Count Then Return ' No new dates
        Dim contents As New StringBuilder
        ' The whole table is written as "key=value" lines, the format LoadExpirationDates reads
        ' back.
        For Each item As KeyValuePair(Of String, String) In ExpDates
            contents.AppendFormat("{0}={1}", item.Key, item.Value)
            contents.AppendLine()
        Next
        SyncLock CriticalLock
            File.WriteAllText(ExpDateFileName, contents.ToString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' ExpDatesLoaded is set only when ExpDateFileName is set; otherwise a fallback path is read
    ''' and later callers load again.
    ''' </summary>
    Friend Shared Sub LoadExpirationDates()
        Dim fileName As String

        If Not String.IsNullOrEmpty(ExpDateFileName) Then
            fileName = ExpDateFileName
            ExpDatesLoaded = True
        Else
            If Not String.IsNullOrEmpty(DataCacheDirectory) AndAlso Directory.Exists(DataCacheDirectory) Then
                fileName = Path.Combine(DataCacheDirectory, "expdates.txt")
            Else
                ' Used when no cache directory is configured or it does not exist.
                fileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario\RealTimeToExcel\DataCache\expdates.txt")
            End If
        End If

        If Not File.Exists(fileName) Then Return

        Dim lines() As String

        SyncLock CriticalLock
            lines = File.ReadAllLines(fileName)
        End SyncLock

        Dim index As Integer
        For Each line As String In lines
            index = line.IndexOf("="c)
            ' Lines without '=' or with an empty key are skipped; later duplicates overwrite
            ' earlier ones.
            If index >= 1 Then
                ExpDates(line.Substring(0, index)) = line.Substring(index + 1)
            End If
        Next line

    End Sub

    ''' <summary>
    ''' Reads option elements that contain a quote-link marker and whose text parses as a date,
    ''' storing the date as yyMMdd against the element's value attribute.
    ''' </summary>
    Friend Shared Sub GetExpirationDates(text As String, expirationDates As IDictionary(Of String, String))
        Dim index As Integer = text.IndexOf("<option", StringComparison.Ordinal)
        Do While index > 0
            Dim closeIndex As Integer = text.IndexOf("</option>", index, StringComparison.Ordinal)
            Dim element As String = text.Substring(index, closeIndex - index + "</option>".Length)
            Dim index1 As Integer = text.IndexOf(">"c, index + 1)
            Dim exp As Date
            ' The date comes from the text after the opening tag's '>', parsed with the current
            ' culture.
            If element.IndexOf("""/q/op?s=") > 0 AndAlso index1 > 0 AndAlso Date.TryParse(text.Substring(index1 + 1, closeIndex - index1 - 1), exp) Then
                index1 = element.IndexOf("value=""", StringComparison.Ordinal)
                If index1 > 0 Then
                    Dim valueText As String = element.Substring(index1 + "value=""".Length)
                    expirationDates(exp.ToString("yyMMdd", CultureInfo.InvariantCulture)) = valueText.Substring(0, valueText.IndexOf(""""c))
                End If
            End If
            ' Moves past the whole element so the next search starts after its closing tag.
            index = text.IndexOf("<option", index + element.Length, StringComparison.Ordinal)
        Loop
    End Sub
End Class
