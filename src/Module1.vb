''' <summary>
''' Reads the API and identity-server base URLs, client id and secret, three root settings and the
''' invoice type code and version from the application's appSettings when the module is first used;
''' a missing key leaves its field Nothing. _isStart starts False and _SampleInv starts empty, and
''' both can be reassigned by any code.
''' </summary>
Module Module1
    Public _apiBaseUrl As String = Configuration.ConfigurationManager.AppSettings("apiBaseUrl")
    Public _idSrvBaseUrl As String = Configuration.ConfigurationManager.AppSettings("idSrvBaseUrl")
    Public _clientId As String = Configuration.ConfigurationManager.AppSettings("clientId")
    Public _clientSecret As String = Configuration.ConfigurationManager.AppSettings("clientSecret")

    Public _rootD As String = Configuration.ConfigurationManager.AppSettings("rootD")
    Public _rootA As String = Configuration.ConfigurationManager.AppSettings("rootA")
    Public _rootB As String = Configuration.ConfigurationManager.AppSettings("rootB")
    Public _InvoiceTypeCode As String = Configuration.ConfigurationManager.AppSettings("InvoiceTypeCode")
    Public _InvoiceTypeVersion As String = Configuration.ConfigurationManager.AppSettings("InvoiceTypeVersion")
    Public _isStart As Boolean = False
    Public _SampleInv As String = ""
End Module
