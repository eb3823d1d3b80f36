' Holds the shapes of the data used in e-invoice exchanges: an access-token reply, a full invoice
' tree, a submission body that carries each invoice as one string, and the success and invalid
' replies. No type here has methods or initializers, and every nested element is a List(Of T), so
' even a single value is read through an index, for example inv.IssueDate(0).P__P, and a list
' stays Nothing until something assigns it. Many names repeat across the containers (ID, Party,
' TaxCategory, Root), and each property picks its shape by how its type is qualified, so one
' element name can carry different fields at different points of the tree. Option Strict Off
' applies to this file only.
Option Strict Off
''' <summary>
''' eInvoice declares no members of its own and only groups the types, so other code reaches every
''' type as eInvoice.X or eInvoice.X.Y.
''' </summary>
Public Class eInvoice

#Region "Auth"
    ''' <summary>
    ''' The four fields are those of an OAuth 2.0 token reply, named in lower case with underscores.
    ''' </summary>
    Public Class TaxpayerSystem
        Public Property access_token As String
        ''' <summary>
        ''' expires_in is a lifetime in seconds, so a token received at time t with 3600 ends at t
        ''' plus one hour; nothing here keeps the receive time, so a caller that caches the token
        ''' has to store that time beside it.
        ''' </summary>
        Public Property expires_in As Integer
        Public Property token_type As String
        Public Property scope As String
    End Class
#End Region

