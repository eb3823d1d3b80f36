Imports System.ServiceModel

''' <summary>
''' Stand-in for the company's cloud service. Keeps the invoices of a DataSet XML file (tables
''' Invoice and InvoiceLine), hands out those with no status yet and stores the reported status
''' on the invoice's row, writing the file back.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class CloudService
    Implements CloudAPI.IService1

    Public Const Address As String = "http://localhost:8731/Service1.svc"
    Private ReadOnly _file As String
    Public ReadOnly Data As New DataSet

    Public Sub New(file As String)
        _file = file
        Data.ReadXml(file)
        For Each name In {"SubmissionUid", "UUID", "StatusCode", "StatusContent"}
            If Not Data.Tables("Invoice").Columns.Contains(name) Then Data.Tables("Invoice").Columns.Add(name)
        Next
    End Sub

    Public Function Open() As ServiceHost
        Dim host As New ServiceHost(Me, New Uri(Address))
        host.AddServiceEndpoint(GetType(CloudAPI.IService1), New BasicHttpBinding(), "")
        host.Open()
        Return host
    End Function

    Private Function Rows(table As String, invoiceNo As Object) As IEnumerable(Of DataRow)
        Return Data.Tables(table).Rows.Cast(Of DataRow)().Where(Function(row) row("InvoiceNo").Equals(invoiceNo))
    End Function

    Public Function Cloud_GetInvoiceData() As DataSet Implements CloudAPI.IService1.Cloud_GetInvoiceData
        Dim result = Data.Clone()
        For Each invoice In Data.Tables("Invoice").Rows.Cast(Of DataRow)().Where(Function(row) row("StatusCode").ToString() = "")
            result.Tables("Invoice").ImportRow(invoice)
            For Each line In Rows("InvoiceLine", invoice("InvoiceNo"))
                result.Tables("InvoiceLine").ImportRow(line)
            Next
        Next
        Return result
    End Function

    Public Function Cloud_GetInvoiceDataAsync() As Task(Of DataSet) Implements CloudAPI.IService1.Cloud_GetInvoiceDataAsync
        Return Task.FromResult(Cloud_GetInvoiceData())
    End Function

    Public Function Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid As String, strUUID As String, strSummitedInvNumber As String, strStatusCode As String, strStatusContent As String) As DataSet Implements CloudAPI.IService1.Cloud_UpdateSubmitStatus_Invoice
        Dim result = Data.Clone()
        For Each invoice In Rows("Invoice", strSummitedInvNumber)
            invoice("SubmissionUid") = strSubmissionUid
            invoice("UUID") = strUUID
            invoice("StatusCode") = strStatusCode
            invoice("StatusContent") = strStatusContent
            result.Tables("Invoice").ImportRow(invoice)
        Next
        Data.WriteXml(_file)
        Console.WriteLine("{0}: status {1}, uuid {2}, submission {3} {4}", strSummitedInvNumber, strStatusCode, strUUID, strSubmissionUid, strStatusContent)
        Return result
    End Function

    Public Function Cloud_UpdateSubmitStatus_InvoiceAsync(strSubmissionUid As String, strUUID As String, strSummitedInvNumber As String, strStatusCode As String, strStatusContent As String) As Task(Of DataSet) Implements CloudAPI.IService1.Cloud_UpdateSubmitStatus_InvoiceAsync
        Return Task.FromResult(Cloud_UpdateSubmitStatus_Invoice(strSubmissionUid, strUUID, strSummitedInvNumber, strStatusCode, strStatusContent))
    End Function

End Class
