Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Stand-in for the tax authority's identity server (/connect/token) and e-invoice API
''' (/api/v1.0/documentsubmissions/). Issues tokens to the one client it was given and checks each
''' submitted document, keeping the accepted ones by code number.
''' </summary>
Public Class TaxServer
    Implements IDisposable

    Public Const Address As String = "http://localhost:8732/"
    Private Shared ReadOnly RequiredPaths As String() = {"IssueDate[0]._", "IssueTime[0]._", "InvoiceTypeCode[0]._", "DocumentCurrencyCode[0]._",
        "AccountingSupplierParty[0].Party[0].PartyIdentification[?(@.ID[0].schemeID == 'TIN')].ID[0]._",
        "AccountingSupplierParty[0].Party[0].PartyLegalEntity[0].RegistrationName[0]._",
        "AccountingCustomerParty[0].Party[0].PartyIdentification[?(@.ID[0].schemeID == 'TIN')].ID[0]._",
        "AccountingCustomerParty[0].Party[0].PartyLegalEntity[0].RegistrationName[0]._",
        "InvoiceLine[0]", "LegalMonetaryTotal[0].PayableAmount[0]._"}
    Private ReadOnly _listener As New HttpListener
    Private ReadOnly _clientId, _clientSecret As String
    Private ReadOnly _tokens As New Dictionary(Of String, DateTime)
    Public ReadOnly Accepted As New Dictionary(Of String, String)
    Public TokensIssued As Integer

    Public Sub New(clientId As String, clientSecret As String)
        _clientId = clientId
        _clientSecret = clientSecret
        _listener.Prefixes.Add(Address)
        _listener.Start()
        Call New Threading.Thread(AddressOf Listen) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As HttpListenerException
                Exit While
            End Try
            Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
            Dim reply As Object
            Select Case context.Request.Url.AbsolutePath
                Case "/connect/token"
                    reply = Token(context.Response, body)
                Case "/api/v1.0/documentsubmissions/"
                    reply = Submit(context.Response, context.Request.Headers("Authorization"), body)
                Case Else
                    context.Response.StatusCode = 404
                    reply = New With {.statusCode = 404, .message = "Not found"}
            End Select
            Dim bytes = Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(reply))
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        End While
    End Sub

    Private Function Token(response As HttpListenerResponse, body As String) As Object
        ' The form is read by hand: loading System.Web here would upset the WCF client's
        ' configuration when the tests host this stand-in in the service's process.
        Dim form As New Specialized.NameValueCollection
        For Each pair In body.Split("&"c).Select(Function(field) field.Split("="c))
            form(pair(0)) = Uri.UnescapeDataString(pair.Last().Replace("+", " "))
        Next
        If form("client_id") <> _clientId OrElse form("client_secret") <> _clientSecret OrElse form("grant_type") <> "client_credentials" Then
            response.StatusCode = 400
            Return New With {.error = "invalid_client"}
        End If
        Dim accessToken = Guid.NewGuid().ToString()
        _tokens(accessToken) = DateTime.Now.AddSeconds(3600)
        TokensIssued += 1
        Return New With {.access_token = accessToken, .expires_in = 3600, .token_type = "Bearer", .scope = form("scope")}
    End Function

    Private Function Submit(response As HttpListenerResponse, authorization As String, body As String) As Object
        Dim expires As DateTime
        If authorization Is Nothing OrElse Not authorization.StartsWith("Bearer ") OrElse Not _tokens.TryGetValue(authorization.Substring(7), expires) OrElse expires < DateTime.Now Then
            response.StatusCode = 401
            Return New With {.statusCode = 401, .message = "Unknown or lapsed access token"}
        End If
        Dim documents As JArray = Nothing
        Try
            documents = CType(JObject.Parse(body)("documents"), JArray)
        Catch ex As Exception
        End Try
        If documents Is Nothing OrElse documents.Count = 0 Then
            response.StatusCode = 400
            Return New With {.statusCode = 400, .message = "The body holds no documents"}
        End If
        Dim acceptedDocuments As New List(Of Object), rejectedDocuments As New List(Of Object)
        For Each document In documents
            Dim codeNumber = CStr(document("codeNumber"))
            Dim failure = Check(document, codeNumber)
            If failure Is Nothing Then
                Accepted(codeNumber) = Text.Encoding.UTF8.GetString(Convert.FromBase64String(CStr(document("document"))))
                acceptedDocuments.Add(New With {.uuid = Guid.NewGuid().ToString(), .invoiceCodeNumber = codeNumber})
            Else
                rejectedDocuments.Add(New With {.invoiceCodeNumber = codeNumber, .error = failure})
            End If
        Next
        response.StatusCode = 202
        Return New With {.submissionUid = Guid.NewGuid().ToString(), acceptedDocuments, rejectedDocuments}
    End Function

    ''' <summary>Returns the first failure of the document as an error object, or Nothing.</summary>
    Private Function Check(document As JToken, codeNumber As String) As Object
        Dim failure = Function(code As String, message As String, path As String) New With {code, message, .target = codeNumber, .propertyPath = path}
        If CStr(document("format")) <> "JSON" Then Return failure("BadFormat", "Only JSON documents are accepted", "format")
        Dim bytes As Byte()
        Try
            bytes = Convert.FromBase64String(CStr(document("document")))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentNullException
            Return failure("BadBase64", ex.Message, "document")
        End Try
        Dim hash = String.Concat(System.Security.Cryptography.SHA256.Create().ComputeHash(bytes).Select(Function(b) b.ToString("x2")))
        If hash <> CStr(document("documentHash")) Then Return failure("BadHash", "documentHash does not match the document", "documentHash")
        Dim invoice As JToken
        Try
            invoice = JObject.Parse(Text.Encoding.UTF8.GetString(bytes))("Invoice")(0)
        Catch ex As Exception
            Return failure("BadJson", "The document is not JSON with Invoice[0]", "document")
        End Try
        If CStr(invoice.SelectToken("ID[0]._")) <> codeNumber Then Return failure("CodeNumberMismatch", "Invoice ID differs from codeNumber", "Invoice[0].ID[0]._")
        If Accepted.ContainsKey(codeNumber) Then Return failure("Duplicate", "This codeNumber was accepted before", "codeNumber")
        For Each path In RequiredPaths
            If If(invoice.SelectToken(path)?.ToString(), "") = "" Then Return failure("MissingValue", path & " is required", "Invoice[0]." & path)
        Next
        Dim lineSum = invoice("InvoiceLine").Sum(Function(line) Val(CStr(line.SelectToken("LineExtensionAmount[0]._"))))
        If Math.Abs(lineSum - Val(CStr(invoice.SelectToken("LegalMonetaryTotal[0].LineExtensionAmount[0]._")))) > 0.01 Then
            Return failure("LineTotalMismatch", "The lines do not add up to LineExtensionAmount", "Invoice[0].LegalMonetaryTotal[0].LineExtensionAmount[0]._")
        End If
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub

End Class