#Region "Tạo mới hóa đơn"
    ''' <summary>
    ''' Each class either holds child lists or a P__P value plus its attributes (currencyID,
    ''' schemeID, listID and the like). Unqualified names inside it resolve to its own nested
    ''' classes first, so where a property names Invoice_Initial_ID.ID, TaxTotal_Item.TaxTotal or
    ''' AccountingCustomerParty_Class.AccountingCustomerParty instead, that element gets a
    ''' different, usually smaller, set of fields.
    ''' </summary>
    Public Class DocumentInvoice
        Public Class AccountingSupplierParty
            ''' <summary>
            ''' Only the supplier side has AdditionalAccountID; the customer party comes from
            ''' AccountingCustomerParty_Class and has none.
            ''' </summary>
            Public Property AdditionalAccountID As List(Of AdditionalAccountID)
            Public Property Party As List(Of Party)
        End Class
        Public Class AdditionalAccountID
            Public Property P__P As String
            Public Property schemeAgencyName As String
        End Class
        Public Class AdditionalDocumentReference
            ''' <summary>
            ''' This ID is Invoice_Initial_ID.ID, which has no schemeID, unlike the ID used under
            ''' PartyIdentification.
            ''' </summary>
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property DocumentType As List(Of DocumentType)
            Public Property DocumentDescription As List(Of DocumentDescription)
        End Class
        Public Class AddressLine
            Public Property Line As List(Of Line)
        End Class
        ''' <summary>
        ''' This is the line-level form used by InvoiceLine.AllowanceCharge; it has
        ''' MultiplierFactorNumeric, which the header form
        ''' Invoice_header_AllowanceCharge.AllowanceCharge lacks, so a value moved from line to
        ''' header loses that factor.
        ''' </summary>
        Public Class AllowanceCharge
            Public Property ChargeIndicator As List(Of ChargeIndicator)
            Public Property AllowanceChargeReason As List(Of AllowanceChargeReason)
            Public Property MultiplierFactorNumeric As List(Of MultiplierFactorNumeric)
            Public Property Amount As List(Of Amount)
        End Class
        Public Class AllowanceChargeReason
            Public Property P__P As String
        End Class
        Public Class AllowanceTotalAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class Amount
            ''' <summary>
            ''' A Double, like the totals. Header, freight, line and price-extension amounts all
            ''' share this type. A missing value leaves 0.
            ''' </summary>
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class ChargeIndicator
            ''' <summary>
            ''' Being a Boolean, an unset indicator reads False, so an absent indicator and an
            ''' explicit false look the same.
            ''' </summary>
            Public Property P__P As Boolean
        End Class
        Public Class ChargeTotalAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class CityName
            Public Property P__P As String
        End Class
        Public Class CommodityClassification
            Public Property ItemClassificationCode As List(Of ItemClassificationCode)
        End Class
        Public Class Contact
            Public Property Telephone As List(Of Telephone)
            Public Property ElectronicMail As List(Of ElectronicMail)
        End Class
        Public Class Country
            Public Property IdentificationCode As List(Of IdentificationCode)
        End Class
        Public Class CountrySubentityCode
            Public Property P__P As String
        End Class
        Public Class Delivery
            Public Property DeliveryParty As List(Of DeliveryParty)
            Public Property Shipment As List(Of Shipment)
        End Class
        Public Class DeliveryParty
            ''' <summary>
            ''' The delivery party reuses DocumentInvoice's own PartyLegalEntity, PostalAddress and
            ''' PartyIdentification, the same types as the supplier's Party, so a change to any of
            ''' those classes affects both places.
            ''' </summary>
            Public Property PartyLegalEntity As List(Of PartyLegalEntity)
            Public Property PostalAddress As List(Of PostalAddress)
            Public Property PartyIdentification As List(Of PartyIdentification)
        End Class
        Public Class Description
            Public Property P__P As String
        End Class
        Public Class DocumentCurrencyCode
            Public Property P__P As String
        End Class
        Public Class DocumentDescription
            Public Property P__P As String
        End Class
        Public Class DocumentType
            Public Property P__P As String
        End Class
        Public Class ElectronicMail
            Public Property P__P As String
        End Class
        Public Class EndDate
            Public Property P__P As String
        End Class
        Public Class FreightAllowanceCharge
            Public Property ChargeIndicator As List(Of ChargeIndicator)
            Public Property AllowanceChargeReason As List(Of AllowanceChargeReason)
            Public Property Amount As List(Of Amount)
        End Class
        ''' <summary>
        ''' Only PartyIdentification and TaxScheme in this container use this ID with schemeID.
        ''' </summary>
        Public Class ID
            Public Property P__P As String
            Public Property schemeID As String
        End Class
        Public Class IdentificationCode
            Public Property P__P As String
            Public Property listID As String
            Public Property listAgencyID As String
        End Class
        Public Class IndustryClassificationCode
            Public Property P__P As String
            Public Property name As String
        End Class
        ''' <summary>
        ''' Invoice is the top element of the tree, reached through Root.Invoice. Four of its lists
        ''' are typed from other containers: ID, BillingReference, AccountingCustomerParty and
        ''' AllowanceCharge.
        ''' </summary>
        Public Class Invoice
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property IssueDate As List(Of IssueDate)
            Public Property IssueTime As List(Of IssueTime)
            Public Property InvoiceTypeCode As List(Of InvoiceTypeCode)
            Public Property DocumentCurrencyCode As List(Of DocumentCurrencyCode)
            Public Property InvoicePeriod As List(Of InvoicePeriod)
            Public Property BillingReference As List(Of Invoice_BillingReference.BillingReference)
            Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
            Public Property AccountingSupplierParty As List(Of AccountingSupplierParty)
            Public Property AccountingCustomerParty As List(Of AccountingCustomerParty_Class.AccountingCustomerParty)
            Public Property Delivery As List(Of Delivery)
            Public Property PaymentMeans As List(Of PaymentMeans)
            Public Property PaymentTerms As List(Of PaymentTerm)
            Public Property PrepaidPayment As List(Of PrepaidPayment)
            ''' <summary>
            ''' Header allowances and charges reuse DocumentInvoice's ChargeIndicator,
            ''' AllowanceChargeReason and Amount, but their type has no MultiplierFactorNumeric.
            ''' </summary>
            Public Property AllowanceCharge As List(Of Invoice_header_AllowanceCharge.AllowanceCharge)
            ''' <summary>
            ''' Header tax subtotals carry Invoice_header_TaxCategory.TaxCategory, which has only an
            ''' ID and a scheme and no Percent or exemption reason; the line form under
            ''' InvoiceLine.TaxTotal keeps both.
            ''' </summary>
            Public Property TaxTotal As List(Of TaxTotal)
            Public Property LegalMonetaryTotal As List(Of LegalMonetaryTotal)
            ''' <summary>
            ''' Line values are read the same indexed way: the first line's tax rate is
            ''' inv.InvoiceLine(0).TaxTotal(0).TaxSubtotal(0).TaxCategory(0).Percent(0).P__P. A
            ''' Nothing list on that path throws NullReferenceException, and an empty one throws
            ''' ArgumentOutOfRangeException.
            ''' </summary>
            Public Property InvoiceLine As List(Of InvoiceLine)
        End Class
        Public Class InvoicedQuantity
            ''' <summary>
            ''' Quantities are Doubles, so a fractional quantity such as 2.5 KGM is kept.
            ''' </summary>
            Public Property P__P As Double
            Public Property unitCode As String
        End Class
        Public Class InvoiceLine
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property InvoicedQuantity As List(Of InvoicedQuantity)
            Public Property LineExtensionAmount As List(Of LineExtensionAmount)
            Public Property AllowanceCharge As List(Of AllowanceCharge)
            ''' <summary>
            ''' TaxTotal_Item.TaxTotal is used here so that line subtotals hold the full
            ''' DocumentInvoice.TaxCategory.
            ''' </summary>
            Public Property TaxTotal As List(Of TaxTotal_Item.TaxTotal)
            Public Property Item As List(Of Item)
            Public Property Price As List(Of Price)
            Public Property ItemPriceExtension As List(Of ItemPriceExtension)
        End Class
        Public Class InvoicePeriod
            ''' <summary>
            ''' StartDate, EndDate, IssueDate, IssueTime, PaidDate and PaidTime all hold Strings;
            ''' nothing here parses or checks their format, so the text is kept exactly as it was
            ''' set.
            ''' </summary>
            Public Property StartDate As List(Of StartDate)
            Public Property EndDate As List(Of EndDate)
            Public Property Description As List(Of Description)
        End Class
        Public Class InvoiceTypeCode
            Public Property P__P As String
            Public Property listVersionID As String
        End Class
        Public Class IssueDate
            Public Property P__P As String
        End Class
        Public Class IssueTime
            Public Property P__P As String
        End Class
        Public Class Item
            Public Property CommodityClassification As List(Of CommodityClassification)
            Public Property Description As List(Of Description)
            Public Property OriginCountry As List(Of OriginCountry)
        End Class
        Public Class ItemClassificationCode
            Public Property P__P As String
            Public Property listID As String
        End Class
        Public Class ItemPriceExtension
            Public Property Amount As List(Of Amount)
        End Class
        ''' <summary>
        ''' Each total is its own Double, and none is computed from the lines here, so after
        ''' InvoiceLine amounts are edited the caller has to set these totals again to keep them
        ''' matching.
        ''' </summary>
        Public Class LegalMonetaryTotal
            Public Property LineExtensionAmount As List(Of LineExtensionAmount)
            Public Property TaxExclusiveAmount As List(Of TaxExclusiveAmount)
            Public Property TaxInclusiveAmount As List(Of TaxInclusiveAmount)
            Public Property AllowanceTotalAmount As List(Of AllowanceTotalAmount)
            Public Property ChargeTotalAmount As List(Of ChargeTotalAmount)
            Public Property PayableRoundingAmount As List(Of PayableRoundingAmount)
            Public Property PayableAmount As List(Of PayableAmount)
        End Class
        Public Class Line
            Public Property P__P As String
        End Class
        Public Class LineExtensionAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class MultiplierFactorNumeric
            Public Property P__P As Double
        End Class
        Public Class Note
            Public Property P__P As String
        End Class
        Public Class OriginCountry
            ''' <summary>
            ''' OriginCountry uses InvoiceLine_ItemSub.IdentificationCode, which has only P__P, so
            ''' an item's origin carries no listID or listAgencyID, unlike Country.
            ''' </summary>
            Public Property IdentificationCode As List(Of InvoiceLine_ItemSub.IdentificationCode)
        End Class
        Public Class PaidAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class PaidDate
            Public Property P__P As String
        End Class
        Public Class PaidTime
            Public Property P__P As String
        End Class
        ''' <summary>
        ''' This is the supplier's Party with IndustryClassificationCode;
        ''' AccountingCustomerParty_Class.Party has the other four lists but not this one.
        ''' </summary>
        Public Class Party
            Public Property IndustryClassificationCode As List(Of IndustryClassificationCode)
            Public Property PartyIdentification As List(Of PartyIdentification)
            Public Property PostalAddress As List(Of PostalAddress)
            Public Property PartyLegalEntity As List(Of PartyLegalEntity)
            Public Property Contact As List(Of Contact)
        End Class
        Public Class PartyIdentification
            Public Property ID As List(Of ID)
        End Class
        Public Class PartyLegalEntity
            Public Property RegistrationName As List(Of RegistrationName)
        End Class
        Public Class PayableAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class PayableRoundingAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class PayeeFinancialAccount
            Public Property ID As List(Of Invoice_Initial_ID.ID)
        End Class
        Public Class PaymentMeans
            Public Property PaymentMeansCode As List(Of PaymentMeansCode)
            Public Property PayeeFinancialAccount As List(Of PayeeFinancialAccount)
        End Class
        Public Class PaymentMeansCode
            Public Property P__P As String
        End Class
        Public Class PaymentTerm
            Public Property Note As List(Of Note)
        End Class
        Public Class Percent
            ''' <summary>
            ''' Percent is a Double, so a missing rate reads 0, the same as a real zero rate.
            ''' </summary>
            Public Property P__P As Double
        End Class
        Public Class PostalAddress
            Public Property CityName As List(Of CityName)
            Public Property PostalZone As List(Of PostalZone)
            Public Property CountrySubentityCode As List(Of CountrySubentityCode)
            Public Property AddressLine As List(Of AddressLine)
            Public Property Country As List(Of Country)
        End Class
        Public Class PostalZone
            Public Property P__P As String
        End Class
        Public Class PrepaidPayment
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property PaidAmount As List(Of PaidAmount)
            Public Property PaidDate As List(Of PaidDate)
            Public Property PaidTime As List(Of PaidTime)
        End Class
        Public Class Price
            Public Property PriceAmount As List(Of PriceAmount)
        End Class
        Public Class PriceAmount
            ''' <summary>
            ''' Prices are Doubles as well.
            ''' </summary>
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class RegistrationName
            Public Property P__P As String
        End Class

        ''' <summary>
        ''' Root.Invoice is a list, so one Root can hold several invoices; code that handles a
        ''' single invoice reads Invoice(0).
        ''' </summary>
        Public Class Root
            Public Property _D As String
            Public Property _A As String
            Public Property _B As String
            ''' <summary>
            ''' Inside DocumentInvoice, Invoice resolves to the nested DocumentInvoice.Invoice, not
            ''' to the submission class eInvoice.Invoice. Moving Root out of this class would change
            ''' which type is meant.
            ''' </summary>
            Public Property Invoice As List(Of Invoice)
        End Class
        Public Class Shipment
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property FreightAllowanceCharge As List(Of FreightAllowanceCharge)
        End Class
        Public Class StartDate
            Public Property P__P As String
        End Class
        Public Class TaxableAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class TaxAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class TaxCategory
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property Percent As List(Of Percent)
            ''' <summary>
            ''' Both tax-category forms share Invoice_header_TaxCategory.TaxScheme, so header and
            ''' line schemes carry the same ID with schemeAgencyID.
            ''' </summary>
            Public Property TaxScheme As List(Of Invoice_header_TaxCategory.TaxScheme)
            Public Property TaxExemptionReason As List(Of TaxExemptionReason)
        End Class
        Public Class TaxExclusiveAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class TaxExemptionReason
            Public Property P__P As String
        End Class
        Public Class TaxInclusiveAmount
            Public Property P__P As Double
            Public Property currencyID As String
        End Class
        Public Class TaxScheme
            Public Property ID As List(Of ID)
        End Class
        Public Class TaxSubtotal
            Public Property TaxableAmount As List(Of TaxableAmount)
            Public Property TaxAmount As List(Of TaxAmount)
            ''' <summary>
            ''' This list takes Invoice_header_TaxCategory.TaxCategory; a
            ''' DocumentInvoice.TaxCategory built for a line is a different type and cannot be added
            ''' here without copying its ID and scheme over.
            ''' </summary>
            Public Property TaxCategory As List(Of Invoice_header_TaxCategory.TaxCategory)
        End Class
        Public Class TaxTotal
            Public Property TaxAmount As List(Of TaxAmount)
            Public Property TaxSubtotal As List(Of TaxSubtotal)
        End Class
        Public Class Telephone
            Public Property P__P As String
        End Class

    End Class


#Region "Tra cứu thông tin hóa đơn"
    ''' <summary>
    ''' This is the body of a document submission. It is a separate type from
    ''' DocumentInvoice.Invoice.
    ''' </summary>
    Public Class Invoice
        ''' <summary>
        ''' Root.documents holds these, so one submission body can carry several invoices, each with
        ''' its own format, hash and code number.
        ''' </summary>
        Public Class Document
            Public Property format As String
            ''' <summary>
            ''' The hash is stored beside document but nothing here computes it, so whoever changes
            ''' document has to set documentHash again.
            ''' </summary>
            Public Property documentHash As String
            Public Property codeNumber As String
            ''' <summary>
            ''' The document goes as one string. It is not parsed into the DocumentInvoice types
            ''' here.
            ''' </summary>
            Public Property document As String
        End Class
        ''' <summary>
        ''' Four classes in this file are named Root, so outside code always qualifies the one it
        ''' means, for example eInvoice.Invoice.Root or eInvoice.Invoice_Success.Root.
        ''' </summary>
        Public Class Root
            Public Property documents As List(Of Document)
        End Class
    End Class


#End Region

#End Region

#Region "Invoice_BillingReference"
    Public Class Invoice_BillingReference
        Public Class BillingReference
            ''' <summary>
            ''' Inside this container AdditionalDocumentReference and ID resolve to the classes
            ''' below, not to DocumentInvoice's, so a billing reference holds only ID strings,
            ''' without DocumentType or DocumentDescription.
            ''' </summary>
            Public Property AdditionalDocumentReference As List(Of AdditionalDocumentReference)
        End Class
        Public Class AdditionalDocumentReference
            Public Property ID As List(Of ID)
        End Class
        Public Class ID
            Public Property P__P As String
        End Class
    End Class


#End Region

#Region "Invoice_Initial_ID"
    ''' <summary>
    ''' The invoice, its lines, additional document references, payee account, prepaid payment,
    ''' shipment and both tax-category forms all use this bare-string ID, so adding a field here
    ''' adds it to every one of them.
    ''' </summary>
    Public Class Invoice_Initial_ID
        Public Class ID
            Public Property P__P As String
        End Class
    End Class


#End Region

#Region "AccountingCustomerParty_Class"
    ''' <summary>
    ''' These classes copy the supplier's nested classes field for field, except that Party has no
    ''' IndustryClassificationCode. Because they are separate types, a DocumentInvoice.Party or
    ''' PostalAddress cannot be assigned here directly, and values have to be copied member by
    ''' member.
    ''' </summary>
    Public Class AccountingCustomerParty_Class
        Public Class AccountingCustomerParty
            Public Property Party As List(Of Party)
        End Class
        Public Class Party
            Public Property PostalAddress As List(Of PostalAddress)
            Public Property PartyLegalEntity As List(Of PartyLegalEntity)
            Public Property PartyIdentification As List(Of PartyIdentification)
            Public Property Contact As List(Of Contact)
        End Class
        Public Class PartyIdentification
            Public Property ID As List(Of ID)
        End Class
        Public Class PartyLegalEntity
            Public Property RegistrationName As List(Of RegistrationName)
        End Class

        Public Class PostalAddress
            Public Property CityName As List(Of CityName)
            Public Property PostalZone As List(Of PostalZone)
            Public Property CountrySubentityCode As List(Of CountrySubentityCode)
            Public Property AddressLine As List(Of AddressLine)
            Public Property Country As List(Of Country)
        End Class
        Public Class Contact
            Public Property Telephone As List(Of Telephone)
            Public Property ElectronicMail As List(Of ElectronicMail)
        End Class
        Public Class ID
            Public Property P__P As String
            Public Property schemeID As String
        End Class
        Public Class RegistrationName
            Public Property P__P As String
        End Class
        Public Class CityName
            Public Property P__P As String
        End Class
        Public Class PostalZone
            Public Property P__P As String
        End Class
        Public Class CountrySubentityCode
            Public Property P__P As String
        End Class

        Public Class AddressLine
            Public Property Line As List(Of Line)
        End Class
        Public Class Line
            Public Property P__P As String
        End Class
        Public Class Country
            Public Property IdentificationCode As List(Of IdentificationCode)
        End Class
        Public Class IdentificationCode
            Public Property P__P As String
            Public Property listID As String
            Public Property listAgencyID As String
        End Class

        Public Class Telephone
            Public Property P__P As String
        End Class
        Public Class ElectronicMail
            Public Property P__P As String
        End Class

    End Class


#End Region

#Region "Invoice_header_AllowanceCharge"
    Public Class Invoice_header_AllowanceCharge
        Public Class AllowanceCharge
            ''' <summary>
            ''' The DocumentInvoice prefix is needed because name lookup from this container reaches
            ''' eInvoice but not DocumentInvoice's nested classes.
            ''' </summary>
            Public Property ChargeIndicator As List(Of DocumentInvoice.ChargeIndicator)
            Public Property AllowanceChargeReason As List(Of DocumentInvoice.AllowanceChargeReason)
            Public Property Amount As List(Of DocumentInvoice.Amount)
        End Class
    End Class


#End Region

#Region "Invoice_header_TaxCategory"
    Public Class Invoice_header_TaxCategory
        Public Class TaxCategory
            Public Property ID As List(Of Invoice_Initial_ID.ID)
            Public Property TaxScheme As List(Of TaxScheme)
        End Class
        Public Class TaxScheme
            ''' <summary>
            ''' This ID adds schemeAgencyID to P__P and schemeID.
            ''' </summary>
            Public Property ID As List(Of Invoice_header_ID_SchemeAgencyID.ID)

        End Class
    End Class


#End Region

#Region "Invoice_header_ID_SchemeAgencyID"
    Public Class Invoice_header_ID_SchemeAgencyID
        Public Class ID
            Public Property P__P As String
            Public Property schemeID As String
            Public Property schemeAgencyID As String

        End Class
    End Class


#End Region

#Region "TaxTotal_Item"
    Public Class TaxTotal_Item

        ''' <summary>
        ''' Amounts use the same DocumentInvoice types as the header tax total, so between header
        ''' and line only the subtotal's category type differs.
        ''' </summary>
        Public Class TaxTotal
            Public Property TaxAmount As List(Of DocumentInvoice.TaxAmount)
            Public Property TaxSubtotal As List(Of TaxSubtotal)

        End Class

        Public Class TaxSubtotal
            Public Property TaxableAmount As List(Of DocumentInvoice.TaxableAmount)
            Public Property TaxAmount As List(Of DocumentInvoice.TaxAmount)
            ''' <summary>
            ''' DocumentInvoice.TaxCategory brings Percent and TaxExemptionReason, which the header
            ''' subtotal's category lacks.
            ''' </summary>
            Public Property TaxCategory As List(Of DocumentInvoice.TaxCategory)

        End Class
    End Class


#End Region

#Region "InvoiceLine_ItemSub"
    Public Class InvoiceLine_ItemSub
        Public Class IdentificationCode
            Public Property P__P As String

        End Class
    End Class


#End Region

#Region "Invoice_Success"
    ''' <summary>
    ''' A success reply pairs one submissionUid with per-document outcomes split into
    ''' acceptedDocuments and rejectedDocuments. Either list is Nothing until set, so a caller
    ''' checks both instead of assuming a single outcome.
    ''' </summary>
    Public Class Invoice_Success
        Public Class AcceptedDocument
            ''' <summary>
            ''' An accepted document gets a uuid, while a rejected one gets only its
            ''' invoiceCodeNumber and an error, so the code number is the one field both share.
            ''' </summary>
            Public Property uuid As String
            Public Property invoiceCodeNumber As String
        End Class
        Public Class Root
            Public Property submissionUid As String
            Public Property acceptedDocuments As List(Of AcceptedDocument)
            Public Property rejectedDocuments As List(Of RejectedDocument)
        End Class
        Public Class Detail
            Public Property code As String
            Public Property message As String
            Public Property target As String
            Public Property propertyPath As String
            ''' <summary>
            ''' details here and ErrorObj.propertyPath are typed Object, so they keep whatever
            ''' runtime value they are given, and reading into them needs a cast or late binding.
            ''' </summary>
            Public Property details As Object
        End Class
        Public Class ErrorObj
            Public Property code As String
            Public Property message As String
            Public Property target As String
            Public Property propertyPath As Object
            ''' <summary>
            ''' Only one level is typed: ErrorObj's details are Detail objects, and anything below
            ''' Detail.details stays an Object.
            ''' </summary>
            Public Property details As List(Of Detail)
        End Class
        Public Class RejectedDocument
            Public Property invoiceCodeNumber As String
            ''' <summary>
            ''' The brackets are needed because Error is a Visual Basic keyword; the property's name
            ''' is still error.
            ''' </summary>
            Public Property [error] As ErrorObj
        End Class
    End Class


#End Region

#Region "Invoice_Invalid"
    ''' <summary>
    ''' An invalid reply carries only a status and a message, with no per-document lists; statusCode
    ''' is an Integer, so an unset value reads 0.
    ''' </summary>
    Public Class Invoice_Invalid
        Public Class Root
            Public Property statusCode As Integer
            Public Property message As String
        End Class
    End Class


#End Region

End Class
