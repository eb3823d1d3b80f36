Imports System.Threading
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports DataSync.eInvoice.DocumentInvoice

Public Class Service1

    Dim EventLog1 As EventLog
    ''' <summary>
    ''' WithEvents lets the Handles clause on myTimer_Elapsed receive this timer's ticks. A
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so each pass runs off the
    ''' service's control thread.
    ''' </summary>
    Private WithEvents myTimer As New Timers.Timer
    Dim oTimer As Threading.Timer
    ''' <summary>
    ''' Set to the time of each start in OnStart; nothing in this class reads it afterwards.
    ''' </summary>
    Dim _dtStartDate As DateTime
    ''' <summary>
    ''' The cached identity-server reply that GetAccessToken fills. It stays Nothing until the first
    ''' pass that reaches submission, then is kept across passes so the token is reused until it
    ''' expires.
    ''' </summary>
    Dim _token As eInvoice.TaxpayerSystem
    ''' <summary>
    ''' Holds the time the token request was sent, not the time the reply arrived. Expiry is
    ''' therefore measured from slightly earlier than the server's own clock.
    ''' </summary>
    Dim _dtTokenDate As DateTime

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' _isStart is set before the timer runs so that the first tick is not dropped by the
            ' guard in myTimer_Elapsed. The first pass comes one interval after start, not at
            ' start.
            _isStart = True
            Utility.SaveEventLogFile("Services Start", "")
            _dtStartDate = DateTime.Now
            ' Interval is in milliseconds: 10000 gives a tick every ten seconds.
            myTimer.Interval = 10000
            myTimer.Enabled = True
            myTimer.Start()
        Catch ex As Exception
            ' The error is only logged; the service still reports as started.
            Utility.SaveEventLogFile("OnStart - " & ex.Message, "")
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' Clearing the flag first matters: a pass already running is not interrupted, but when it
        ' ends, the re-enable in myTimer_Elapsed sees False and leaves the timer off.
        _isStart = False
        myTimer.Enabled = False
        Utility.SaveEventLogFile("Services Stop", "")
    End Sub

    Private Sub myTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles myTimer.Elapsed
        ' Elapsed can still arrive after OnStop has disabled the timer, so a late tick is ignored
        ' here.
        If Not _isStart Then Exit Sub
        ' Turning the timer off for the whole pass keeps passes from overlapping, however long one
        ' takes. Setting Enabled back to True restarts the count, so the next tick comes ten
        ' seconds after the pass ends.
        myTimer.Enabled = False
        SyncInvoices()
        myTimer.Enabled = _isStart
    End Sub

    ''' <summary>
    ''' One pass: takes the waiting invoices from the cloud service, submits them to the tax
    ''' authority's API and reports each result back. A refused token or an unreachable server
    ''' goes to the Error log with nothing reported, so the invoices wait for the next pass.
    ''' </summary>
    Public Sub SyncInvoices()
        Try
            ' The "*" endpoint name makes WCF take the endpoint for this contract from the
            ' configuration. A new factory and channel are made each pass, and the Using closes
            ' them even on the Exit Sub paths below.
            Using factory As New ServiceModel.ChannelFactory(Of CloudAPI.IService1)("*")
                Dim client = factory.CreateChannel()
                ' The DataSet is read through its "Invoice" and "InvoiceLine" tables. If
                ' InvoiceLine is absent, the lookup below throws and the pass ends in the outer
                ' Catch.
                Dim ds As DataSet = client.Cloud_GetInvoiceData()
                ' With nothing waiting, the pass ends here, before any token request or HTTP call.
                If ds.Tables("Invoice") Is Nothing OrElse ds.Tables("Invoice").Rows.Count = 0 Then Exit Sub
                Utility.SaveActionLogFile("Invoices to submit: " & ds.Tables("Invoice").Rows.Count)

                ' All invoices of one pass go into a single submission, so the reply below is
                ' matched back to rows by codeNumber.
                Dim oSubmission As New eInvoice.Invoice.Root With {.documents = New List(Of eInvoice.Invoice.Document)}
                For Each drInvoice As DataRow In ds.Tables("Invoice").Rows
                    ' Equals on the boxed values needs both the same type and the same value, so
                    ' an Integer 5 never matches a String "5". The Where is lazy and is evaluated
                    ' when BuildInvoice loops over it.
                    Dim lines = ds.Tables("InvoiceLine").Rows.Cast(Of DataRow)().Where(Function(drLine) drLine("InvoiceNo").Equals(drInvoice("InvoiceNo")))
                    ' Each invoice gets its own Root holding exactly one Invoice. It is serialized
                    ' and hashed separately from the others.
                    Dim oDocument As New Root With {._D = _rootD, ._A = _rootA, ._B = _rootB, .Invoice = {BuildInvoice(drInvoice, lines)}.ToList()}
                    ' Ignoring nulls drops every optional group BuildInvoice left as Nothing. The
                    ' Replace renames each "P__P": key to "_":, and it also rewrites any string
                    ' value containing that exact text. It must run before hashing, because the
                    ' hash and the Base64 both come from the renamed text.
                    Dim strJson = JsonConvert.SerializeObject(oDocument, New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}).Replace("""P__P"":", """_"":")
                    Dim bytes = Text.Encoding.UTF8.GetBytes(strJson)
                    Dim hash = Security.Cryptography.SHA256.Create().ComputeHash(bytes)
                    ' The hash covers exactly the bytes that are Base64-encoded. BitConverter
                    ' gives "AB-01-…", which becomes "ab01…": 64 lower-case hex characters for
                    ' SHA-256's 32 bytes. codeNumber carries InvoiceNo so replies can be tied to
                    ' rows.
                    oSubmission.documents.Add(New eInvoice.Invoice.Document With {.format = "JSON", .documentHash = BitConverter.ToString(hash).Replace("-", "").ToLower(), .codeNumber = drInvoice("InvoiceNo").ToString(), .document = Convert.ToBase64String(bytes)})
                    Utility.SaveTransLogFile("Document " & drInvoice("InvoiceNo").ToString() & ": " & strJson)
                Next

                ' The token is fetched only after every document has been built. A failing
                ' identity call throws into the outer Catch, so no status is reported and the same
                ' invoices are picked up again next pass.
                Dim strToken = GetAccessToken()
                Dim strReply As String
                Try
                    Using wc As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                        wc.Headers(Net.HttpRequestHeader.Authorization) = "Bearer " & strToken
                        wc.Headers(Net.HttpRequestHeader.ContentType) = "application/json"
                        ' UploadString sends a POST. This body is serialized without
                        ' NullValueHandling, unlike the documents inside it, which are already
                        ' Base64 text.
                        strReply = wc.UploadString(_apiBaseUrl & "/api/v1.0/documentsubmissions/", JsonConvert.SerializeObject(oSubmission))
                    End Using
                Catch ex As Net.WebException When ex.Response IsNot Nothing
                    strReply = New IO.StreamReader(ex.Response.GetResponseStream()).ReadToEnd()
                    Utility.SaveTransLogFile("Submission refused: " & strReply)
                    ' If the error body does not match the Invalid shape, using oInvalid throws
                    ' and the outer Catch logs it instead.
                    Dim oInvalid = JsonConvert.DeserializeObject(Of eInvoice.Invoice_Invalid.Root)(strReply)
                    ' The whole batch was refused, so every document in it gets the same status
                    ' code and message, with empty submission and document ids.
                    For Each oDoc In oSubmission.documents
                        client.Cloud_UpdateSubmitStatus_Invoice("", "", oDoc.codeNumber, oInvalid.statusCode.ToString(), oInvalid.message)
                    Next
                    Utility.SaveActionLogFile("Submission refused (" & oInvalid.statusCode & "): " & oInvalid.message)
                    ' Leaving from inside the Using still disposes the channel factory.
                    Exit Sub
                End Try
                Utility.SaveTransLogFile("Submission reply: " & strReply)

                ' The If() fallbacks below treat a missing accepted or rejected list in the reply
                ' as empty. An invoice named in neither list gets no status update this pass.
                Dim oResult = JsonConvert.DeserializeObject(Of eInvoice.Invoice_Success.Root)(strReply)
                For Each oAccepted In If(oResult.acceptedDocuments, New List(Of eInvoice.Invoice_Success.AcceptedDocument))
                    ' Accepted documents are reported with the submission id, their own uuid and
                    ' the fixed code "202", with no message.
                    client.Cloud_UpdateSubmitStatus_Invoice(oResult.submissionUid, oAccepted.uuid, oAccepted.invoiceCodeNumber, "202", "")
                    Utility.SaveActionLogFile("Accepted: " & oAccepted.invoiceCodeNumber & " uuid " & oAccepted.uuid)
                Next
                For Each oRejected In If(oResult.rejectedDocuments, New List(Of eInvoice.Invoice_Success.RejectedDocument))
                    ' Rejected documents have no uuid. The error code is sent as the status, and
                    ' the whole error object is sent as JSON text for the message.
                    client.Cloud_UpdateSubmitStatus_Invoice(oResult.submissionUid, "", oRejected.invoiceCodeNumber, oRejected.error.code, JsonConvert.SerializeObject(oRejected.error))
                    Utility.SaveActionLogFile("Rejected: " & oRejected.invoiceCodeNumber & " " & oRejected.error.code)
                Next
            End Using
        Catch ex As Exception
            ' Only the message is logged, not the stack, and nothing is reported to the cloud
            ' service.
            Utility.SaveErrorLogFile("SyncInvoices - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The token from the identity server, asked for again only once expires_in has lapsed since
    ''' it was received.
    ''' </summary>
    Private Function GetAccessToken() As String
        ' For example, a token requested at 10:00:00 with expires_in 3600 is reused by every pass
        ' until 11:00:00. The first call at or after that time asks for a new one.
        If _token Is Nothing OrElse DateTime.Now >= _dtTokenDate.AddSeconds(_token.expires_in) Then
            Dim dtRequested = DateTime.Now
            Using wc As New Net.WebClient
                ' A client-credentials grant; UploadValues posts these as a form-encoded body.
                Dim form As New Specialized.NameValueCollection From {{"client_id", _clientId}, {"client_secret", _clientSecret}, {"grant_type", "client_credentials"}, {"scope", "InvoicingAPI"}}
                ' If the request throws, _token and _dtTokenDate keep their old values, so the
                ' next call tries again. The date is set only after a reply has been parsed.
                _token = JsonConvert.DeserializeObject(Of eInvoice.TaxpayerSystem)(Text.Encoding.UTF8.GetString(wc.UploadValues(_idSrvBaseUrl & "/connect/token", form)))
                _dtTokenDate = dtRequested
            End Using
            Utility.SaveActionLogFile("Access token received, expires in " & _token.expires_in & " s")
        End If
        Return _token.access_token
    End Function

    Private Shared Function GetValue(ByVal dr As DataRow, ByVal strColumn As String) As String
        ' A missing column and a DBNull value both give "". Non-string values come out through
        ' ToString, so a DateTime or Decimal column follows the current culture's format.
        Return If(dr.Table.Columns.Contains(strColumn), dr(strColumn).ToString(), "")
    End Function

    ''' <summary>The postal address of the supplier or delivery party, from its five columns.</summary>
    Private Shared Function GetPostalAddress(ByVal dr As DataRow, ByVal strParty As String) As List(Of PostalAddress)
        ' Column names are the party prefix plus a suffix, so "Supplier" reads SupplierCity,
        ' SupplierPostcode, SupplierState, SupplierAddress and SupplierCountry. Each part is
        ' always written, empty when its column is missing. The customer address is built inline
        ' instead, because it uses the AccountingCustomerParty_Class types.
        Return {New PostalAddress With {
            .CityName = {New CityName With {.P__P = GetValue(dr, strParty & "City")}}.ToList(),
            .PostalZone = {New PostalZone With {.P__P = GetValue(dr, strParty & "Postcode")}}.ToList(),
            .CountrySubentityCode = {New CountrySubentityCode With {.P__P = GetValue(dr, strParty & "State")}}.ToList(),
            .AddressLine = {New AddressLine With {.Line = {New Line With {.P__P = GetValue(dr, strParty & "Address")}}.ToList()}}.ToList(),
            .Country = {New Country With {.IdentificationCode = {New IdentificationCode With {.P__P = GetValue(dr, strParty & "Country")}}.ToList()}}.ToList()}}.ToList()
    End Function

    ''' <summary>
    ''' Builds the e-invoice for one Invoice row and its InvoiceLine rows. Optional groups are
    ''' written only when their first column has a value.
    ''' </summary>
    Private Shared Function BuildInvoice(ByVal dr As DataRow, ByVal lines As IEnumerable(Of DataRow)) As Invoice
        ' This header currency is used as currencyID on every amount, including those on the
        ' lines.
        Dim strCurrency = GetValue(dr, "CurrencyCode")
        ' These groups are always written, even when their columns are empty. Amounts go through
        ' Val, which gives 0 for "" and stops at the first character it cannot read, so "1,234.50"
        ' becomes 1.
        Dim oInvoice As New Invoice With {
            .ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(dr, "InvoiceNo")}}.ToList(),
            .IssueDate = {New IssueDate With {.P__P = GetValue(dr, "IssueDate")}}.ToList(),
            .IssueTime = {New IssueTime With {.P__P = GetValue(dr, "IssueTime")}}.ToList(),
            .InvoiceTypeCode = {New InvoiceTypeCode With {.P__P = _InvoiceTypeCode, .listVersionID = _InvoiceTypeVersion}}.ToList(),
            .DocumentCurrencyCode = {New DocumentCurrencyCode With {.P__P = strCurrency}}.ToList(),
            .AccountingSupplierParty = {New AccountingSupplierParty With {
                .AdditionalAccountID = {New AdditionalAccountID With {.P__P = GetValue(dr, "SupplierAccountID"), .schemeAgencyName = GetValue(dr, "SupplierAccountAgency")}}.ToList(),
                .Party = {New Party With {
                    .IndustryClassificationCode = {New IndustryClassificationCode With {.P__P = GetValue(dr, "SupplierIndustryCode"), .name = GetValue(dr, "SupplierIndustryName")}}.ToList(),
                    .PartyIdentification = {New PartyIdentification With {.ID = {New ID With {.P__P = GetValue(dr, "SupplierTIN"), .schemeID = "TIN"}}.ToList()},
                                            New PartyIdentification With {.ID = {New ID With {.P__P = GetValue(dr, "SupplierBRN"), .schemeID = "BRN"}}.ToList()}}.ToList(),
                    .PostalAddress = GetPostalAddress(dr, "Supplier"),
                    .PartyLegalEntity = {New PartyLegalEntity With {.RegistrationName = {New RegistrationName With {.P__P = GetValue(dr, "SupplierName")}}.ToList()}}.ToList(),
                    .Contact = {New Contact With {.Telephone = {New Telephone With {.P__P = GetValue(dr, "SupplierPhone")}}.ToList(), .ElectronicMail = {New ElectronicMail With {.P__P = GetValue(dr, "SupplierEmail")}}.ToList()}}.ToList()}}.ToList()}}.ToList(),
            .AccountingCustomerParty = {New eInvoice.AccountingCustomerParty_Class.AccountingCustomerParty With {
                .Party = {New eInvoice.AccountingCustomerParty_Class.Party With {
                    .PartyIdentification = {New eInvoice.AccountingCustomerParty_Class.PartyIdentification With {.ID = {New eInvoice.AccountingCustomerParty_Class.ID With {.P__P = GetValue(dr, "CustomerTIN"), .schemeID = "TIN"}}.ToList()},
                                            New eInvoice.AccountingCustomerParty_Class.PartyIdentification With {.ID = {New eInvoice.AccountingCustomerParty_Class.ID With {.P__P = GetValue(dr, "CustomerBRN"), .schemeID = "BRN"}}.ToList()}}.ToList(),
                    .PostalAddress = {New eInvoice.AccountingCustomerParty_Class.PostalAddress With {
                        .CityName = {New eInvoice.AccountingCustomerParty_Class.CityName With {.P__P = GetValue(dr, "CustomerCity")}}.ToList(),
                        .PostalZone = {New eInvoice.AccountingCustomerParty_Class.PostalZone With {.P__P = GetValue(dr, "CustomerPostcode")}}.ToList(),
                        .CountrySubentityCode = {New eInvoice.AccountingCustomerParty_Class.CountrySubentityCode With {.P__P = GetValue(dr, "CustomerState")}}.ToList(),
                        .AddressLine = {New eInvoice.AccountingCustomerParty_Class.AddressLine With {.Line = {New eInvoice.AccountingCustomerParty_Class.Line With {.P__P = GetValue(dr, "CustomerAddress")}}.ToList()}}.ToList(),
                        .Country = {New eInvoice.AccountingCustomerParty_Class.Country With {.IdentificationCode = {New eInvoice.AccountingCustomerParty_Class.IdentificationCode With {.P__P = GetValue(dr, "CustomerCountry")}}.ToList()}}.ToList()}}.ToList(),
                    .PartyLegalEntity = {New eInvoice.AccountingCustomerParty_Class.PartyLegalEntity With {.RegistrationName = {New eInvoice.AccountingCustomerParty_Class.RegistrationName With {.P__P = GetValue(dr, "CustomerName")}}.ToList()}}.ToList(),
                    .Contact = {New eInvoice.AccountingCustomerParty_Class.Contact With {.Telephone = {New eInvoice.AccountingCustomerParty_Class.Telephone With {.P__P = GetValue(dr, "CustomerPhone")}}.ToList(), .ElectronicMail = {New eInvoice.AccountingCustomerParty_Class.ElectronicMail With {.P__P = GetValue(dr, "CustomerEmail")}}.ToList()}}.ToList()}}.ToList()}}.ToList(),
            .TaxTotal = {New TaxTotal With {
                .TaxAmount = {New TaxAmount With {.P__P = Val(GetValue(dr, "TaxAmount")), .currencyID = strCurrency}}.ToList(),
                .TaxSubtotal = {New TaxSubtotal With {
                    .TaxableAmount = {New TaxableAmount With {.P__P = Val(GetValue(dr, "TaxableAmount")), .currencyID = strCurrency}}.ToList(),
                    .TaxAmount = {New TaxAmount With {.P__P = Val(GetValue(dr, "TaxAmount")), .currencyID = strCurrency}}.ToList(),
                    .TaxCategory = {New eInvoice.Invoice_header_TaxCategory.TaxCategory With {.ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(dr, "TaxType")}}.ToList()}}.ToList()}}.ToList()}}.ToList(),
            .LegalMonetaryTotal = {New LegalMonetaryTotal With {
                .LineExtensionAmount = {New LineExtensionAmount With {.P__P = Val(GetValue(dr, "LineTotal")), .currencyID = strCurrency}}.ToList(),
                .TaxExclusiveAmount = {New TaxExclusiveAmount With {.P__P = Val(GetValue(dr, "TotalExcludingTax")), .currencyID = strCurrency}}.ToList(),
                .TaxInclusiveAmount = {New TaxInclusiveAmount With {.P__P = Val(GetValue(dr, "TotalIncludingTax")), .currencyID = strCurrency}}.ToList(),
                .AllowanceTotalAmount = {New AllowanceTotalAmount With {.P__P = Val(GetValue(dr, "DiscountTotal")), .currencyID = strCurrency}}.ToList(),
                .ChargeTotalAmount = {New ChargeTotalAmount With {.P__P = Val(GetValue(dr, "ChargeTotal")), .currencyID = strCurrency}}.ToList(),
                .PayableRoundingAmount = {New PayableRoundingAmount With {.P__P = Val(GetValue(dr, "RoundingAmount")), .currencyID = strCurrency}}.ToList(),
                .PayableAmount = {New PayableAmount With {.P__P = Val(GetValue(dr, "PayableAmount")), .currencyID = strCurrency}}.ToList()}}.ToList(),
            .InvoiceLine = New List(Of InvoiceLine)}

        ' PeriodStart alone decides whether the period is written; when it is, the end and
        ' description are written even if empty.
        If GetValue(dr, "PeriodStart") <> "" Then
            oInvoice.InvoicePeriod = {New InvoicePeriod With {.StartDate = {New StartDate With {.P__P = GetValue(dr, "PeriodStart")}}.ToList(), .EndDate = {New EndDate With {.P__P = GetValue(dr, "PeriodEnd")}}.ToList(), .Description = {New Description With {.P__P = GetValue(dr, "PeriodDescription")}}.ToList()}}.ToList()
        End If
        If GetValue(dr, "BillingReferenceNo") <> "" Then
            oInvoice.BillingReference = {New eInvoice.Invoice_BillingReference.BillingReference With {.AdditionalDocumentReference = {New eInvoice.Invoice_BillingReference.AdditionalDocumentReference With {.ID = {New eInvoice.Invoice_BillingReference.ID With {.P__P = GetValue(dr, "BillingReferenceNo")}}.ToList()}}.ToList()}}.ToList()
        End If
        If GetValue(dr, "ReferenceNo") <> "" Then
            oInvoice.AdditionalDocumentReference = {New AdditionalDocumentReference With {.ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(dr, "ReferenceNo")}}.ToList(), .DocumentType = {New DocumentType With {.P__P = GetValue(dr, "ReferenceType")}}.ToList(), .DocumentDescription = {New DocumentDescription With {.P__P = GetValue(dr, "ReferenceDescription")}}.ToList()}}.ToList()
        End If
        ' DeliveryName gates the whole delivery group. When it is present, the freight charge is
        ' always written with ChargeIndicator True, even if its reason and amount are empty.
        If GetValue(dr, "DeliveryName") <> "" Then
            oInvoice.Delivery = {New Delivery With {
                .DeliveryParty = {New DeliveryParty With {
                    .PartyLegalEntity = {New PartyLegalEntity With {.RegistrationName = {New RegistrationName With {.P__P = GetValue(dr, "DeliveryName")}}.ToList()}}.ToList(),
                    .PostalAddress = GetPostalAddress(dr, "Delivery"),
                    .PartyIdentification = {New PartyIdentification With {.ID = {New ID With {.P__P = GetValue(dr, "DeliveryTIN"), .schemeID = "TIN"}}.ToList()}}.ToList()}}.ToList(),
                .Shipment = {New Shipment With {
                    .ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(dr, "ShipmentNo")}}.ToList(),
                    .FreightAllowanceCharge = {New FreightAllowanceCharge With {.ChargeIndicator = {New ChargeIndicator With {.P__P = True}}.ToList(), .AllowanceChargeReason = {New AllowanceChargeReason With {.P__P = GetValue(dr, "FreightReason")}}.ToList(), .Amount = {New Amount With {.P__P = Val(GetValue(dr, "FreightAmount")), .currencyID = strCurrency}}.ToList()}}.ToList()}}.ToList()}}.ToList()
        End If
        If GetValue(dr, "PaymentMeansCode") <> "" Then
            oInvoice.PaymentMeans = {New PaymentMeans With {.PaymentMeansCode = {New PaymentMeansCode With {.P__P = GetValue(dr, "PaymentMeansCode")}}.ToList(), .PayeeFinancialAccount = {New PayeeFinancialAccount With {.ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(dr, "PayeeAccountNo")}}.ToList()}}.ToList()}}.ToList()
        End If
        If GetValue(dr, "PaymentTerms") <> "" Then
            oInvoice.PaymentTerms = {New PaymentTerm With {.Note = {New Note With {.P__P = GetValue(dr, "PaymentTerms")}}.ToList()}}.ToList()
        End If
        If GetValue(dr, "PrepaidNo") <> "" Then
            oInvoice.PrepaidPayment = {New PrepaidPayment With {.ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(dr, "PrepaidNo")}}.ToList(), .PaidAmount = {New PaidAmount With {.P__P = Val(GetValue(dr, "PrepaidAmount")), .currencyID = strCurrency}}.ToList(), .PaidDate = {New PaidDate With {.P__P = GetValue(dr, "PrepaidDate")}}.ToList(), .PaidTime = {New PaidTime With {.P__P = GetValue(dr, "PrepaidTime")}}.ToList()}}.ToList()
        End If
        ' A discount is an allowance (ChargeIndicator False), a charge is True.
        For Each strKind In {"Discount", "Charge"}.Where(Function(kind) GetValue(dr, kind & "Reason") <> "")
            ' The list is created only when a kind has a reason, so with neither it stays Nothing
            ' and is left out of the JSON. Discount is always added before Charge.
            If oInvoice.AllowanceCharge Is Nothing Then oInvoice.AllowanceCharge = New List(Of eInvoice.Invoice_header_AllowanceCharge.AllowanceCharge)
            oInvoice.AllowanceCharge.Add(New eInvoice.Invoice_header_AllowanceCharge.AllowanceCharge With {.ChargeIndicator = {New ChargeIndicator With {.P__P = (strKind = "Charge")}}.ToList(), .AllowanceChargeReason = {New AllowanceChargeReason With {.P__P = GetValue(dr, strKind & "Reason")}}.ToList(), .Amount = {New Amount With {.P__P = Val(GetValue(dr, strKind & "Amount")), .currencyID = strCurrency}}.ToList()})
        Next

        ' Lines follow the row order of the InvoiceLine table. With no matching lines, InvoiceLine
        ' stays an empty list and is written as [].
        For Each drLine In lines
            ' LineAmount fills both LineExtensionAmount and the price-extension amount. Tax and
            ' currency follow the same rules as the header.
            Dim oLine As New InvoiceLine With {
                .ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(drLine, "LineNo")}}.ToList(),
                .InvoicedQuantity = {New InvoicedQuantity With {.P__P = Val(GetValue(drLine, "Quantity")), .unitCode = GetValue(drLine, "UnitCode")}}.ToList(),
                .LineExtensionAmount = {New LineExtensionAmount With {.P__P = Val(GetValue(drLine, "LineAmount")), .currencyID = strCurrency}}.ToList(),
                .TaxTotal = {New eInvoice.TaxTotal_Item.TaxTotal With {
                    .TaxAmount = {New TaxAmount With {.P__P = Val(GetValue(drLine, "TaxAmount")), .currencyID = strCurrency}}.ToList(),
                    .TaxSubtotal = {New eInvoice.TaxTotal_Item.TaxSubtotal With {
                        .TaxableAmount = {New TaxableAmount With {.P__P = Val(GetValue(drLine, "TaxableAmount")), .currencyID = strCurrency}}.ToList(),
                        .TaxAmount = {New TaxAmount With {.P__P = Val(GetValue(drLine, "TaxAmount")), .currencyID = strCurrency}}.ToList(),
                        .TaxCategory = {New TaxCategory With {.ID = {New eInvoice.Invoice_Initial_ID.ID With {.P__P = GetValue(drLine, "TaxType")}}.ToList(), .Percent = {New Percent With {.P__P = Val(GetValue(drLine, "TaxRate"))}}.ToList(), .TaxExemptionReason = {New TaxExemptionReason With {.P__P = GetValue(drLine, "ExemptionReason")}}.ToList()}}.ToList()}}.ToList()}}.ToList(),
                .Item = {New Item With {.CommodityClassification = {New CommodityClassification With {.ItemClassificationCode = {New ItemClassificationCode With {.P__P = GetValue(drLine, "ClassificationCode")}}.ToList()}}.ToList(), .Description = {New Description With {.P__P = GetValue(drLine, "Description")}}.ToList(), .OriginCountry = {New OriginCountry With {.IdentificationCode = {New eInvoice.InvoiceLine_ItemSub.IdentificationCode With {.P__P = GetValue(drLine, "OriginCountry")}}.ToList()}}.ToList()}}.ToList(),
                .Price = {New Price With {.PriceAmount = {New PriceAmount With {.P__P = Val(GetValue(drLine, "UnitPrice")), .currencyID = strCurrency}}.ToList()}}.ToList(),
                .ItemPriceExtension = {New ItemPriceExtension With {.Amount = {New Amount With {.P__P = Val(GetValue(drLine, "LineAmount")), .currencyID = strCurrency}}.ToList()}}.ToList()}
            ' A line can carry only a discount. It is written as an allowance, with DiscountRate
            ' as the multiplier, and only when DiscountReason is not empty.
            If GetValue(drLine, "DiscountReason") <> "" Then
                oLine.AllowanceCharge = {New AllowanceCharge With {.ChargeIndicator = {New ChargeIndicator With {.P__P = False}}.ToList(), .AllowanceChargeReason = {New AllowanceChargeReason With {.P__P = GetValue(drLine, "DiscountReason")}}.ToList(), .MultiplierFactorNumeric = {New MultiplierFactorNumeric With {.P__P = Val(GetValue(drLine, "DiscountRate"))}}.ToList(), .Amount = {New Amount With {.P__P = Val(GetValue(drLine, "DiscountAmount")), .currencyID = strCurrency}}.ToList()}}.ToList()
            End If
            oInvoice.InvoiceLine.Add(oLine)
        Next
        Return oInvoice
    End Function

End Class
