' Stand-in host for the servers DataSync talks to: the company's cloud service and the tax
' authority's identity server and API. Usage: Stubs.exe <invoices.xml> <clientId> <clientSecret>
Module Program
    Sub Main(args As String())
        Dim cloudHost = New CloudService(args(0)).Open()
        Dim taxServer As New TaxServer(args(1), args(2))
        Console.WriteLine("Cloud service on " & CloudService.Address & ", tax authority on " & TaxServer.Address)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
