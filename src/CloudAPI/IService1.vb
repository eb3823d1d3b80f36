' Declares the WCF contract through which a client calls two SOAP operations on a remote service:
' one takes no arguments and returns invoice data, the other sends a submission status and returns
' a reply. Both results come back as DataSet objects. Each operation is declared twice, as a
' blocking call and a Task-based call, and the pair shares one Action and ReplyAction so both
' forms send the same message.
Namespace CloudAPI
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0"),  _
     System.ServiceModel.ServiceContractAttribute(ConfigurationName:="CloudAPI.IService1")>  _
    Public Interface IService1
        
        ''' <summary>
        ''' Action and ReplyAction must match the service's URIs exactly for the request to be
        ''' dispatched.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_GetInvoiceData", ReplyAction:="http://tempuri.org/IService1/Cloud_GetInvoiceDataResponse")>  _
        Function Cloud_GetInvoiceData() As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_GetInvoiceData", ReplyAction:="http://tempuri.org/IService1/Cloud_GetInvoiceDataResponse")>  _
        Function Cloud_GetInvoiceDataAsync() As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
        ''' <summary>
        ''' All five values are sent as strings in the order listed.
        ''' </summary>
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_Invoice", ReplyAction:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_InvoiceResponse")>  _
        Function Cloud_UpdateSubmitStatus_Invoice(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strSummitedInvNumber As String, ByVal strStatusCode As String, ByVal strStatusContent As String) As System.Data.DataSet
        
        <System.ServiceModel.OperationContractAttribute(Action:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_Invoice", ReplyAction:="http://tempuri.org/IService1/Cloud_UpdateSubmitStatus_InvoiceResponse")>  _
        Function Cloud_UpdateSubmitStatus_InvoiceAsync(ByVal strSubmissionUid As String, ByVal strUUID As String, ByVal strSummitedInvNumber As String, ByVal strStatusCode As String, ByVal strStatusContent As String) As System.Threading.Tasks.Task(Of System.Data.DataSet)
        
    End Interface
    
End Namespace
