' Stand-in for the spreadsheet host's plug-in contract: the host program that loads this
' plug-in defines these interfaces and calls a provider through them. It is not to be had
' here, so they are declared with only the members the provider implements.

Public Interface IDataProvider
    Function GetDataKey(keys As IList(Of String)) As String
    Function GetDataUrl(keys As IList(Of String)) As String
    Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer
End Interface

Public Interface IDataProvider2
    Inherits IDataProvider
    Sub Initialize(settings As IDictionary(Of String, Object))
End Interface
