Imports System.IO
Imports Newtonsoft.Json.Linq

''' <summary>
''' Sync passes against the stand-ins of stubs/, hosted in this process on the ports of App.config.
''' </summary>
Public Class SyncTests

    Private Shared ReadOnly ClientId As String = Configuration.ConfigurationManager.AppSettings("clientId")
    Private Shared ReadOnly ClientSecret As String = Configuration.ConfigurationManager.AppSettings("clientSecret")

    ''' <summary>
    ''' Runs one pass of the service against a cloud service holding stubs/invoices.xml, changed
    ''' first if asked, and returns the cloud's Invoice table afterwards.
    ''' </summary>
    Private Shared Function RunPass(ByVal service As Service1, Optional ByVal change As Action(Of DataSet) = Nothing) As DataTable
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(ServiceTests.Folder, "invoices.xml"))
        ' Changes go to a temporary copy, because CloudService writes reported statuses back to
        ' its file; each pass therefore starts from the unchanged fixture.
        change?.Invoke(ds)
        Dim file = Path.GetTempFileName()
        ds.WriteXml(file)
        Dim cloud As New Stubs.CloudService(file)
        ' The host is disposed after the pass, so the next pass or test can open the same address
        ' again.
        Using host = cloud.Open()
            service.SyncInvoices()
        End Using
        ' Deleting the file leaves cloud.Data in memory, which still holds the statuses set during
        ' the pass.
        IO.File.Delete(file)
        Return cloud.Data.Tables("Invoice")
    End Function

    Private Shared Function Column(ByVal invoices As DataTable, ByVal name As String) As String()
        ' Values come back in row order as strings; a DBNull gives "", so an invoice with no
        ' reported status compares equal to "".
        Return invoices.Rows.Cast(Of DataRow)().Select(Function(row) row(name).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub PassSubmitsEachInvoiceAndReportsItAccepted()
        Using tax As New Stubs.TaxServer(ClientId, ClientSecret)
            Dim invoices = RunPass(New Service1())
            Assert.Equal({"202", "202"}, Column(invoices, "StatusCode"))
            Assert.All(Column(invoices, "UUID"), Sub(uuid) Assert.NotEmpty(uuid))
            ' Accepted holds the decoded JSON of each accepted document, keyed by code number, so
            ' the test can inspect what the service built.
            Dim document = JObject.Parse(tax.Accepted("INV-1001"))
            Assert.Equal("urn:oasis:names:specification:ubl:schema:xsd:Invoice-2", CStr(document("_D")))
            Assert.Equal("01", CStr(document.SelectToken("Invoice[0].InvoiceTypeCode[0]._")))
            Assert.Equal({1000.0, 500.5}, document.SelectTokens("Invoice[0].InvoiceLine[*].LineExtensionAmount[0]._").Select(Function(amount) CDbl(amount)))
            ' The unit price is checked apart from the line amount: on the first line it is 500
            ' against 1000.
            Assert.Equal({500.0, 500.5}, document.SelectTokens("Invoice[0].InvoiceLine[*].Price[0].PriceAmount[0]._").Select(Function(amount) CDbl(amount)))
            Assert.Equal({1000.0, 500.5}, document.SelectTokens("Invoice[0].InvoiceLine[*].ItemPriceExtension[0].Amount[0]._").Select(Function(amount) CDbl(amount)))
            ' A fractional quantity must reach the document as the number 2.5.
            Assert.Equal(2.5, CDbl(JObject.Parse(tax.Accepted("INV-1002")).SelectToken("Invoice[0].InvoiceLine[0].InvoicedQuantity[0]._")))
        End Using
    End Sub

    <Fact>
    Public Sub RejectedInvoiceIsReportedWithItsCode()
        Using tax As New Stubs.TaxServer(ClientId, ClientSecret)
            Dim invoices = RunPass(New Service1(), Sub(ds) ds.Tables("Invoice").Rows(1)("LineTotal") = "90")
            Assert.Equal({"202", "LineTotalMismatch"}, Column(invoices, "StatusCode"))
            Assert.Equal("", invoices.Rows(1)("UUID"))
            Assert.Equal(invoices.Rows(0)("SubmissionUid"), invoices.Rows(1)("SubmissionUid"))
            Assert.Contains("""propertyPath"":""Invoice[0].LegalMonetaryTotal[0].LineExtensionAmount[0]._""", invoices.Rows(1)("StatusContent").ToString())
        End Using
    End Sub

    <Fact>
    Public Sub TokenIsReusedOnTheNextPass()
        Dim service As New Service1()
        Using tax As New Stubs.TaxServer(ClientId, ClientSecret)
            RunPass(service)
            ' The same invoices again: the second pass reaches the API, which refuses duplicates.
            Assert.Equal({"Duplicate", "Duplicate"}, Column(RunPass(service), "StatusCode"))
            ' Two passes with one token issued show that the same Service1 instance kept its token
            ' between SyncInvoices calls.
            Assert.Equal(1, tax.TokensIssued)
        End Using
    End Sub

    <Fact>
    Public Sub InvalidReplyIsReportedForEachInvoice()
        Dim service As New Service1()
        Using tax As New Stubs.TaxServer(ClientId, ClientSecret)
            RunPass(service)
        End Using
        ' A new server does not know the token the service still holds, and answers 401.
        Using tax As New Stubs.TaxServer(ClientId, ClientSecret)
            Dim invoices = RunPass(service)
            Assert.Equal({"401", "401"}, Column(invoices, "StatusCode"))
            ' The 401 reply holds no submissionUid, so SubmissionUid stays empty while
            ' StatusContent still gets a message.
            Assert.Equal({"", ""}, Column(invoices, "SubmissionUid"))
            Assert.All(Column(invoices, "StatusContent"), Sub(message) Assert.NotEmpty(message))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedTokenIsLoggedAndNothingReported()
        Using tax As New Stubs.TaxServer(ClientId, ClientSecret & "-other")
            Dim invoices As DataTable = Nothing
            Dim added = ServiceTests.LogAdded("Error_yyyyMMdd.Log", Sub() invoices = RunPass(New Service1()))
            Assert.Contains("SyncInvoices - ", added)
            Assert.Contains("(400)", added)
            Assert.Equal({"", ""}, Column(invoices, "StatusCode"))
            Assert.Equal(0, tax.Accepted.Count)
        End Using
    End Sub

End Class
