''' <summary>
''' Does the host's part: one provider, its settings, then for each request the key, the
''' address and the quote read from the page that the host saved under that key.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: dotnet run --project example -- <DataCacheDirectory> <html|xml> <request>...")
            Return 1
        End If

        Dim provider As New YahooFinanceOptionsDataProvider
        provider.Initialize(New Dictionary(Of String, Object) From {{"DataCacheDirectory", args(0)}, {"DataSource", args(1)}})

        For Each request As String In args.Skip(2)
            Dim keys As String() = request.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            Dim key As String = provider.GetDataKey(keys)
            Console.WriteLine("{0}: key {1}, address {2}", request, Shown(key), Shown(provider.GetDataUrl(keys)))
            If key Is Nothing Then Continue For

            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            Console.WriteLine("  GetDataFromFile returned {0}", provider.GetDataFromFile(keys, values, Path.Combine(args(0), key)))
            For Each item As KeyValuePair(Of String, Object) In values
                Console.WriteLine("  {0} = {1}", item.Key, Shown(item.Value))
            Next
        Next
        Return 0
    End Function

    Function Shown(value As Object) As String
        Return If(value Is Nothing, "Nothing", Convert.ToString(value, CultureInfo.InvariantCulture))
    End Function
End Module
